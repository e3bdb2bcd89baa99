' Runs sptTaskUserHourGetForPlanningProject once for each active planning project whose company is
' active and has no owner company, passing the project key and reading nothing back. Any exception
' ends the run and is written to MessagesPlanningProject.txt in the application folder through
' LogMessage.
Imports System
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient

Namespace Support
    Public Class PlanningProjects
        Private d As DAL
        Private u As New Utilities

        Private loggingActive As Boolean = False

        Public Sub New(ByVal sConn As String, ByVal loggingActive As Boolean)

            d = New DAL(sConn)
            Me.loggingActive = loggingActive

        End Sub

        Public Sub ProcessPlanningProjects()

            Try
                Dim rowView As DataRowView
                Dim dvTmp As DataView

                dvTmp = d.ExecuteDataView(CommandType.Text, "Select * from tProject p (nolock) inner join tCompany c (nolock) on p.CompanyKey = c.CompanyKey " &
                                             "where c.Active = 1 and c.OwnerCompanyKey IS NULL and p.PlanningProject = 1 and p.Active = 1")

                If d.Populated Then
                    For Each rowView In dvTmp

                        Dim lPlanningProjectKey As Long = rowView.Item("ProjectKey")

                        ' Parameters are cleared before each call so every execution carries only
                        ' the current project key.
                        d.RemoveParameters()
                        d.AddParameter("@PlanningProjectKey", lPlanningProjectKey, 0, 0)
                        d.ExecNonQuery("sptTaskUserHourGetForPlanningProject")
                    Next
                End If
            Catch ex As Exception

                LogMessage(ex.Message & ex.StackTrace, True)

            End Try

        End Sub


        Public Sub LogMessage(ByVal ms As String, Optional ByVal ForceWrite As Boolean = False)

            Try

                ' A write happens when AllLogging.txt exists in the application folder, when
                ' forced, or when logging was enabled in the constructor; write errors are
                ' swallowed, so logging never throws.
                If u.FileExists(System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase() & "AllLogging.txt") Or ForceWrite Or loggingActive = True Then
                    Dim sw As New System.IO.StreamWriter(System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase() & "MessagesPlanningProject.txt", True)

                    sw.WriteLine(ms)
                    sw.Close()

                    sw = Nothing

                End If

            Catch ex As Exception

            End Try

        End Sub


    End Class
End Namespace
