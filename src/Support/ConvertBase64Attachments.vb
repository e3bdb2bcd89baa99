Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Text.RegularExpressions

Namespace Support
    ''' <summary>
    ''' Moves images embedded as base64 data URIs (src="data:image/png;base64,...") out of activity
    ''' notes, user signatures and review-deliverable image fields. Each image becomes an attachment
    ''' of its record through sptAttachmentInsert, saved as FilePath\CompanyKey\Attachments\
    ''' AttachmentKey.ext as DiaryEmails saves one, and the data URI in the text is replaced with
    ''' the attachment's address under PublicSiteAddress.
    ''' </summary>
    Public Class ConvertBase64Attachments

        Private d As DAL
        Private u As New Utilities

        Public PublicSiteAddress As String = ""
        Public FilePath As String = ""

        ''' <summary>
        ''' The image type, e.g. png or svg+xml, and the base64 data. Whitespace that wraps the data
        ''' is part of the match.
        ''' </summary>
        Private Const ksDataURI As String = "data:image/([a-zA-Z0-9.+-]+);base64,([A-Za-z0-9+/=\s]+)"

        Public Sub New(ByVal connectionString As String, ByVal companySettings As CompanySettings, ByVal settings As Config, ByVal tzs As Hashtable)
            d = New DAL(connectionString)
        End Sub

        ''' <summary>
        ''' Appends one line to MessagesBase64.txt in the application base folder. A failed write is
        ''' swallowed.
        ''' </summary>
        Private Sub LogMessage(ByVal ms As String)
            Common.LogMessage(Now.ToString & " " & ms, "MessagesBase64.txt", True)
        End Sub

        ''' <summary>
        ''' sptActivityGetBase64List gives ActivityKey, CompanyKey and Notes of the activities whose
        ''' notes hold a data URI image.
        ''' </summary>
        Public Sub ConvertActivities()
            ConvertList("sptActivityGetBase64List", "ActivityKey", "Notes", "tActivity", "sptActivityUpdateInlineImage")
        End Sub

        ''' <summary>
        ''' sptUserGetBase64SignatureList gives UserKey, CompanyKey and Signature.
        ''' </summary>
        Public Sub ConvertUserSignatures()
            ConvertList("sptUserGetBase64SignatureList", "UserKey", "Signature", "tUser", "sptUserUpdateInlineImage")
        End Sub

        ''' <summary>
        ''' sptReviewDeliverableGetBase64List gives ReviewDeliverableKey, CompanyKey and Image.
        ''' </summary>
        Public Sub ConvertDeliverableImageField()
            ConvertList("sptReviewDeliverableGetBase64List", "ReviewDeliverableKey", "Image", "tReviewDeliverable", "sptReviewDeliverableUpdateInlineImage")
        End Sub

        ''' <summary>
        ''' For each listed record, each distinct data URI in its text is saved as an attachment and
        ''' replaced through sUpdateProc, which takes the attachment key, the text to find
        ''' (@ContentID) and the address that replaces it (@URL), as sptActivityUpdateInlineImage
        ''' does for an e-mail's cid: links. An image that fails stays in the text.
        ''' </summary>
        Private Sub ConvertList(ByVal sListProc As String, ByVal sKeyColumn As String, ByVal sTextColumn As String, ByVal sEntity As String, ByVal sUpdateProc As String)
            Try
                d.RemoveParameters()
                Dim dt As DataTable = d.ExecuteDataTable(sListProc)
                Dim dr As DataRow
                Dim m As Match
                Dim htDone As Hashtable
                Dim lAttachKey As Long
                Dim sURL As String

                LogMessage(sListProc & ": " & dt.Rows.Count & " rows")
                For Each dr In dt.Rows
                    htDone = New Hashtable
                    For Each m In Regex.Matches(u.OverrideNull(dr(sTextColumn)), ksDataURI)
                        ' The update replaces every copy of the same image at once.
                        If Not htDone.ContainsKey(m.Value) Then
                            htDone.Add(m.Value, m.Value)
                            sURL = SaveImage(dr("CompanyKey"), sEntity, dr(sKeyColumn), m.Groups(1).Value, m.Groups(2).Value, lAttachKey)
                            If sURL.Length > 0 Then
                                d.RemoveParameters()
                                d.AddParameter("@AttachmentKey", lAttachKey)
                                d.AddParameter("@ContentID", m.Value)
                                d.AddParameter("@URL", sURL)
                                d.ExecNonQuery(sUpdateProc)
                            End If
                        End If
                    Next
                Next
            Catch ex As Exception
                LogMessage(sListProc & ": " & ex.Message & " " & ex.StackTrace)
            End Try
        End Sub

        ''' <summary>
        ''' Records the attachment and writes its file in one transaction, and returns its address,
        ''' e.g. PublicSiteAddress/attachments/12/345.png. Returns an empty string on failure.
        ''' </summary>
        Private Function SaveImage(ByVal lCompanyKey As Long, ByVal sEntity As String, ByVal lEntityKey As Long, ByVal sType As String, ByVal sData As String, ByRef lAttachKey As Long) As String
            Try
                Dim sExt As String = sType.Split("+"c)(0).ToLower
                Dim aData As Byte() = System.Convert.FromBase64String(sData)
                Dim sPath As String = u.EndsWith(FilePath, "\") & lCompanyKey.ToString & "\Attachments\"

                If Not u.FolderExists(sPath, True) Then
                    LogMessage("Folder could not be created: " & sPath)
                    Return ""
                End If

                d.BeginTransaction()
                d.RemoveParameters()
                d.AddParameter("@CompanyKey", lCompanyKey)
                d.AddParameter("@AssociatedEntity", SqlDbType.VarChar, 50, sEntity)
                d.AddParameter("@EntityKey", SqlDbType.Int, 16, lEntityKey)
                d.AddParameter("@AddedBy", SqlDbType.Int, 16, 0)
                d.AddParameter("@FileName", SqlDbType.VarChar, 255, "image." & sExt)
                d.AddParameter("@Comments", SqlDbType.VarChar, 1000, "")
                d.AddParameter("@oIdentity", SqlDbType.Int, ParameterDirection.Output)
                d.ExecNonQuery("sptAttachmentInsert")
                lAttachKey = d.GetParameterValue("@oIdentity")

                File.WriteAllBytes(sPath & lAttachKey & "." & sExt, aData)
                d.CommitTransaction()
                LogMessage(sEntity & " " & lEntityKey & ": attachment " & lAttachKey & " saved")

                Return u.EndsWith(PublicSiteAddress, "/") & "attachments/" & lCompanyKey & "/" & lAttachKey & "." & sExt
            Catch ex As Exception
                LogMessage("SaveImage " & sEntity & " " & lEntityKey & ": " & ex.Message)
                d.RollbackTransaction()
                Return ""
            End Try
        End Function

    End Class
End Namespace
