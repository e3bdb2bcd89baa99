' Part of the stand-in replacing the Chilkat library (not served): the base of its classes, which
' report a failed call in LastErrorText, as the library does, instead of throwing.
Namespace Chilkat

    Public MustInherit Class LastErrorBase
        Public Property LastErrorText As String = ""

        ''' <summary>
        ''' Runs oWork and gives back its result; when it throws, its message goes into LastErrorText
        ''' and oFailed comes back. bClear first clears what an earlier call left in LastErrorText.
        ''' </summary>
        Protected Function Attempt(Of T)(ByVal oFailed As T, ByVal oWork As Func(Of T), Optional ByVal bClear As Boolean = True) As T
            If bClear Then LastErrorText = ""
            Try
                Return oWork()
            Catch ex As Exception
                LastErrorText = ex.Message
                Return oFailed
            End Try
        End Function

        ''' <summary>As above for work without a result: True when it ran through, False when it threw.</summary>
        Protected Function Attempt(ByVal oWork As Action, Optional ByVal bClear As Boolean = True) As Boolean
            Return Attempt(False, Function()
                                      oWork()
                                      Return True
                                  End Function, bClear)
        End Function
    End Class

End Namespace
