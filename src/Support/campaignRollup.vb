' Drains a queue of campaign rollups, one campaign key at a time. processQueue calls
' processNextItem until it returns False. Each call first checks the two-minute and 5000-item
' limits. It then asks a stored procedure for the next queued row and passes that row's
' CampaignKey to the update procedure. The parameter list is cleared before each procedure call,
' so no parameter from the previous call carries over.
Imports System.Data.SqlClient

Namespace Support

    Public Class campaignRollup

        Private d As DAL
        Private u As Utilities
        Private loggingActive As Boolean = False

        Public Sub New(connectionString As String, loggingActive As Boolean)
            d = New DAL(connectionString)
            d.CommandTimeOut = 0
            u = New Utilities
            Me.loggingActive = loggingActive
        End Sub

        Public Sub processQueue()
            LogMessage("Beginning Campaign Rollup queue process")
            Dim startTime = Now
            Dim counter As Integer = 0
            ' Each True result means one campaign was updated. For example, a queue of 3 items
            ' ends with the counter at 3 when the fourth fetch returns nothing.
            While processNextItem(startTime, counter)
                counter += 1
            End While
            If Now > startTime.AddMinutes(2) Then LogMessage("Process took longer than 2 minutes, loop exited")
            If counter >= 5000 Then LogMessage("Counter >= 5000, loop exited")
            LogMessage("Campaign Rollup queue completed")
        End Sub

        Public Function processNextItem(startTime As Date, counter As Integer) As Boolean
            ' Checked before the parameters are touched, so a run that has hit its limit makes no
            ' further database calls.
            If Now > startTime.AddMinutes(2) Or counter >= 5000 Then Return False
            d.RemoveParameters()
            d.AddReturnValue()
            Dim dr As DataRow = d.ExecuteDataRow("sptCampaignRollupQueueGetNext")
            ' A non-positive return value or a missing row ends the loop.
            If (d.ReturnValue > 0) Then
                If Not dr Is Nothing Then
                    Dim camKeyNum = u.OverrideNull(dr.Item("CampaignKey"), 0L)
                    d.RemoveParameters()
                    d.AddParameter("@CampaignKey", camKeyNum)
                    d.ExecNonQuery("sptCampaignRollupUpdate")
                    Return True
                Else
                    Return False
                End If
            End If
            Return False
        End Function

        Public Sub LogMessage(sMessage As String, Optional ForceWrite As Boolean = False)
            Dim tr As IO.StreamWriter

            Try
                ' Appends to MessagesCampaignRollup.txt, opening and closing the file for each
                ' message. Any file error is ignored.
                If u.FileExists(AppDomain.CurrentDomain.SetupInformation.ApplicationBase + "AllLogging.txt") Or ForceWrite Or loggingActive Then

                    tr = New IO.StreamWriter(AppDomain.CurrentDomain.SetupInformation.ApplicationBase + "MessagesCampaignRollup.txt", True)
                    tr.WriteLine(sMessage)
                    tr.Close()
                    tr = Nothing
                End If
            Catch ex As Exception

            End Try
        End Sub

    End Class

End Namespace
