''' <summary>
''' Plain holder for a sales-save reply. It has no checks, and unset fields stay Nothing.
''' </summary>
Public Class DBSaveSaleJSON
    ''' <summary>
    ''' Kept as text rather than a Date, so no parsing or format conversion happens on the way in or
    ''' out.
    ''' </summary>
    Private _dbdate As String
    Private _DBName As String
    Private _status As String
    Private _msg As String

    Public Property DBDate() As String
        Get
            Return _dbdate
        End Get
        Set(ByVal value As String)
            ' The incoming text is stored exactly as given, without trimming or normalising.
            _dbdate = value
        End Set
    End Property

    Public Property DBName() As String
        Get
            Return _DBName
        End Get
        Set(ByVal value As String)
            _DBName = value
        End Set
    End Property
    Public Property Status() As String
        Get
            Return _status
        End Get
        Set(ByVal value As String)
            ' Status is free text rather than an enum, so readers must match its exact spelling.
            _status = value
        End Set
    End Property

    Public Property Msg() As String
        Get
            Return _msg
        End Get
        Set(ByVal value As String)
            ' Msg is returned by the getter exactly as it was last set.
            _msg = value
        End Set
    End Property

End Class
