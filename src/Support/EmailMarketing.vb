' Synchronises each company's contacts, marketing lists and campaign activity with an external
' email marketing system. sync reads the mailing setups that have auto-sync and at least one sync
' option enabled, and creates a processor for the setup's EmailSystem. It runs user sync, campaign
' processing or both through that processor, then calls updateLastSync. Each company runs inside
' its own Try, so a failure is force-logged and the loop moves to the next company without
' stamping LastSync. syncStartUtc is state shared between the two methods: sync sets it per
' company and updateLastSync reads it.
Imports com.TheSilentGroup.Fluorine
Imports WelneLio.Framework
Imports WelneLio.DORLEMEXWebServices
Namespace Support
Public Class EmailMarketing
	Dim myEmmaWS As New myEmma.emmaRemoteService_Service, activityKey As Long = 0, mailingSetup As DataSet, userList As DataSet, deleteList As DataSet
	Private d As DAL
	Private u As New Utilities, s As CompanySettings
    Private loggingActive As Boolean = False
    Private syncStartUtc As DateTime

	Public Sub New(sConn As String, ByRef oCompanySettings As CompanySettings, TMSettings As Config)
		d = New DAL(sConn)
		u = New Utilities
		s = oCompanySettings
		loggingActive = TMSettings.loggingActive
	End Sub

	Public Sub sync()
        Dim dr As DataRow, dv As DataView, Processor As WelneLio.Framework.EmailMarketing.IEmailMarketingBase, dt As DataTable
        Dim bln As Boolean = False
        Dim isUserSyncActive As Boolean = False
		Try
			d.RemoveParameters()
			' Setups are read with the most recently synced first. The NOLOCK hint reads without
			' waiting on locks held by other writers.
			dv = d.ExecuteDataView(CommandType.Text, "SELECT * FROM tMailingSetup (NOLOCK) WHERE AutoSync = 1 AND (AddActivityForBB = 1 OR AddActivityForClick = 1 OR AddActivityForOpens = 1 OR BBDeactivate = 1 OR BBRemoveFromLists = 1 OR BBDelete = 1 OR SyncUsers = 1) ORDER BY LastSync DESC")
			For Each dr In dv.Table.Rows
				Try
					LogMessage("******************************************************************************")
                    LogMessage("START - " & dr("CompanyKey"))
					LogMessage("******************************************************************************")
					Select Case dr("EmailSystem").ToString.ToUpper
						Case "MYEMMA"
							Processor = New WelneLio.Framework.EmailMarketingCore(d, dr("CompanyKey"), 0L, "EmailMarketing - TM", Nothing)
						Case "EMMAJSON"
							Processor = New WelneLio.Framework.EmailMarketing.EmmaJSON(d, dr("CompanyKey"), 0L, "EmailMarketing - TM")
							' startTime is assigned here only for the second processor type.
							Processor.startTime = Now
						Case Else
							' An unrecognised EmailSystem skips the company entirely, including
							' the LastSync update.
							Continue For
					End Select
					LogMessage("start time initialized - " & Processor.startTime)
					' Taken before any remote work so updateLastSync can subtract this company's
					' whole sync duration.
					syncStartUtc = DateTime.UtcNow
                    If u.DBBool(dr("SyncUsers")) Then : isUserSyncActive = True : Else : isUserSyncActive = False : End If

                    ' bln is True when any of the six AddActivityFor or BB options is on. It gates
                    ' campaign processing, while isUserSyncActive gates member and group sync.
                    If u.DBBool(dr("AddActivityForBB")) Or u.DBBool(dr("AddActivityForClick")) Or u.DBBool(dr("AddActivityForOpens")) Or u.DBBool(dr("BBDeactivate")) Or u.DBBool(dr("BBRemoveFromLists")) Or u.DBBool(dr("BBDelete")) Then : bln = True : Else : bln = False : End If
                    If bln = True Or isUserSyncActive = True Then
                        If isUserSyncActive = True Then

                            ' Runs addFields only while the row's initialized value is not 1.
                            ' updateInitialized is called right after it for that setup.
                            If Not dr("initialized") = 1 Then

                                Processor.addFields()
                                Processor.updateInitialized(dr)
                            End If
                            'update deletedUsers
                            Processor.initDeleteList(u.OverrideNull(dr("LastSync"), "01/01/1901"))

                            Processor.deleteMember(u.getArrayFromDataTable(Processor.getDeleteList))

                            Processor.initUserList(u.OverrideNull(dr("LastSync"), "01/01/1901"))
                            Processor.updateMember(u.getArrayFromDataTable(Processor.getUserList))
                        End If
                        d.RemoveParameters()
                        d.AddParameter("@CompanyKey", dr.Item("companyKey"), 0, 0)
                        dt = d.ExecuteDataTable("sptMarketingListGetList")
                        ' The list query runs whenever either flag is on, but groups are only
                        ' touched when user sync is active. A null or zero ExternalMarketingKey
                        ' marks a list with no external group yet, so the group is created;
                        ' otherwise it is updated. Members are added in both cases.
                        For i As Integer = 0 To dt.Rows.Count - 1
                            Dim asObj As ASObject = u.getASObjectFromDataRow((dt.Rows(i)))
                            If isUserSyncActive = True Then
                                If u.OverrideNull(dt.Rows(i).Item("ExternalMarketingKey"), 0L) = 0 Then
                                    Processor.createGroup((asObj))
                                Else
                                    Processor.updateGroups((asObj))
                                End If
                                Processor.addMembersToGroup((asObj))
                            End If
                        Next

                        'now process campaigns if we are also syncing blackbox
                        If bln = True Then
                            Dim result As ASObject = Processor.getCampaigns(Nothing)

                            ' Each entry of the returned campaigns object is passed to
                            ' processCampaigns through its value.
                            For Each i In result
                                Processor.processCampaigns(i.value)
                            Next

                        End If
                        'update lastSync on tMailingSetup
                        updateLastSync(dr)

                        Processor = Nothing
                    End If
				Catch ex As Exception
					LogMessage(ex.Message & " || CompanyKey => " & dr("CompanyKey").ToString & " || " & ex.StackTrace, True)
				End Try
			Next
		Catch ex As Exception
			LogMessage(ex.Message & ex.StackTrace, True)
		End Try
	End Sub

	Public Sub LogMessage(ms As String, Optional ForceWrite As Boolean = False)

		Try
			If u.fileExists(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "AllLogging.txt") _
					Or ForceWrite Or loggingActive Then
				Dim objWriter As New System.IO.StreamWriter(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "MessagesEmailMarketing.txt", True)
				objWriter.WriteLine(ms)
				objWriter.Close()
				objWriter = Nothing
			End If
		Catch ex As Exception
		End Try
	End Sub
	''' <summary>
	''' Must run after sync has set syncStartUtc for the same company. Seconds are rounded up, so a
	''' 42.3-second sync gives 43, and LastSync lands at or just before the real start. The next
	''' run's window therefore overlaps the previous one rather than leaving a gap.
	''' </summary>
	Public Sub updateLastSync(ByVal dr As DataRow)
		Dim companyKey As Integer = dr("CompanyKey")
		Dim sSQL As String = ""
		' LastSync is stamped with the database's UTC time less the seconds this company's sync
		' took, so it marks when the sync started.
		sSQL = "UPDATE tMailingSetup SET LastSync = DATEADD(second, -@SyncSeconds, GETUTCDATE()) WHERE CompanyKey = " & companyKey.ToString
		d.RemoveParameters()
		d.AddParameter("@SyncSeconds", CInt(Math.Ceiling(DateTime.UtcNow.Subtract(syncStartUtc).TotalSeconds)))
        d.ExecNonQuery(System.Data.CommandType.Text, sSQL)
    End Sub
End Class
End Namespace
