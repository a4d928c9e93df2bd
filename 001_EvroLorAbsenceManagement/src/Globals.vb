''' <summary>
''' Shared constants: the Settings keys, each equal to its own name, and a .NET date format string
''' that yields an abbreviated weekday, a comma, then day.month.year with zero-padded day and month;
''' weekday text follows the formatting culture.
''' </summary>
Public Module Globals

#Region "Settings"

    Public Const START_OF_BUSINESS_YEAR As String = "START_OF_BUSINESS_YEAR"
    Public Const ANNUAL_LEAVE As String = "ANNUAL_LEAVE"
    Public Const ANNUAL_LEAVE_EXPIRATION As String = "ANNUAL_LEAVE_EXPIRATION"
    Public Const ALLOW_HALF_DAY_ENTRIES As String = "ALLOW_HALF_DAY_ENTRIES"
    Public Const DEFAULT_EMPLOYEE_REGION As String = "DEFAULT_EMPLOYEE_REGION"
    Public Const OVERTIME_DEDUCTION_FULL_DAY As String = "OVERTIME_DEDUCTION_FULL_DAY"
    Public Const OVERTIME_DEDUCTION_HALF_DAY As String = "OVERTIME_DEDUCTION_HALF_DAY"

#End Region

    ''' <summary>
    ''' Date format of the days listed in absence messages (weekday and date).
    ''' </summary>
    Public Const HOLDATE_DATE_FORMAT As String = "ddd, dd.MM.yyyy"

End Module
