Namespace Support
Public Class BlockoutDays

    'This is required to track blockout days. It determines the status of the cache
    Enum BlockoutCacheStatus
        Current = 1
        OutOfDate = -1
        NotExists = -2
        ErrorOccurred = -3
    End Enum

    Public blockoutCache As DataTable
    Public cacheStatus As BlockoutCacheStatus
    Public ReadOnly Property cacheExists As Boolean
        Get
            ' Current and OutOfDate count as existing. NotExists, ErrorOccurred and an unassigned
            ' status do not.
            Return cacheStatus = BlockoutCacheStatus.Current OrElse cacheStatus = BlockoutCacheStatus.OutOfDate
        End Get
    End Property

End Class
End Namespace
