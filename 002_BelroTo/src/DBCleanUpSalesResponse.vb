''' <summary>
''' Plain holder for a clean-up reply. DBDates is the list of days as the caller sent it.
''' </summary>
Public Class DBCleanUpSalesResponse
    Private _dbdates As String
    Private _status As String
    Private _msg As String

    Public Property DBDates() As String
        Get
            Return _dbdates
        End Get
        Set(ByVal value As String)
            _dbdates = value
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
