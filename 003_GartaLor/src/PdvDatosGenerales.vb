''' <summary>
''' Plain data holder of six independent, settable string properties with no validation; each stays
''' Nothing until assigned.
''' </summary>
Public Class PdvDatosGenerales
    Public Property nombreEmpresa As String
    Public Property domicilioEmpresa As String
    Public Property coloniaEmpresa As String
    Public Property ciudadEmpresa As String
    Public Property rfcEmpresa As String
    Public Property nombreComercial As String
End Class
