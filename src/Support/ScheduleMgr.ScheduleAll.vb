' Walks every unlocked company and decides whether its automatic project rescheduling should run
' now, at company level or separately for each office. For each company it reads a time zone
' index, works out 1:00 local time on the current local date as a UTC fallback, and counts offices
' that carry their own RescheduleProjects value. If any do, every office row plus a synthetic "No
' Office" row is dispatched; otherwise the company row itself is. In threaded mode, rows not yet
' due go to spScheduleProcessGetMissed instead. The shared mhUpdatedCompanies table is reset at
' the start of each pass.
Imports System.Threading

Namespace Support
Partial Public Class ScheduleMgr

    ''' <summary>
    ''' When threaded is False, every row is processed inline whatever its date, because "Not
    ''' threaded" makes each due-check true; when True, only overdue rows are queued to the thread
    ''' pool.
    ''' </summary>
    Public Sub ScheduleAll(Optional ByVal threaded As Boolean = False)

        Dim rescheduleDate As Date
        ' All due-checks compare against this current UTC moment, so stored reschedule dates are
        ' treated as UTC.
        Dim today As Date = Now.ToUniversalTime()

        'reschedule projects schedule time is 5:00 UTC (DST doesn't matter)
        'to show in CT as 1
        'so perhaps reschedule emails should go out at 12 CT, and adhocs at 2 CT.
        Dim tomorrow As Date = Date.Parse(today.ToShortDateString & " " & "5:00")
        Dim officesDt As DataTable
        Dim oCompaniesDt As DataTable

        Dim officesDr As DataRow
        Dim oCompanyDr As DataRow
        Dim oSQL As String
        Dim companySQL As String
        Dim officeSQL As String
        Dim officeRow As DataRow
        Dim CurrentProcessCompanyKey As Int64
        Dim CompanyTimeZoneIndex As Int64

        Try

            mhUpdatedCompanies = New Hashtable

            Dim dal = New DAL(msConn)

            ' Locked companies are skipped; company-level rows carry ScheduleByOffice 0, while the
            ' office rows built below carry 1.
            companySQL = "Select c.CompanyKey, CompanyName, AutoScheduleProjects, RescheduleProjects, UseOffice, 0 as ScheduleByOffice, Customizations From tCompany c (nolock)  "
            companySQL &= " inner join tPreference pr (nolock) on c.CompanyKey = pr.CompanyKey"
            companySQL &= " Where c.Locked = 0"

            dal.RemoveParameters()
            oCompaniesDt = dal.ExecuteDataTable(CommandType.Text, companySQL)

            For Each oCompanyDr In oCompaniesDt.Rows

                CurrentProcessCompanyKey = u.OverrideBlank(oCompanyDr("CompanyKey"), 0L, "")

                ' A case-insensitive substring match on the Customizations text triggers a
                ' parameterless stored procedure before normal scheduling.
                If u.OverrideBlank(oCompanyDr("Customizations")).ToLower.IndexOf("fusionpastbucket") >= 0 Then
                    dal.RemoveParameters()
                    dal.ExecNonQuery("spScheduleFusionMissingManualBucket")
                End If

                ' 35 is the fallback index used when the lookup fails, returns no row or has a
                ' null TimeZoneIndex.
                CompanyTimeZoneIndex = 35
                Try
                    dal.RemoveParameters()
                    dal.AddParameter("@CompanyKey", oCompanyDr("CompanyKey"), 0, 0)
                    Dim dr As DataRow = dal.ExecuteDataRow("sptCompanyGet")
                    If Not dr Is Nothing Then
                        CompanyTimeZoneIndex = u.OverrideNull(dr("TimeZoneIndex"), 35L)
                    End If
                Catch ex As Exception
                    LogMessage("1: " & ex.Message, True)
                End Try

                ' Converts the UTC moment to the company's local date, pins it to 1:00 local, then
                ' back to UTC; e.g. local date March 3 gives 1:00 March 3 local, expressed in UTC.
                rescheduleDate = Date.Parse(u.ToLocalTime(today, CompanyTimeZoneIndex, tzs, -1, #1/1/1900#).ToShortDateString & " 1:00")
                tomorrow = u.ToUTCTime(rescheduleDate, CompanyTimeZoneIndex, tzs)


                officeSQL = "Select COUNT(*) As OfficeCount" & _
                                " From tOffice o (nolock) where o.CompanyKey  =  " & CurrentProcessCompanyKey.ToString & " And o.RescheduleProjects Is Not NULL"
                Dim Row As DataRow = Nothing
                ' If the count query fails, Row stays Nothing and the company-level branch below
                ' is taken.
                Try
                    dal.RemoveParameters()
                    Row = dal.ExecuteDataRow(CommandType.Text, officeSQL)
                Catch ex As Exception
                    LogMessage("2: " & ex.Message, True)
                End Try

                If Not Row Is Nothing AndAlso u.OverrideBlank(Row("OfficeCount"), 0L, "") > 0L Then

                    'Offices have their own automatic scheduling times.

                    oSQL = "Select o.OfficeKey, o.OfficeName, o.CompanyKey, o.TimeZoneIndex, c.CompanyName, pr.AutoScheduleProjects, o.RescheduleProjects, 1 As ScheduleByOffice, pr.RescheduleProjects As CompanyRescheduleProjects From tOffice o (nolock)  "
                    oSQL &= " inner join tCompany c (nolock) On o.CompanyKey = c.CompanyKey"
                    oSQL &= " inner join tPreference pr (nolock) On c.CompanyKey = pr.CompanyKey"

                    oSQL = oSQL & " Where o.CompanyKey =" & CurrentProcessCompanyKey.ToString

                    dal.RemoveParameters()
                    officesDt = dal.ExecuteDataTable(CommandType.Text, oSQL)

                    ' The added row with OfficeKey 0 covers company work outside any office, using
                    ' the company time zone and the company reschedule value or the computed
                    ' fallback.
                    officesDr = officesDt.NewRow
                    officesDr("OfficeKey") = 0
                    officesDr("OfficeName") = "No Office"
                    officesDr("CompanyKey") = oCompanyDr("CompanyKey")
                    officesDr("TimeZoneIndex") = CompanyTimeZoneIndex
                    officesDr("AutoScheduleProjects") = oCompanyDr("AutoScheduleProjects")
                    officesDr("RescheduleProjects") = u.OverrideBlank(oCompanyDr("RescheduleProjects"), tomorrow, "")
                    officesDr("CompanyRescheduleProjects") = u.OverrideBlank(oCompanyDr("RescheduleProjects"), tomorrow, "")
                    officesDr("ScheduleByOffice") = 1

                    officesDt.Rows.Add(officesDr)

                    For Each officeRow In officesDt.Rows
                        ' The fallback is recomputed per row in that row's own time zone; an
                        ' office's own RescheduleProjects wins, then the company's value, then
                        ' this fallback.
                        rescheduleDate = Date.Parse(u.ToLocalTime(today, officeRow("TimeZoneIndex"), tzs, -1, #1/1/1900#).ToShortDateString & " 1:00")
                        tomorrow = u.ToUTCTime(rescheduleDate, officeRow("TimeZoneIndex"), tzs)
                        rescheduleDate = u.OverrideBlank(officeRow("RescheduleProjects"), u.OverrideBlank(officeRow("CompanyRescheduleProjects"), tomorrow, ""), "")

                        ' Writes the resolved company value back into the row so the worker
                        ' receives a non-blank date.
                        officeRow("CompanyRescheduleProjects") = u.OverrideBlank(officeRow("CompanyRescheduleProjects"), tomorrow, "")

                        ' Or, not OrElse, evaluates both sides; the row runs when overdue or when
                        ' the call is not threaded.
                        If rescheduleDate < today Or Not threaded Then
                            startTime = Now
                            Try
                                If threaded Then
                                    ' The queued work receives a row still owned by officesDt, and
                                    ' this loop continues without waiting for it.
                                    ThreadPool.QueueUserWorkItem(AddressOf ScheduleProjectThread, officeRow)
                                Else
                                    ScheduleProjectThread(officeRow)
                                End If


                            Catch ex As Exception
                                ' Only failures from the inline call or from queueing land here;
                                ' exceptions thrown later on a pool thread are not caught by this
                                ' block.
                                LogMessage(ex.Message & vbCrLf & ex.StackTrace, False)
                                'Debug crash in rescheduling
                                If u.FileExists(System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "AllLogging.txt") Then
                                    DebugLogTasks(System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "MessagesRescheduleTasks.txt")
                                End If
                            End Try
                        Else
                            ' Not yet due in threaded mode: the missed-schedule procedure is
                            ' called with both company and office keys.
                            dal.RemoveParameters()
                            dal.AddParameter("@CompanyKey", u.OverrideNull(oCompanyDr("CompanyKey"), 0L), 0, 0)
                            dal.AddParameter("@OfficeKey", u.OverrideNull(officeRow("OfficeKey"), 0L), 0, 0)
                            dal.ExecNonQuery("spScheduleProcessGetMissed")
                        End If
                    Next

                Else

                    ' Company-level path: the company's own value is used, or the fallback
                    ' computed from the company time zone.
                    rescheduleDate = u.OverrideBlank(oCompanyDr("RescheduleProjects"), tomorrow, "")

                    If rescheduleDate < today Or Not threaded Then
                        ' Stores the resolved date in the row handed to the worker, replacing a
                        ' blank value.
                        oCompanyDr("RescheduleProjects") = rescheduleDate
                        startTime = Now
                        Try
                            If threaded Then
                                ThreadPool.QueueUserWorkItem(AddressOf ScheduleProjectThread, oCompanyDr)
                            Else
                                ScheduleProjectThread(oCompanyDr)
                            End If


                        Catch ex As Exception
                            LogMessage(ex.Message & vbCrLf & ex.StackTrace, False)
                            'Debug crash in rescheduling
                            If u.FileExists(System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "AllLogging.txt") Then
                                DebugLogTasks(System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "MessagesRescheduleTasks.txt")
                            End If
                        End Try
                    Else
                        ' Not yet due in threaded mode: the missed-schedule procedure is called
                        ' with the company key only.
                        dal.RemoveParameters()
                        dal.AddParameter("@CompanyKey", u.OverrideNull(oCompanyDr("CompanyKey"), 0L), 0, 0)
                        dal.ExecNonQuery("spScheduleProcessGetMissed")
                    End If

                End If
            Next oCompanyDr

        Catch ex As Exception
            ' Any error outside the inner handlers stops processing of the remaining companies;
            ' CurrentProcessCompanyKey names the company being handled, or 0 if none was reached.
            LogMessage("Error in ScheduleAll. CurrentProcessCompanyKey=" & CurrentProcessCompanyKey & ". " & ex.Message & ";" & ex.StackTrace, False)
            Try
                LogMessage("Calling Missed Schedule SP. CompanyKey=" & CurrentProcessCompanyKey, False)

                ' A new DAL is needed because the one declared inside the Try block is not in
                ' scope here.
                Dim dal = New DAL(msConn)
                dal.RemoveParameters()
                dal.AddParameter("@CompanyKey", CurrentProcessCompanyKey, 0, 0)
                dal.ExecNonQuery("spScheduleProcessGetMissed")
            Catch ex2 As Exception
                LogMessage("Error calling missed schedule SP. CompanyKey=" & CurrentProcessCompanyKey & "." & ex2.Message, False)
            End Try
        End Try
    End Sub

End Class
End Namespace
