''' <summary>
''' Carries nine values as plain read/write properties: eight strings and one Decimal, PdvPrm_Iva.
''' No property validates, trims or converts its input, so whatever a caller assigns is returned
''' exactly. The object does nothing beyond storing these values.
''' </summary>
Public Class DBLoadSaleJSON
    ''' <summary>
    ''' String fields that are never assigned stay Nothing, so readers should check them before use.
    ''' </summary>
    Private _dbdate As String
    Private _DBName As String
    Private _status As String
    Private _msg As String

    Private _fechaVta As String
    Private _pdvPrm_VecPdv As String
    ''' <summary>
    ''' Being a Decimal, this field starts at 0 rather than Nothing, so an unset value cannot be
    ''' told apart from an explicit zero.
    ''' </summary>
    Private _pdvPrm_Iva As Decimal
    Private _dset As String
    Private _lstFol As String

    Public Property DBDate() As String
        Get
            Return _dbdate
        End Get
        Set(ByVal value As String)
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

    Public Property FechaVta() As String
        Get
            Return _fechaVta
        End Get
        Set(ByVal value As String)
            _fechaVta = value
        End Set
    End Property

    Public Property PdvPrm_VecPdv() As String
        Get
            Return _pdvPrm_VecPdv
        End Get
        Set(ByVal value As String)
            _pdvPrm_VecPdv = value
        End Set
    End Property

    ''' <summary>
    ''' This is the only numeric property in the class, and its setter accepts a Decimal only. Any
    ''' value coming from text must be converted by the caller before it is assigned.
    ''' </summary>
    Public Property PdvPrm_Iva() As Decimal
        Get
            Return _pdvPrm_Iva
        End Get
        Set(ByVal value As Decimal)
            _pdvPrm_Iva = value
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
    Public Property LstFol() As String
        Get
            Return _lstFol
        End Get
        Set(ByVal value As String)
            _lstFol = value
        End Set
    End Property

End Class
