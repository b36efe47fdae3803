' Builds CSV rows on a StringBuilder through chainable extension methods that each return the same
' builder. String fields are quoted only when they hold a comma, double quote, CR, LF or tab, and
' inner quotes are doubled; numbers and booleans are written bare. The CCSV variants put the
' separator before the field and the CSVC variants put it after, so a row is either a first
' AppendCSV followed by AppendCCSV calls, or AppendCSVC calls ending with AppendCSV.
Imports System.Runtime.CompilerServices

Module StringBuilderExtend
    ''' <summary>
    ''' CSV区切りで文字列を追加
    ''' </summary>
    <Extension()>
    Public Function AppendCSV(ByVal [this] As System.Text.StringBuilder, ByVal value As String) As System.Text.StringBuilder
        ' Quoting rule shared by the string overloads: for a"b the output is "a""b", while plain
        ' text goes out unchanged. A Nothing value fails here on Contains.
        If value.Contains(",") OrElse value.Contains("""") OrElse value.Contains(vbCr) OrElse value.Contains(vbLf) OrElse value.Contains(vbTab) Then
            [this].Append("""").Append(value.Replace("""", """""")).Append(""""c)
        Else
            [this].Append(value)
        End If
        Return [this]
    End Function

    <Extension()>
    Public Function AppendCCSV(ByVal [this] As System.Text.StringBuilder, ByVal value As String) As System.Text.StringBuilder
        If value.Contains(",") OrElse value.Contains("""") OrElse value.Contains(vbCr) OrElse value.Contains(vbLf) OrElse value.Contains(vbTab) Then
            [this].Append(",""").Append(value.Replace("""", """""")).Append(""""c)
        Else
            [this].Append(","c).Append(value)
        End If
        Return [this]
    End Function

    <Extension()>
    Public Function AppendCCSV(ByVal [this] As System.Text.StringBuilder, ByVal value As Integer) As System.Text.StringBuilder
        [this].Append(","c).Append(value)
        Return [this]
    End Function

    <Extension()>
    Public Function AppendCCSV(ByVal [this] As System.Text.StringBuilder, ByVal value As Long) As System.Text.StringBuilder
        [this].Append(","c).Append(value)
        Return [this]
    End Function

    <Extension()>
    Public Function AppendCCSV(ByVal [this] As System.Text.StringBuilder, ByVal value As Double) As System.Text.StringBuilder
        ' Double is appended through StringBuilder.Append(Double), so its text follows the current
        ' culture's number formatting.
        [this].Append(","c).Append(value)
        Return [this]
    End Function

    <Extension()>
    Public Function AppendCCSV(ByVal [this] As System.Text.StringBuilder, ByVal value As Boolean) As System.Text.StringBuilder
        ' Booleans are spelled TRUE/FALSE in upper case rather than by Boolean.ToString.
        [this].Append(If(value, ",TRUE", ",FALSE"))
        Return [this]
    End Function

    <Extension()>
    Public Function AppendCSVC(ByVal [this] As System.Text.StringBuilder, ByVal value As String) As System.Text.StringBuilder
        If value.Contains(",") OrElse value.Contains("""") OrElse value.Contains(vbCr) OrElse value.Contains(vbLf) OrElse value.Contains(vbTab) Then
            [this].Append("""").Append(value.Replace("""", """""")).Append(""",")
        Else
            [this].Append(value).Append(","c)
        End If
        Return [this]
    End Function

    <Extension()>
    Public Function AppendCSVC(ByVal [this] As System.Text.StringBuilder, ByVal value As Integer) As System.Text.StringBuilder
        [this].Append(value).Append(","c)
        Return [this]
    End Function

    <Extension()>
    Public Function AppendCSVC(ByVal [this] As System.Text.StringBuilder, ByVal value As Long) As System.Text.StringBuilder
        [this].Append(value).Append(","c)
        Return [this]
    End Function

    <Extension()>
    Public Function AppendCSVC(ByVal [this] As System.Text.StringBuilder, ByVal value As Double) As System.Text.StringBuilder
        [this].Append(value).Append(","c)
        Return [this]
    End Function

    <Extension()>
    Public Function AppendCSVC(ByVal [this] As System.Text.StringBuilder, ByVal value As Boolean) As System.Text.StringBuilder
        [this].Append(If(value, "TRUE,", "FALSE,"))
        Return [this]
    End Function

    <Extension()>
    Public Function AppendJoinCSV(ByVal [this] As System.Text.StringBuilder, ByVal value As String()) As System.Text.StringBuilder
        ' All but the last element get a trailing comma, so ["a","b,c"] becomes a,"b,c". An empty
        ' array skips the loop and then fails when indexing element -1.
        For i = 0 To value.Length - 2
            [this].AppendCSVC(value(i))
        Next
        [this].AppendCSV(value(value.Length - 1))
        Return [this]
    End Function

    <Extension()>
    Public Function AppendJoinCSVC(ByVal [this] As System.Text.StringBuilder, ByVal value As String()) As System.Text.StringBuilder
        ' Every element, including the last, is followed by a comma, so more fields can be chained
        ' after it; an empty array appends nothing.
        For i = 0 To value.Length - 1
            [this].AppendCSVC(value(i))
        Next

        Return [this]
    End Function

End Module
