Imports System.Runtime.CompilerServices
Imports System.Reflection
Imports System.Text.RegularExpressions

Namespace System.Linq
Public Module LinqExtender
    <Extension()>
    Public Function [Like](Of T)(ByVal source As IQueryable(Of T), propriedade As String, busca As String) As IQueryable(Of T)
        Dim lista As New List(Of T)

        ' busca is a regular expression, matched case-insensitively anywhere in the value.
        Dim r = New Regex(busca, RegexOptions.IgnoreCase)

        ' Enumerating runs the whole source query, so filtering happens in memory.
        For Each original As T In source
            ' Items whose runtime type lacks the property are skipped.
            If original.GetType.GetProperty(propriedade) IsNot Nothing Then
                Dim prop As PropertyInfo = original.GetType.GetProperty(propriedade)
                ' A null value becomes "", which matches only patterns accepting an empty string.
                If r.IsMatch(If(CStr(prop.GetValue(original, Nothing)), "")) Then
                    lista.Add(original)
                End If
            End If
        Next

        ' Later operators run over this in-memory list.
        Return lista.AsQueryable()
    End Function

End Module
End Namespace
