''' <summary>
''' Plain holder for the reply of a settings update or a mail. Nothing is checked or converted.
''' </summary>
Public Class DBUpdateDataResponse
    Private _dbdata As String
    Private _status As String
    Private _msg As String

    Public Property DBData() As String
        Get
            Return _dbdata
        End Get
        Set(ByVal value As String)
            _dbdata = value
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

End Class
