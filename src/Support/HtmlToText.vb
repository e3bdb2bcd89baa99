Imports System.Text.RegularExpressions

Namespace Support
''' <summary>
''' The newer HTML stripper behind Utilities.StripHTML(..., useNewHTMLStripper:=True), used for mail
''' bodies read into the diary. Head, script, style and comments are dropped; breaks, paragraphs,
''' divisions, rows, list items and headings start a new line and cells a tab; the other tags go;
''' entities are decoded. Blanks within a line and runs of empty lines are closed up.
''' </summary>
Public Class HtmlToText

    Public Function Convert(ByVal html As String) As String
        If html Is Nothing Then Return ""
        Dim s As String = Regex.Replace(html, "<(head|script|style)\b[^>]*>.*?</\1\s*>|<!--.*?-->", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        ' Line breaks in the source are blanks, as a browser shows them.
        s = Regex.Replace(s, "\s+", " ")
        s = Regex.Replace(s, "<\s*/?\s*(br|p|div|tr|li|h[1-6]|table|ul|ol|blockquote)\b[^>]*>", vbCrLf, RegexOptions.IgnoreCase)
        s = Regex.Replace(s, "<\s*t[dh]\b[^>]*>", vbTab, RegexOptions.IgnoreCase)
        s = Regex.Replace(s, "<[^>]*>", "")
        s = System.Net.WebUtility.HtmlDecode(s).Replace(ChrW(160), " ")
        s = Regex.Replace(s, " *\r\n[ ]*", vbCrLf)
        s = Regex.Replace(s, "(\r\n){3,}", vbCrLf & vbCrLf)
        Return s.Trim()
    End Function

End Class
End Namespace
