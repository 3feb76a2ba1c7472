''' <summary>
''' Plain holder for the state of the day's live sales: Status 0, 1 or 2, and the last folio.
''' </summary>
Public Class BdPdvCurrentSales
    Private _status As String
    Private _msg As String
    Private _folio As Integer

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

    Public Property Folio() As Integer
        Get
            Return _folio
        End Get
        Set(ByVal value As Integer)
            _folio = value
        End Set
    End Property

End Class
