''' <summary>
''' The DeleteWebFiles job: it clears old report files (older than a day) and PDF thumbnails (older than a week) under
''' WebPath, old files of the box download folder the web application names (older than a month), and rolls the day's
''' activities.
''' </summary>
Public Class DeleteWebFilesTests
    ''' <summary>Writes a file last written nDays ago; returns its path.</summary>
    Private Shared Function OldFile(sFolder As String, sName As String, nDays As Double) As String
        Directory.CreateDirectory(sFolder)
        Dim sFile As String = Path.Combine(sFolder, sName)
        File.WriteAllText(sFile, "x")
        File.SetLastWriteTime(sFile, Now.AddDays(-nDays))
        Return sFile
    End Function

    <Fact>
    Public Sub RemovesOldWebFilesAndRollsActivities()
        Dim sBox As String = Path.Combine(Path.GetTempPath(), "WelneLio.Tests", Guid.NewGuid.ToString("N"))
        Dim sHttp As String = <script>
                                  <reply method="GET" path="/services/webdav.aspx" query="m=getBoxDownloadPath"><body><%= sBox %></body></reply>
                              </script>.ToString()
        Using h As New JobHarness("<script/>", sHttp)
            h.Settings.WebPath = Path.Combine(h.Folder, "Web")
            Dim sReports As String = Path.Combine(h.Settings.WebPath, "report_files")
            Dim sThumbs As String = Path.Combine(h.Settings.WebPath, "platinum", "pdf_thumbnails")
            Dim sOldReport As String = OldFile(Path.Combine(sReports, "cache"), "old.pdf", 2)
            Dim sNewReport As String = OldFile(sReports, "new.pdf", 0.5)
            Dim sOldThumb As String = OldFile(sThumbs, "old.png", 8)
            Dim sNewThumb As String = OldFile(sThumbs, "new.png", 3)
            Dim sOldBox As String = OldFile(Path.Combine(sBox, "job1"), "old.zip", 40)
            Dim sNewBox As String = OldFile(sBox, "new.zip", 20)

            h.Run(Support.Process.enService.DeleteWebFiles)

            Assert.False(File.Exists(sOldReport))
            Assert.True(File.Exists(sNewReport))
            Assert.False(File.Exists(sOldThumb))
            Assert.True(File.Exists(sNewThumb))
            Assert.False(Directory.Exists(Path.Combine(sBox, "job1")))
            Assert.True(File.Exists(sNewBox))
            Dim oRoll As SqlServerStandIn.Request = Assert.Single(h.Calls("sptActivityAutoRoll"))
            Assert.Equal(Today, CDate(oRoll.Param("@RollDate")))
        End Using
    End Sub

    ''' <summary>Common.CleanupFiles: the time frame sets the age limit; recursive decides whether subfolders are cleared.</summary>
    <Fact>
    Public Sub CleanupFilesKeepsNewerFilesAndRecursesOnlyWhenAsked()
        Dim sRoot As String = Path.Combine(Path.GetTempPath(), "WelneLio.Tests", Guid.NewGuid.ToString("N"))
        Dim sSub As String = Path.Combine(sRoot, "sub")
        Dim sHourOld As String = OldFile(sRoot, "hour.txt", 2 / 24)
        Dim sDayOld As String = OldFile(sRoot, "day.txt", 2)
        Dim sSubDayOld As String = OldFile(sSub, "day.txt", 2)

        Common.CleanupFiles(sRoot, Common.enCleanUpTimeFrame.OneWeek, False)
        Assert.True(File.Exists(sDayOld))
        Common.CleanupFiles(sRoot, Common.enCleanUpTimeFrame.DefaultTimeframe, False)
        Assert.False(File.Exists(sDayOld))
        Assert.True(File.Exists(sHourOld))
        Assert.True(File.Exists(sSubDayOld))
        Common.CleanupFiles(sRoot, Common.enCleanUpTimeFrame.OneHour, True)
        Assert.False(File.Exists(sHourOld))
        Assert.False(File.Exists(sSubDayOld))
        Assert.True(Directory.Exists(sSub))
    End Sub
End Class
