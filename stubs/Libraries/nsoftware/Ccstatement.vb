' Stand-in for nsoftware.InEBank.Ccstatement and CCStmtTransaction (the component is not served):
' an OFX 1.02 credit-card statement request POSTed to FIUrl and the reply's transactions. Only
' what src/Support/CreditCard.vb uses.
Imports System.Globalization
Imports System.Net
Imports System.Text.RegularExpressions

Namespace nsoftware.InEBank
    Public Class CCStmtTransaction
        ''' <summary>TRNAMT as sent, e.g. "-12.34".</summary>
        Public Property Amount As String = ""
        ''' <summary>DTUSER, or "" when absent; dates as yyyy-MM-ddTHH:mm:ss.</summary>
        Public Property [Date] As String = ""
        Public Property DatePosted As String = ""
        Public Property FITID As String = ""
        Public Property PayeeName As String = ""
        Public Property Memo As String = ""
        ''' <summary>The OFX description of TRNTYPE, e.g. "Generic debit".</summary>
        Public Property TypeDescription As String = ""
    End Class

    Public Class Ccstatement
        ''' <summary>Accepted and ignored.</summary>
        Public Property RuntimeLicense As String = ""
        Public Property OFXAppId As String = ""
        Public Property OFXAppVersion As String = ""
        Public Property FIUrl As String = ""
        Public Property FIId As String = ""
        Public Property FIOrganization As String = ""
        Public Property CardNumber As String = ""
        Public Property OFXUser As String = ""
        Public Property OFXPassword As String = ""
        ''' <summary>Any text that parses as a date; empty leaves that end of the range open.</summary>
        Public Property StartDate As String = ""
        Public Property EndDate As String = ""
        Public ReadOnly Property Transactions As New List(Of CCStmtTransaction)

        ''' <summary>
        ''' Requests the statement and fills Transactions. A non-zero OFX status (sign-on or
        ''' statement) or an HTTP error throws.
        ''' </summary>
        Public Sub GetStatement()
            Transactions.Clear()
            Dim range As String = ""
            If StartDate.Length > 0 Then range &= "<DTSTART>" & CDate(StartDate).ToString("yyyyMMdd")
            If EndDate.Length > 0 Then range &= "<DTEND>" & CDate(EndDate).ToString("yyyyMMdd")
            Dim ofx As String = "OFXHEADER:100" & vbCrLf & "DATA:OFXSGML" & vbCrLf & "VERSION:102" & vbCrLf & "SECURITY:NONE" & vbCrLf &
                "ENCODING:USASCII" & vbCrLf & "CHARSET:1252" & vbCrLf & "COMPRESSION:NONE" & vbCrLf & "OLDFILEUID:NONE" & vbCrLf &
                "NEWFILEUID:NONE" & vbCrLf & vbCrLf &
                "<OFX><SIGNONMSGSRQV1><SONRQ><DTCLIENT>" & Date.Now.ToString("yyyyMMddHHmmss") &
                "<USERID>" & Esc(OFXUser) & "<USERPASS>" & Esc(OFXPassword) & "<LANGUAGE>ENG" &
                "<FI><ORG>" & Esc(FIOrganization) & "<FID>" & Esc(FIId) & "</FI>" &
                "<APPID>" & Esc(OFXAppId) & "<APPVER>" & Esc(OFXAppVersion) & "</SONRQ></SIGNONMSGSRQV1>" &
                "<CREDITCARDMSGSRQV1><CCSTMTTRNRQ><TRNUID>" & Guid.NewGuid().ToString("N") &
                "<CCSTMTRQ><CCACCTFROM><ACCTID>" & Esc(CardNumber) & "</CCACCTFROM>" &
                "<INCTRAN>" & range & "<INCLUDE>Y</INCTRAN></CCSTMTRQ></CCSTMTTRNRQ></CREDITCARDMSGSRQV1></OFX>" & vbCrLf

            Dim request As HttpWebRequest = CType(WebRequest.Create(FIUrl), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/x-ofx"
            Dim data() As Byte = Encoding.ASCII.GetBytes(ofx)
            Using s As Stream = request.GetRequestStream()
                s.Write(data, 0, data.Length)
            End Using
            Dim reply As String
            Using response As WebResponse = request.GetResponse()
                Using sr As New StreamReader(response.GetResponseStream())
                    reply = sr.ReadToEnd()
                End Using
            End Using

            ' Every STATUS block (sign-on, then statement) must carry CODE 0.
            For Each m As Match In Regex.Matches(reply, "<STATUS>(.*?)</STATUS>", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
                If Tag(m.Value, "CODE") <> "0" Then
                    Throw New Exception("OFX error " & Tag(m.Value, "CODE") & ": " & Tag(m.Value, "MESSAGE"))
                End If
            Next
            ' In SGML OFX the closing tag of a transaction may be missing; the next one ends it.
            For Each m As Match In Regex.Matches(reply, "<STMTTRN>(.*?)(?=</STMTTRN>|<STMTTRN>|</BANKTRANLIST>)", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
                Dim t As String = m.Groups(1).Value
                Transactions.Add(New CCStmtTransaction With {
                    .Amount = Tag(t, "TRNAMT"),
                    .Date = OfxDate(Tag(t, "DTUSER")),
                    .DatePosted = OfxDate(Tag(t, "DTPOSTED")),
                    .FITID = Tag(t, "FITID"),
                    .PayeeName = Tag(t, "NAME"),
                    .Memo = Tag(t, "MEMO"),
                    .TypeDescription = TypeDescription(Tag(t, "TRNTYPE"))})
            Next
        End Sub

        Private Shared Function Esc(value As String) As String
            Return value.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
        End Function

        ''' <summary>The value of an element, up to the next tag or line end; "" when absent.</summary>
        Private Shared Function Tag(block As String, name As String) As String
            Dim m As Match = Regex.Match(block, "<" & name & ">([^<\r\n]*)", RegexOptions.IgnoreCase)
            If Not m.Success Then Return ""
            Return m.Groups(1).Value.Trim().Replace("&lt;", "<").Replace("&gt;", ">").Replace("&amp;", "&")
        End Function

        ''' <summary>An OFX date (yyyyMMdd[HHmmss[.XXX]][[offset:TZ]]) as yyyy-MM-ddTHH:mm:ss, local time of the FI.</summary>
        Private Shared Function OfxDate(value As String) As String
            If value.Length < 8 Then Return ""
            Dim digits As String = value.Substring(0, If(value.Length >= 14 AndAlso IsNumeric(value.Substring(8, 6)), 14, 8))
            Return Date.ParseExact(digits, If(digits.Length = 14, "yyyyMMddHHmmss", "yyyyMMdd"), CultureInfo.InvariantCulture).ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture)
        End Function

        Private Shared Function TypeDescription(trnType As String) As String
            Select Case trnType.ToUpper()
                Case "CREDIT" : Return "Generic credit"
                Case "DEBIT" : Return "Generic debit"
                Case "INT" : Return "Interest earned or paid"
                Case "DIV" : Return "Dividend"
                Case "FEE" : Return "FI fee"
                Case "SRVCHG" : Return "Service charge"
                Case "DEP" : Return "Deposit"
                Case "ATM" : Return "ATM debit or credit"
                Case "POS" : Return "Point of sale debit or credit"
                Case "XFER" : Return "Transfer"
                Case "CHECK" : Return "Check"
                Case "PAYMENT" : Return "Electronic payment"
                Case "CASH" : Return "Cash withdrawal"
                Case "DIRECTDEP" : Return "Direct deposit"
                Case "DIRECTDEBIT" : Return "Merchant initiated debit"
                Case "REPEATPMT" : Return "Repeating payment/standing order"
                Case Else : Return "Other"
            End Select
        End Function
    End Class
End Namespace
