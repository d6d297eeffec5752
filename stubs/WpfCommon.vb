' Stand-in for the maker's Prinovan.WpfCommon library, which is not here: only the member that the
' program calls.
Namespace Prinovan.WpfCommon

    Public Class UiHelpers

        ''' <summary>
        ''' The path itself when it fits in MaxLength characters; otherwise its start, "..." and its
        ''' file name, at most MaxLength characters in all.
        ''' </summary>
        Public Shared Function GetShortPathString(Path As String, MaxLength As Integer) As String
            If Path Is Nothing OrElse Path.Length <= MaxLength Then
                Return Path
            End If
            Dim NameStart As Integer = Math.Max(Path.LastIndexOfAny({"\"c, "/"c}), 0)
            Dim Tail As String = Path.Substring(NameStart)
            Dim HeadLength As Integer = MaxLength - 3 - Tail.Length
            If HeadLength < 1 Then
                ' The file name alone is too long: its end is kept.
                Return "..." & Path.Substring(Path.Length - Math.Max(MaxLength - 3, 0))
            End If
            Return Path.Substring(0, HeadLength) & "..." & Tail
        End Function

    End Class

End Namespace
