' Wraps an ASObject response and reads its error state from the "error" and "error_message"
' entries; if no object is set, reads fall back to an empty ASObject instead of Nothing.
Namespace Support
Public Class AvaTaxResponse
    Private u As New Support.Utilities
    Private _resp As com.TheSilentGroup.Fluorine.ASObject
    Public Property resp As com.TheSilentGroup.Fluorine.ASObject
        Get
            ' When unset, each Get returns a new empty ASObject, so items added to it are not
            ' kept.
            If _resp IsNot Nothing Then
                Return _resp
            Else
                Return New com.TheSilentGroup.Fluorine.ASObject
            End If
        End Get
        Set(value As com.TheSilentGroup.Fluorine.ASObject)
            _resp = value
        End Set
    End Property
    Public ReadOnly Property hasError As Boolean
        Get
            ' Any non-empty "error", text or object, counts as an error, whatever "error_message" holds.
            Return IIf(Convert.ToString(resp.Item("error")).Length > 0, True, False)
        End Get
    End Property
    Public ReadOnly Property errorMessage As String
        Get
            Return u.OverrideNull(resp.Item("error_message"))
        End Get
    End Property
    ''' <summary>
    ''' Passing nothing leaves _resp as Nothing, so hasError and errorMessage read from the empty
    ''' fallback.
    ''' </summary>
    Public Sub New(Optional resp As com.TheSilentGroup.Fluorine.ASObject = Nothing)
        _resp = resp
    End Sub
End Class
End Namespace
