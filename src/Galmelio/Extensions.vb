' String helpers for comparing text and a comma join, each a stateless extension that throws on a
' Nothing receiver.
Imports System.Globalization
Imports System.Text

Namespace Global.GalmelioMais.Core.Extensions

    Public Module StringExtensions

        ''' <summary>Trims and collapses each run of blanks into one space.</summary>
        <Extension>
        Public Function StripExtraBlanks(s As String) As String
            ' A Nothing separator array splits on every whitespace character, so "  a\t\tb " gives
            ' "a b".
            Return String.Join(" ", s.Split(CType(Nothing, Char()), StringSplitOptions.RemoveEmptyEntries))
        End Function

        <Extension>
        Public Function StripAccents(s As String) As String
            ' FormD splits letters from their marks, the marks are dropped and FormC recomposes,
            ' so "ação" gives "acao".
            Return New String(s.Normalize(NormalizationForm.FormD).Where(Function(c) CharUnicodeInfo.GetUnicodeCategory(c) <> UnicodeCategory.NonSpacingMark).ToArray).Normalize(NormalizationForm.FormC)
        End Function

        <Extension>
        Public Function StripSpaces(s As String) As String
            ' This removes only the space character; tabs and newlines stay.
            Return s.Replace(" ", "")
        End Function

    End Module

End Namespace

Namespace Global.GalmelioMais.Core.Extensions.Collections

    Public Module CollectionExtensions

        <Extension>
        Public Function ToCsv(Of T)(values As IEnumerable(Of T)) As String
            Return String.Join(",", values)
        End Function

    End Module

End Namespace

Namespace Global.GalmelioMais.Core.[Shared]

    Public Enum DownloadContentType
        Pdf
    End Enum

End Namespace
