' Defines the contract for an email-marketing provider: campaign, group, member and field
' operations that each take an untyped data payload, plus read-only access to mailing-info, user
' and delete tables, an initialized flag, a last-sync time and a settable start time.
Imports System.Data.SqlClient
Imports WelneLio.Support
Imports com.TheSilentGroup.Fluorine

Namespace Framework.EmailMarketing

    Public Interface IEmailMarketingBase

        Sub processCampaigns(data As Object)

        Function getCampaigns(data As Object) As ASObject

        Sub createGroup(data As Object)

        Sub updateGroups(data As Object)

        Sub addMembersToGroup(data As Object)

        Sub removeMembersFromGroup(data As Object)

        Sub addMember(data As Object)

        Sub updateMember(data As Object)

        Sub deleteMember(data As Object)

        Sub addFields()

        ReadOnly Property getMailingInfo As DataTable

        ReadOnly Property isInitialized As Boolean

        ReadOnly Property lastSync As DateTime

        ReadOnly Property getUserList As DataTable

        ReadOnly Property getDeleteList As DataTable

        Property startTime As DateTime

        ''' <summary>
        ''' Both list initializers default lastModified to a month/day/year string in 1901; because
        ''' it is a String, parsing it is left to the implementation.
        ''' </summary>
        Sub initUserList(Optional lastModified As String = "01/01/1901")

        Sub initDeleteList(Optional lastModified As String = "01/01/1901")

        Sub updateInitialized(data As Object)

        Function getMailingSetup() As DataRow

    End Interface

End Namespace
