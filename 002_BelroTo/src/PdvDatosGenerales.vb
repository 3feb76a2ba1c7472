''' <summary>
''' Holds six company text values as read-write properties, each kept in its own private field with
''' no checks, so any value a caller assigns, Nothing included, comes back unchanged.
''' </summary>
Public Class PdvDatosGenerales
    ''' <summary>
    ''' Stays Nothing until set, because no constructor or initializer gives any field a value.
    ''' </summary>
    Private _nombreEmpresa As String
    Public Property nombreEmpresa() As String
        Get
            Return _nombreEmpresa
        End Get
        Set(ByVal value As String)
            _nombreEmpresa = value
        End Set
    End Property
    Private _domicilioEmpresa As String
    Public Property domicilioEmpresa() As String
        Get
            Return _domicilioEmpresa
        End Get
        Set(ByVal value As String)
            _domicilioEmpresa = value
        End Set
    End Property
    Private _coloniaEmpresa As String
    Public Property coloniaEmpresa() As String
        Get
            Return _coloniaEmpresa
        End Get
        Set(ByVal value As String)
            _coloniaEmpresa = value
        End Set
    End Property
    Private _ciudadEmpresa As String
    Public Property ciudadEmpresa() As String
        Get
            Return _ciudadEmpresa
        End Get
        Set(ByVal value As String)
            _ciudadEmpresa = value
        End Set
    End Property
    ''' <summary>
    ''' Stored exactly as given, with no trimming or check of length or format.
    ''' </summary>
    Private _rfcEmpresa As String
    Public Property rfcEmpresa() As String
        Get
            Return _rfcEmpresa
        End Get
        Set(ByVal value As String)
            _rfcEmpresa = value
        End Set
    End Property
    ''' <summary>
    ''' Separate from _nombreEmpresa, so setting one never changes the other.
    ''' </summary>
    Private _nombreComercial As String
    Public Property nombreComercial() As String
        Get
            Return _nombreComercial
        End Get
        Set(ByVal value As String)
            _nombreComercial = value
        End Set
    End Property
End Class
