' Stand-in for Microsoft.VisualBasic.Compatibility (the VB6 compatibility library, not available
' here): Support.Format with the VB6 date tokens the code uses (yyyy, mm, dd, hh, nn, ss).
Namespace Microsoft.VisualBasic.Compatibility.VB6

    Public NotInheritable Class Support
        Private Sub New()
        End Sub

        ''' <summary>VB6 Format for a date: mm after hh is minutes in VB6 too, nn is always minutes.</summary>
        Public Shared Function Format(ByVal expression As Object, Optional ByVal style As String = "") As String
            If Not TypeOf expression Is Date Then Return Strings.Format(expression, style)
            Dim d As Date = CDate(expression)
            Dim sb As New System.Text.StringBuilder
            Dim i As Integer = 0
            Dim lastWasHour As Boolean = False
            Dim s As String = style.ToLowerInvariant()
            While i < s.Length
                Dim tok As String = If(i + 4 <= s.Length AndAlso s.Substring(i, 4) = "yyyy", "yyyy", If(i + 2 <= s.Length, s.Substring(i, 2), s.Substring(i, 1)))
                Select Case tok
                    Case "yyyy" : sb.Append(d.ToString("yyyy"))
                    Case "mm" : sb.Append(If(lastWasHour, d.ToString("mm"), d.ToString("MM")))
                    Case "dd" : sb.Append(d.ToString("dd"))
                    Case "hh" : sb.Append(d.ToString("HH"))
                    Case "nn" : sb.Append(d.ToString("mm"))
                    Case "ss" : sb.Append(d.ToString("ss"))
                    Case Else
                        sb.Append(style(i))
                        i += 1
                        Continue While
                End Select
                lastWasHour = (tok = "hh")
                i += tok.Length
            End While
            Return sb.ToString()
        End Function
    End Class

End Namespace
