' Loads two company-keyed lookups once, at construction, and answers per-company questions from
' them with no further database calls. The constructor fills a view of email settings, then
' LoadCulture reads each company's style XML into a table of culture numbers keyed by the company
' key as text. SystemEmail and ForceSystemAsFrom both filter the one shared view, so each call
' replaces the filter the previous call left.
Option Explicit On
Imports System.Xml

Namespace Support
Public Class CompanySettings
    Private d As DAL
    Private dv As DataView
    Private u As Utilities
    Private mhtCulture As Hashtable = New Hashtable
    ''' <summary>
    ''' Keeps the Date default until the constructor has run both queries, then holds the time
    ''' loading finished.
    ''' </summary>
    Public settingsLoadedTimestamp As Date = CDate(Nothing)

    Public Sub New(sConn As String)
        u = New Utilities

        d = New DAL(sConn)
        ' Parameters are cleared before each procedure call because the constructor and
        ' LoadCulture run both procedures on the same DAL.
        d.RemoveParameters()
        dv = d.ExecuteDataView("sptPreferenceGetEmailSettings")
        LoadCulture()

        settingsLoadedTimestamp = Now
    End Sub

    Public Function SystemEmail(CompanyKey As Int64, Optional CMAccount As String = "do-not-reply@mailer.example") As String

        If Not IsNothing(dv) Then
            ' Only the first matching row is read; a missing row or an empty SystemEmail falls
            ' back to CMAccount.
            dv.RowFilter = "CompanyKey = " & CompanyKey
            If dv.Count > 0 Then
                Dim sSystemEmail As String = u.OverrideNull(dv.Item(0).Item("SystemEmail"))
                If sSystemEmail.Length > 0 Then Return sSystemEmail
            End If
        End If

        Return CMAccount
    End Function

    Public Function ForceSystemAsFrom(CompanyKey As Int64) As Boolean

        If Not IsNothing(dv) Then
            dv.RowFilter = "CompanyKey = " & CompanyKey
            If dv.Count > 0 Then
                Dim iForceSystemAsFrom As Int64 = u.OverrideNull(dv.Item(0).Item("ForceSystemAsFrom"), 0)

                ' Only a stored value of exactly 1 gives True; 0, null, any other number, no row
                ' or no view all give False.
                If iForceSystemAsFrom = 1 Then Return True

                Return False
            End If
        End If

        Return False

    End Function

    Public Function Culture(CompanyKey As Int64) As Int64

        If mhtCulture.ContainsKey(CompanyKey.ToString) Then
            Return u.OverrideBlank(mhtCulture(CompanyKey.ToString), 1033)
        Else
            Return 1033
        End If

    End Function

    Private Sub LoadCulture()
        ' Determine culture
        Dim doc As New XmlDocument
        doc.XmlResolver = Nothing
        Dim root As XmlElement

        Dim iCompanyKey As Int64
        Dim dtTemp As DataView
        Dim dr As DataRowView
        Dim sValue As String
        Dim iCulture As Int64

        d.RemoveParameters()
        dtTemp = d.ExecuteDataView("sptSessionGetCompanyStyle")

        If d.Populated Then
            For Each dr In dtTemp
                iCulture = 0
                ' Rows whose EntityKey is null or not positive get no entry, so Culture returns
                ' the 1033 default for them.
                iCompanyKey = u.OverrideNull(dr("EntityKey"), 0)
                If iCompanyKey > 0 Then
                    sValue = u.OverrideNull(dr("Data"))
                    If sValue.Length > 0 Then
                        ' Unparsable XML is swallowed, leaving iCulture at 0 so the row still gets
                        ' the default below; a CULTURE value of 3082 stores 3082, and a
                        ' non-numeric value stores 1033.
                        Try
                            doc.LoadXml(sValue)
                            If Not IsNothing(doc) Then
                                root = doc.DocumentElement
                                sValue = u.XMLGetNodeValue(root, "CULTURE")
                                If IsNumeric(sValue) Then iCulture = Convert.ToInt64(sValue)
                            End If
                        Catch ex As Exception

                        End Try
                    End If
                    If iCulture = 0 Then iCulture = 1033
                    ' Hashtable.Add raises on a key already present, and this call sits outside
                    ' the Try, so each EntityKey is expected only once in the result.
                    mhtCulture.Add(iCompanyKey.ToString, iCulture)
                End If
            Next
        End If

    End Sub

End Class
End Namespace
