''' <summary>
''' Stores eight text values (the email settings plus Status, Msg and Dset) in read/write properties
''' that pass values straight to and from their backing fields. Nothing is parsed or checked here,
''' so every value, including EmailPort and EmailSSL, stays in the textual form the caller assigned.
''' </summary>
Public Class DBRequestDataEmailResponse
    Private _emailaccount As String
    Private _emailpassword As String
    Private _emailserver As String
    ''' <summary>
    ''' The port is kept as text, not a number, so any conversion and range check must happen where
    ''' it is read.
    ''' </summary>
    Private _emailport As String
    ''' <summary>
    ''' This is also a String rather than a Boolean, so any text is accepted and its meaning is left
    ''' to the reader.
    ''' </summary>
    Private _emailssl As String
    Private _status As String
    Private _msg As String
    Private _dset As String

    Public Property EmailAccount() As String
        Get
            Return _emailaccount
        End Get
        Set(ByVal value As String)
            _emailaccount = value
        End Set
    End Property
    Public Property EmailPassword() As String
        Get
            Return _emailpassword
        End Get
        Set(ByVal value As String)
            _emailpassword = value
        End Set
    End Property
    Public Property EmailServer() As String
        Get
            Return _emailserver
        End Get
        Set(ByVal value As String)
            _emailserver = value
        End Set
    End Property
    Public Property EmailPort() As String
        Get
            Return _emailport
        End Get
        Set(ByVal value As String)
            _emailport = value
        End Set
    End Property
    Public Property EmailSSL() As String
        Get
            Return _emailssl
        End Get
        Set(ByVal value As String)
            _emailssl = value
        End Set
    End Property
    Public Property Status() As String
        Get
            Return _status
        End Get
        Set(ByVal value As String)
            _status = value
        End Set
    End Property

    Public Property Msg() As String
        Get
            Return _msg
        End Get
        Set(ByVal value As String)
            _msg = value
        End Set
    End Property

    Public Property Dset() As String
        Get
            Return _dset
        End Get
        Set(ByVal value As String)
            _dset = value
        End Set
    End Property

End Class
