Option Explicit On
Imports com.TheSilentGroup.Fluorine

''' <summary>
''' What every PlaidConnect method returns: the payload as Plaid sent it, or the error_code and
''' error_message entries the method put together itself. resp may be Nothing.
''' </summary>
Public Class PlaidResponse
    Private u As New Support.Utilities
    Public resp As ASObject

    ''' <summary>
    ''' Starts with an empty payload.
    ''' </summary>
    Public Sub New()
        resp = New ASObject()
    End Sub

    ''' <summary>
    ''' Keeps args as the payload, Nothing included.
    ''' </summary>
    Public Sub New(args As ASObject)
        resp = args
    End Sub

    ''' <summary>
    ''' True when the payload holds an error_code.
    ''' </summary>
    Public ReadOnly Property hasError As Boolean
        Get
            Return resp IsNot Nothing AndAlso u.OverrideNull(resp("error_code")).Length > 0
        End Get
    End Property

    Public ReadOnly Property errorMessage As String
        Get
            If resp Is Nothing Then Return ""
            Return u.OverrideNull(resp("error_message"))
        End Get
    End Property

    ''' <summary>
    ''' The GL account that downloadPlaidItemCCTransactions was on when it failed; 0 when not set.
    ''' </summary>
    Public ReadOnly Property glAccountKey As Long
        Get
            If resp Is Nothing Then Return 0
            Return u.OverrideNull(resp("glAccountKey"), 0L)
        End Get
    End Property
End Class

''' <summary>
''' Thrown by PlaidConnect.sendPlaidRequest when no response could be had; status holds the
''' error_code and error_message that the callers return in a PlaidResponse.
''' </summary>
Public Class PlaidException
    Inherits Exception
    Public status As ASObject

    Public Sub New(status As ASObject)
        MyBase.New(CStr(status("error_message")))
        Me.status = status
    End Sub
End Class
