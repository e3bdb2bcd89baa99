''' <summary>
''' ProcessBase64Attachments (ConvertBase64Attachments): an image embedded as a base64 data URI in an activity's
''' note is recorded as an attachment, written under FilePath\CompanyKey\Attachments, and the note is pointed at it;
''' ProcessReviewDeliverableAttachments does the same for a review deliverable's image field.
''' </summary>
Public Class Base64AttachmentsTests
    ''' <summary>A 1x1 PNG.</summary>
    Private Const PNG As String = "iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mNkYPhfDwAChwGA60e6kgAAAABJRU5ErkJggg=="

    ''' <summary>
    ''' The script gives one activity, 12 of company 7, whose note holds the image, and it answers
    ''' the attachment insert with identity 88. That key then names the stored file and the URL, so
    ''' every later check on 88 depends on this reply.
    ''' </summary>
    <Fact>
    Public Sub ImageInActivityNoteBecomesAnAttachmentFileTheNotePointsTo()
        Dim sSql As String =
            <script>
                <reply proc="sptActivityGetBase64List">
                    <result>
                        <col name="ActivityKey" type="int"/><col name="CompanyKey" type="int"/><col name="Notes" type="nvarchar(max)"/>
                        <row ActivityKey="12" CompanyKey="7" Notes=<%= "<p>Logo: <img src=""data:image/png;base64," & PNG & """ /></p>" %>/>
                    </result>
                </reply>
                <reply proc="sptAttachmentInsert"><out name="@oIdentity" value="88"/></reply>
            </script>.ToString()
        Using h As New JobHarness(sSql)
            h.Run(Support.Process.enService.ProcessBase64Attachments)

            Dim oAttach = Assert.Single(h.Calls("sptAttachmentInsert"))
            Assert.Equal(7, CInt(oAttach.Param("@CompanyKey")))
            Assert.Equal("tActivity", oAttach.Param("@AssociatedEntity"))
            Assert.Equal(12, CInt(oAttach.Param("@EntityKey")))
            ' The file name is the attachment key plus the extension taken from the image/png
            ' type: 88.png under folder 7\Attachments. Comparing the file with the decoded
            ' constant shows the bytes were decoded, not written as base64 text.
            Assert.Equal(Convert.FromBase64String(PNG), File.ReadAllBytes(Path.Combine(h.Folder, "7", "Attachments", "88.png")))
            ' Exactly one begin and one commit means the insert and the file write run in a single
            ' transaction that completes.
            Assert.Equal({"begin", "commit"}, h.Sql.Log.Where(Function(r) r.Kind = "TRAN").Select(Function(r) r.Text))

            Dim oUpdate = Assert.Single(h.Calls("sptActivityUpdateInlineImage"))
            Assert.Equal(88, CInt(oUpdate.Param("@AttachmentKey")))
            ' ContentID is the data URI exactly as it appears in the note, without the img tag
            ' around it.
            Assert.Equal("data:image/png;base64," & PNG, oUpdate.Param("@ContentID"))
            Assert.Equal("http://localhost:8088/attachments/7/88.png", oUpdate.Param("@URL"))
            ' The user signatures are looked at in the same pass.
            Assert.Single(h.Calls("sptUserGetBase64SignatureList"))
        End Using
    End Sub

    <Fact>
    Public Sub SameImageTwiceInDeliverableIsStoredOnce()
        ' The tag is built once and concatenated with itself, so the deliverable's Image field
        ' holds the same data URI twice.
        Dim sImage As String = "<img src=""data:image/png;base64," & PNG & """ />"
        Dim sSql As String =
            <script>
                <reply proc="sptReviewDeliverableGetBase64List">
                    <result>
                        <col name="ReviewDeliverableKey" type="int"/><col name="CompanyKey" type="int"/><col name="Image" type="nvarchar(max)"/>
                        <row ReviewDeliverableKey="5" CompanyKey="7" Image=<%= sImage & sImage %>/>
                    </result>
                </reply>
                <reply proc="sptAttachmentInsert"><out name="@oIdentity" value="90"/></reply>
            </script>.ToString()
        Using h As New JobHarness(sSql)
            h.Run(Support.Process.enService.ProcessReviewDeliverableAttachments)

            ' Only one insert happens, even though the image occurs twice, so a repeated image
            ' yields a single attachment.
            Dim oAttach = Assert.Single(h.Calls("sptAttachmentInsert"))
            Assert.Equal("tReviewDeliverable", oAttach.Param("@AssociatedEntity"))
            Assert.Equal(5, CInt(oAttach.Param("@EntityKey")))
            Assert.True(File.Exists(Path.Combine(h.Folder, "7", "Attachments", "90.png")))
            ' One update call covers both occurrences of the image.
            Dim oUpdate = Assert.Single(h.Calls("sptReviewDeliverableUpdateInlineImage"))
            Assert.Equal("http://localhost:8088/attachments/7/90.png", oUpdate.Param("@URL"))
            ' This job does not read activity notes.
            Assert.Empty(h.Calls("sptActivityGetBase64List"))
        End Using
    End Sub
End Class
