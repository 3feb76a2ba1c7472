''' <summary>
''' Holds five text values (DBDate, Status, Msg, Method and Port) as a mutable object with no logic
''' of its own. Each property reads and writes its own backing field directly, so callers fill it
''' one field at a time and read the values back unchanged.
''' </summary>
Public Class DBBkSalesResponse
    ''' <summary>
    ''' All fields start as Nothing until a setter runs, so readers must allow for unset values.
    ''' </summary>
    Private _dbdate As String
    Private _status As String
    Private _msg As String
    Private _method As String
    Private _port As String

    Public Property DBDate() As String
        Get
            Return _dbdate
        End Get
        Set(ByVal value As String)
            _dbdate = value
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
    Public Property Method() As String
        Get
            Return _method
        End Get
        Set(ByVal value As String)
            _method = value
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


End Class
