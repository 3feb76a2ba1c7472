Option Strict On
Option Explicit On

Imports System.Data
Imports System.Globalization
Imports System.Text.RegularExpressions

Public Module DebugStringHelpers

    ''' <summary>
    ''' Whole-string match of digits separated by commas, with optional spaces: "1, 2,3" matches but
    ''' "1.5,2" and "1,a" do not. One run of digits with no comma, such as "12", also matches.
    ''' </summary>
    Private ReadOnly RxListaNumerica As New Regex("^\s*\d+(?:\s*,\s*\d+)*\s*$", RegexOptions.Compiled Or RegexOptions.CultureInvariant)

    ''' <summary>
    ''' Reemplazo de data.tables(0).rows(i).Debugstring utilizando data reader , si hay una lista de valores separados por comas, rinde el texto envuelto entre [ ]
    ''' </summary>
    Public Function DataRecordToDebugString(ByVal rec As IDataRecord) As String
        Dim parts As New List(Of String)(rec.FieldCount)
        For i As Integer = 0 To rec.FieldCount - 1
            Dim name As String = rec.GetName(i)
            Dim val = RenderValue(rec.GetValue(i)) ' usa GetValue(i)
            parts.Add($"{name}: {val}")
        Next
        Return String.Join(", ", parts)
    End Function

    ''' <summary>
    ''' Fields named in forceListNames always render as a bracketed list, whatever their content.
    ''' Names compare case-insensitively, and a Nothing list behaves like the overload above.
    ''' </summary>
    Public Function DataRecordToDebugString(ByVal rec As IDataRecord,
                                        ByVal forceListNames As IEnumerable(Of String)) As String
        ' HashSet para lookup O(1) y comparación sin distinción de mayúsculas
        Dim forced = If(forceListNames Is Nothing,
                    New HashSet(Of String)(StringComparer.OrdinalIgnoreCase),
                    New HashSet(Of String)(forceListNames, StringComparer.OrdinalIgnoreCase))

        Dim parts As New List(Of String)(rec.FieldCount)

        For i As Integer = 0 To rec.FieldCount - 1
            Dim name As String = rec.GetName(i)
            Dim raw = rec.GetValue(i)

            Dim valText As String
            If forced.Contains(name) Then
                ' Fuerza modo "lista con corchetes"
                valText = RenderAsList(raw)
            Else
                ' Modo normal
                valText = RenderValue(raw)
            End If

            parts.Add($"{name}: {valText}")
        Next

        Return String.Join(", ", parts)
    End Function

    ' ---------------------------
    ' Helpers
    ' ---------------------------

    ''' <summary>
    ''' Devuelve el texto a mostrar para un valor genérico.
    ''' - DBNull → ""
    ''' - Boolean → "1"/"0"
    ''' - Otros → ToString con cultura invariante; si detecta "listas numéricas" con comas → "[ ... ]"
    ''' </summary>
    Private Function RenderValue(ByVal valObj As Object) As String
        If valObj Is Nothing OrElse valObj Is DBNull.Value Then Return ""

        ' Boolean típico de DB → 1/0
        If valObj.GetType() Is GetType(Boolean) Then
            ' Returns "1" or "0" rather than "True" or "False".
            Return If(CBool(valObj), "1", "0")
        End If

        ' Para otros tipos formateables (ints, decimales, doubles, etc.)
        If TypeOf valObj Is IFormattable Then
            ' Usa InvariantCulture para que si hay decimales, vayan con punto
            Return DirectCast(valObj, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
        End If

        ' A cadena con invariante
        Dim s As String = Convert.ToString(valObj, CultureInfo.InvariantCulture)

        ' Si parece lista numérica con comas → "[ ... ]"
        If Not String.IsNullOrWhiteSpace(s) AndAlso RxListaNumerica.IsMatch(s) Then
            ' " 3, 7 ,9 " becomes "[3,7,9]". A plain "12" becomes "[12]".
            Return RenderAsList(s)
        End If

        Return s
    End Function

    ''' <summary>
    ''' Formatea como "[a,b,c]" usando InvariantCulture y preserva el orden del origen.
    ''' - DBNull/Null → "[]"
    ''' </summary>
    Private Function RenderAsList(ByVal valObj As Object) As String
        If valObj Is Nothing OrElse valObj Is DBNull.Value Then Return "[]"

        Dim s As String = Convert.ToString(valObj, CultureInfo.InvariantCulture)
        ' Null, DBNull and blank text all give "[]" here, while RenderValue gives "".
        If String.IsNullOrWhiteSpace(s) Then Return "[]"

        ' Items are trimmed, empty ones are dropped, and source order is kept: "1,,2, " becomes
        ' "[1,2]".
        Dim items = s.Split(","c).
                    Select(Function(x) x.Trim()).
                    Where(Function(x) x.Length > 0)

        Return "[" & String.Join(",", items) & "]"
    End Function


End Module
