''' <summary>
''' Holds eleven text values in read/write properties: three Pdv-prefixed ones, four Fac-prefixed
''' ones, Port, TSR, Status and Msg. Each getter returns its backing field and each setter
''' overwrites it with no checks. The object is a passive carrier that callers populate and read in
''' any order.
''' </summary>
Public Class DBRequestDataResponse
    ''' <summary>
    ''' Every field is a String and starts as Nothing, so unset values must be handled wherever they
    ''' are read.
    ''' </summary>
    Private _pdvsvr As String
    Private _pdvusr As String
    Private _pdvpas As String
    Private _facsvr As String
    Private _facusr As String
    Private _facpas As String
    Private _faclic As String
    ''' <summary>
    ''' The port is text here, so a value like "8080" stays a string and callers must convert it
    ''' themselves.
    ''' </summary>
    Private _port As String
    Private _tsr As String
    Private _status As String
    Private _msg As String

    Public Property PdvSvr() As String
        Get
            Return _pdvsvr
        End Get
        Set(ByVal value As String)
            _pdvsvr = value
        End Set
    End Property

    Public Property PdvUsr() As String
        Get
            Return _pdvusr
        End Get
        Set(ByVal value As String)
            _pdvusr = value
        End Set
    End Property

    Public Property PdvPas() As String
        Get
            Return _pdvpas
        End Get
        Set(ByVal value As String)
            _pdvpas = value
        End Set
    End Property

    Public Property FacSvr() As String
        Get
            Return _facsvr
        End Get
        Set(ByVal value As String)
            _facsvr = value
        End Set
    End Property

    Public Property FacUsr() As String
        Get
            Return _facusr
        End Get
        Set(ByVal value As String)
            _facusr = value
        End Set
    End Property

    Public Property FacPas() As String
        Get
            Return _facpas
        End Get
        Set(ByVal value As String)
            _facpas = value
        End Set
    End Property

    Public Property FacLic() As String
        Get
            Return _faclic
        End Get
        Set(ByVal value As String)
            _faclic = value
        End Set
    End Property

    Public Property Port() As String
        Get
            Return _port
        End Get
        Set(ByVal value As String)
            _port = value
        End Set
    End Property

    Public Property TSR() As String
        Get
            Return _tsr
        End Get
        Set(ByVal value As String)
            _tsr = value
        End Set
    End Property


    ''' <summary>
    ''' Status and Msg are plain strings as well, and no code here ties their values together or
    ''' restricts them to a set of codes.
    ''' </summary>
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

End Class
