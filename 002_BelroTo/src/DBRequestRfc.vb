''' <summary>
''' Plain holder for the invoiced folios: Dset and LstFol are Base64 of compressed JSON.
''' </summary>
Public Class DBRequestRfc
    ''' <summary>
    ''' Status and Msg are free text; nothing in this class limits Status to a set of codes or ties
    ''' Msg to it.
    ''' </summary>
    Private _status As String
    Private _msg As String
    ''' <summary>
    ''' Stored exactly as set: no encoding happens here, so a writer passes the Base64 of
    ''' CompressString's bytes and a reader undoes it with Convert.FromBase64String, then
    ''' DecompressString.
    ''' </summary>
    Private _dset As String
    Private _lstfol As String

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

    Public Property LstFol() As String
        Get
            Return _lstfol
        End Get
        Set(ByVal value As String)
            _lstfol = value
        End Set
    End Property

End Class
