' Holds the numeric enumerations shared across the program, each backed by Integer except
' DataType, which is Short. Every member has an explicit value, so reordering members leaves their
' numbers alone, while changing a number changes what any stored or passed value means.
Namespace Support

    ''' <summary>
    ''' Runs 1 through 9 with no zero member, so an unassigned field of this type holds 0, which
    ''' matches no name.
    ''' </summary>
    Public Enum DefaultAccountType As Integer
        AR = 1
        AP = 2
        Sales = 3
        Expense = 4
        Cash = 5
        UnappliedCash = 6
        WriteOff = 7
        AdvanceBilling = 8
        PurchaseDiscounts = 9
    End Enum

    Public Enum DisplayStatus As Integer
        Hidden = 1
        Minimized = 2
        Maximized = 3
    End Enum

    ''' <summary>
    ''' The tens digit groups the classes: 10s assets, 20s liabilities, 30s equity, 40s income, 50s
    ''' costs and expenses, and All = 0 sits outside every group; for example, LongTermLiability 22
    ''' \ 10 = 2 puts it with AP.
    ''' </summary>
    Public Enum GLAccountType As Integer
        All = 0
        Bank = 10
        AR = 11
        CurrentAsset = 12
        FixedAsset = 13
        OtherAsset = 14
        AP = 20
        CurrentLiability = 21
        LongTermLiability = 22
        EquityNoClose = 30
        EquityClose = 31
        RetainedEarnings = 32
        Income = 40
        IncomeOther = 41
        COGS = 50
        Expenses = 51
        ExpensesOther = 52
    End Enum

    Public Enum ImportType As Integer
        Contacts = 1
        ContactHistory = 2
        Employees = 3
        ExpenseReportItems = 4
        PurchaseItems = 5
        GLAccounts = 6
        PaymentTerms = 7
        SalesTax = 8
        Services = 9
        BillingItems = 10
        Invoices = 11
        Vouchers = 12
        Projects = 13
        ProjectTasks = 14
        ProjectCreativeBriefs = 15
        ProjectEstimates = 16
        ProjectChangeOrders = 17
        PurchaseOrders = 18
        ClientPayments = 19
        VendorPayments = 20
        TimeSheets = 21
        ExpenseReports = 22
        MiscProjectCosts = 23
        JournalEntries = 24
        ProjectTypes = 25
        Classes = 26
        ProjectStatus = 27
        Departments = 28
        ProjectBillingStatus = 29
        Calendar = 30
        ''' <summary>
        ''' Values 31 to 34 are not used, so this member is 35 rather than 31.
        ''' </summary>
        ProjectTaskAssignments = 35
    End Enum

    ''' <summary>
    ''' Starts at 0, so a default-initialized value reads as Purchase.
    ''' </summary>
    Public Enum ItemType As Integer
        Purchase = 0
        Print = 1
        Broadcast = 2
    End Enum

    Public Enum ProjectActiveStatus As Integer
        All = 0
        ActiveOnly = 1
        NotClosed = 2
    End Enum

    ''' <summary>
    ''' 0 is NoRestrictions, so an unset value carries no restriction.
    ''' </summary>
    Public Enum TaskRestriction As Integer
        NoRestrictions = 0
        ScheduleOnly = 1
        BudgetOnly = 2
        SummaryOnly = 3
    End Enum

    ''' <summary>
    ''' Passed as OverrideBlank's RoundTo: Number keeps the 2 decimals that are its default.
    ''' </summary>
    Public Enum DataType As Short
        Number = 2
    End Enum

    ''' <summary>
    ''' Passed as getEncryptedAuthToken's daysToExpire: the days a token sent with such a link
    ''' stays valid, the 5 of the other notification links.
    ''' </summary>
    Public Enum ExternalAuthTokenTypes As Integer
        ActionNotificationReview = 5
    End Enum

End Namespace
