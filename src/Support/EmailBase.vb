' Builds HTML email bodies as strings from nested fixed-layout tables. Every helper is shared and
' returns a markup fragment. The begin and end functions come in pairs, and callers must emit them
' in matching, properly nested order or the tables will not close correctly. beginSection is the
' common building block: spacing, custom layouts, color boxes and the header are composed from it
' and from labelAndValue. labelAndValue renders an optional label row and value row, with CSS
' classes chosen from the enums and defined in emailV2.css.
Imports System.Web.UI.WebControls
Imports System.Text

Namespace Support
Public Class EmailBase
    
        ''' <summary>
        ''' Only one color exists, and beginColorBoxSection does not read its argument.
        ''' </summary>
        Public Enum BoxColor
            Yellow = 0
        End Enum

    ''' <summary>
    ''' Picks how labelAndValue renders text: Bold wraps it in &lt;b&gt;, Muted adds the mutedDark
    ''' class, and Normal adds neither.
    ''' </summary>
    Public Enum EmailTextColor
        Normal = 1
        Bold = 2
        Muted = 3
    End Enum

    ''' <summary>
    ''' labelAndValue maps Medium to the mediumText class and Large to largeText; Normal adds no
    ''' size class.
    ''' </summary>
    Public Enum EmailTextSize
        Normal = 0
        Medium = 1
        Large = 2
    End Enum

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Opens the 600px wrapper table and the inner container table, leaving a cell open for
    ''' content. endEmail closes both tables and the body.
    ''' </summary>
    Public Shared Function beginEmail() As String
        Dim result As String = "<head><link rel=""stylesheet"" href=""emailV2.css""></head>" & _
                    "<meta http-equiv=""Content-Type"" content=""text/html; charset=UTF-8""/>" & _
                    "<meta name=""viewport"" content=""width=device-width, initial-scale=1.0""/>" & _
                    "<body>" & _
                    "<br>" & _
                    "<table id=""emailWrapper"" width=""600px"" border=""0"" cellpadding=""0"" cellspacing=""0"">" & _
                    "<tr>" & _
                    "<td>" & _
                    "<table id=""emailContainer"" border=""0"" cellpadding=""0"" cellspacing=""0"">" & _
                    "<tr>" & _
                    "<td>"
        Return result
    End Function

    ''' <summary>
    ''' Opens an outer table, then a body, a form and a section with indent 3 and empty headings,
    ''' and optionally adds an h4 heading. endHeader closes these in the reverse order.
    ''' </summary>
    Public Shared Function beginHeader(Optional useStandardHeader As Boolean = True, Optional emailHeading As String = "") As String
        Dim result As String = "<table border=""0"" cellpadding=""0"" cellspacing=""0"">" & _
                    "<tr>" & _
                    "<td>" & _
                     beginBody() & beginForm() & _
                    beginSection("", "", 3, EmailTextSize.Medium) 'section with a heading that uses normal spacing
        If useStandardHeader Then : result = result & "<h4>" & emailHeading & "</h4>" : End If
        Return result
    End Function

    Public Shared Function endHeader() As String
        Return endSection() & endForm() & endBody() & "</td></tr></table>"
    End Function

    Public Shared Function beginBody() As String
        Return "<table class=""full-width"" border=""0"" cellpadding=""0"" cellspacing=""0"">" & _
                 "<tr>" & _
                 "<td>"
    End Function

    Public Shared Function endBody() As String
        Return "</td></tr></table>"
    End Function


    Public Shared Function endEmail() As String
        Return "</td></tr></table></td></tr></table></body>"
    End Function

    Public Shared Function beginForm() As String
        Return "<table border=""0"" cellpadding=""0"" cellspacing=""0"">" & _
                    "<tr>" & _
                    "<td>"
    End Function

    Public Shared Function endForm() As String
        Return "</td></tr></table>"
    End Function

    ''' <summary>
    ''' Passes normalSpacingBefore = False so beginSection does not call spacing again, which would
    ''' recurse without end. The gap comes from the section table's cellpadding: spacing(5) emits a
    ''' table with cellpadding="5" around an empty inner table.
    ''' </summary>
    Public Shared Function spacing(Optional padding As Integer = 3) As String
        Return beginSection("", "", padding, EmailTextSize.Medium, False) & endSection()
    End Function

    ''' <summary>
    ''' Opens a zero-indent section holding a two-cell table. The first cell is a non-breaking-space
    ''' spacer leftPadding wide, and content goes into the second cell until endCustomLayout closes
    ''' the table and the section.
    ''' </summary>
    Public Shared Function beginCustomLayout(Optional leftPadding As Integer = 3) As String
        Return beginSection("", "", 0, EmailTextSize.Medium) & "<table border=""0"" cellspacing=""0"" cellpadding=""0""><tr><td width=""" & leftPadding & """>&nbsp;</td><td>"
    End Function

    Public Shared Function endCustomLayout() As String
        Return "</td></tr></table>" & endSection()
    End Function


    ''' <summary>
    ''' Emits default spacing first unless told not to. It then opens a row holding a table whose
    ''' cellpadding equals sectionIndent, and an inner table that starts with the heading and
    ''' subheading from labelAndValue (bold heading, muted subheading, zero padding). The inner
    ''' table stays open for the caller's rows until endSection, whose six closing tags match the
    ''' six opened here.
    ''' </summary>
    Public Shared Function beginSection(Optional sectionHeading As String = "", Optional subHeading As String = "", Optional sectionIndent As Integer = 0, Optional textSize As EmailTextSize = EmailTextSize.Medium, Optional normalSpacingBefore As Boolean = True) As String
        Dim result As String = ""

        If normalSpacingBefore Then
            result = result & spacing()
        End If
        'cellpadding is used to space stuff from cell to cell
        result = result & "<tr><td class=""no-pad"">" & _
                    "<table border=""0"" cellspacing=""0"" cellpadding=""" & sectionIndent & """>" & _
                    "<tr>" & _
                    "<td>" & _
                    "<table border=""0"" cellpadding=""0"" cellspacing=""0"">" & _
                        labelAndValue(sectionHeading, subHeading, False, EmailTextColor.Bold, EmailTextColor.Muted, 0, textSize)
        Return result
    End Function

    Public Shared Function endSection() As String
        Dim result As String
        result = "</table>" & _
                "</td>" & _
                "</tr>" & _
                "</table>" & _
                "</td>" & _
                "</tr>"
        Return result
    End Function

    ''' <summary>
    ''' The box is a table with class yellowBox inside a default section. endColorBoxSection closes
    ''' the table, then the section.
    ''' </summary>
    Public Shared Function beginColorBoxSection(Optional ByVal color As EmailBase.BoxColor = EmailBase.BoxColor.Yellow) As String
        Return beginSection() & "<table border=""0"" cellspacing=""0"" cellpadding=""0"" class=""yellowBox"">"
    End Function

    Public Shared Function endColorBoxSection() As String
        Return "</table>" & endSection()
    End Function

    Public Shared Function beginCell() As String
        Return "<tr><td>"
    End Function
    Public Shared Function endCell() As String
        Return "</td></tr>"
    End Function

    ''' <summary>
    ''' Draws a rule as &lt;hr&gt; in a header cell spanning colspan columns, so it belongs inside
    ''' an open table.
    ''' </summary>
    Public Shared Function tableHeaderLine(Optional colspan As Integer = 1) As String
        Return "<tr><th colspan=""" & colspan & """><hr /></th></tr>"
    End Function

    ''' <summary>
    ''' Label defaults to bold. The value is empty, so no value row is emitted.
    ''' </summary>
    Public Shared Function labelOnly(ByVal text As String, Optional textColor As EmailTextColor = EmailTextColor.Bold, Optional padding As Integer = 3, Optional textSize As EmailTextSize = EmailTextSize.Normal, Optional insideTableCell As Boolean = False, Optional alignValue As HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Left)
        Return labelAndValue(text, "", False, textColor, , padding, textSize, insideTableCell, alignValue)
    End Function

    Public Shared Function valueOnly(ByVal text As String, Optional textColor As EmailTextColor = EmailTextColor.Normal, Optional padding As Integer = 3, Optional textSize As EmailTextSize = EmailTextSize.Normal, Optional insideTableCell As Boolean = False, Optional alignValue As HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Left) As String
        Return labelAndValue("", text, False, , textColor, padding, textSize, insideTableCell, alignValue)
    End Function

    ''' <summary>
    ''' Returns an empty string only when suppressIfBlank is set and value is blank after trimming.
    ''' Otherwise the text is wrapped in a table with cellpadding = padding around an inner table,
    ''' and an outer &lt;tr&gt;&lt;td&gt; is added only when not already inside a cell. The label
    ''' row appears only for a non-empty label and the value row only for a non-empty value, so with
    ''' both empty only the wrapper tables remain. Example: labelAndValue("Due", "Friday") gives a
    ''' muted label row and a Friday row whose class is " ".
    ''' </summary>
    Public Shared Function labelAndValue(ByVal label As String, ByVal value As String, Optional suppressIfBlank As Boolean = False, Optional labelColor As EmailTextColor = EmailTextColor.Muted, Optional valueColor As EmailTextColor = EmailTextColor.Normal, Optional padding As Integer = 3, Optional textSize As EmailTextSize = EmailTextSize.Normal, Optional insideTableCell As Boolean = False, Optional alignValue As HorizontalAlign = Web.UI.WebControls.HorizontalAlign.Left) As String
        If suppressIfBlank And value.Trim.Length = 0 Then : Return "" : End If
        Dim fontClass As String
        Select Case textSize
            Case EmailTextSize.Medium
                fontClass = "mediumText"
            Case EmailTextSize.Large
                fontClass = "largeText"
            Case Else
                fontClass = ""
        End Select

        Dim alignClass As String
        Select Case alignValue
            Case HorizontalAlign.Center
                alignClass = "text-center"
            Case HorizontalAlign.Right
                alignClass = "text-right"
            Case Else
                alignClass = ""
        End Select

        Dim result As String = ""


        If Not insideTableCell Then : result = result & "<tr><td>" : End If
        result = result & "<table cellpadding=""" & padding & """><tr><td>" & _
                "<table border=""0"" cellpadding=""0"" cellspacing=""0"">"

        If label.Length > 0 Then
            result = result & "<tr>"
            Select Case labelColor
                Case EmailTextColor.Normal
                    If fontClass.Length > 0 Then
                        result = result & "<td class=""" & fontClass & """>" & label
                    Else
                        result = result & "<td>" & label
                    End If
                Case EmailTextColor.Bold
                    If fontClass.Length > 0 Then
                        result = result & "<td class=""" & fontClass & """><b>" & label & "</b>"
                    Else
                        result = result & "<td><b>" & label & "</b>"
                    End If
                Case EmailTextColor.Muted
                    If fontClass.Length > 0 Then
                        result = result & "<td class="" mutedDark " & fontClass & """>" & label
                    Else
                        result = result & "<td class="" mutedDark"">" & label
                    End If
            End Select

            result = result & "</td></tr>"
        End If
        If value.Length > 0 Then
            result = result & "<tr>"
            Select Case valueColor
                Case EmailTextColor.Normal
                    ' Unlike label cells, value cells always carry a class attribute built from
                    ' the size and alignment classes, which may be only spaces.
                    result = result & "<td class=""" & fontClass & " " & alignClass & """>" & formatValue(value)
                Case EmailTextColor.Bold
                    result = result & "<td class=""" & fontClass & " " & alignClass & """><b>" & formatValue(value) & "</b>"
                Case EmailTextColor.Muted
                    result = result & "<td class="" mutedDark " & fontClass & " " & alignClass & """>" & formatValue(value)
            End Select
            result = result & "</td></tr>"
        End If

        result = result & "</table></td></tr></table>"
        If Not insideTableCell Then : result = result & "</td></tr>" : End If
        Return result
    End Function

    ''' <summary>
    ''' Text containing anything shaped like an HTML tag is returned as is. Otherwise each line
    ''' break becomes &lt;br&gt;.
    ''' </summary>
    Private Shared Function formatValue(ByVal value As String) As String
        If System.Text.RegularExpressions.Regex.IsMatch(value, "<(?:""[^""]*""['""]*|'[^']*'['""]*|[^'"">])+>") Then
            'assume it's already mostly html, so just return it
            Return value
        End If

        ' CRLF is replaced before lone CR and LF so that it yields one <br>, not two; "a" CRLF "b"
        ' becomes "a<br>b".
        Return value.Replace(Chr(13) & Chr(10), "<br>").Replace(Chr(13), "<br>").Replace(Chr(10), "<br>")

    End Function

End Class
End Namespace
