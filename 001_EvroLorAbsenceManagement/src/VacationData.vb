''' <summary>
''' Holds one year's leave figures as plain properties: a Year, six Decimal amounts and an
''' ExpiryDate, each backed by a private field. It has no methods or calculations, so keeping the
''' amounts consistent is left to whoever fills it.
''' </summary>
<Obsolete("Use VacationYearStatistics-based workflow")>
Public Class VacationData

    ''' <summary>
    ''' Year stays 0 until assigned, and the setter accepts any integer.
    ''' </summary>
    Private _Year As Integer
    ''' <summary>
    ''' Each Decimal starts at 0, and no setter checks sign or range. For example, an ExpiredLeave
    ''' of 3 against a LeaveOfPrevYearInDays of 1 is kept as given.
    ''' </summary>
    Private _LeaveOfPrevYearInDays As Decimal
    Private _SpareLeaveInDays As Decimal
    Private _ExtraLeaveInDays As Decimal
    Private _PaidLeave As Decimal
    Private _RemainingLeaveForNextYear As Decimal
    Private _ExpiredLeave As Decimal
    ''' <summary>
    ''' Left unassigned, ExpiryDate holds the Date default of 01/01/0001 00:00:00.
    ''' </summary>
    Private _ExpiryDate As Date

    Public Property Year() As Integer
        Get
            Return Me._Year
        End Get
        Set(ByVal value As Integer)
            Me._Year = value
        End Set
    End Property

    Public Property LeaveOfPrevYearInDays() As Decimal
        Get
            Return Me._LeaveOfPrevYearInDays
        End Get
        Set(ByVal value As Decimal)
            Me._LeaveOfPrevYearInDays = value
        End Set
    End Property

    Public Property SpareLeaveInDays() As Decimal
        Get
            Return Me._SpareLeaveInDays
        End Get
        Set(ByVal value As Decimal)
            Me._SpareLeaveInDays = value
        End Set
    End Property

    Public Property ExtraLeaveInDays() As Decimal
        Get
            Return Me._ExtraLeaveInDays
        End Get
        Set(ByVal value As Decimal)
            Me._ExtraLeaveInDays = value
        End Set
    End Property

    Public Property PaidLeave() As Decimal
        Get
            Return Me._PaidLeave
        End Get
        Set(ByVal value As Decimal)
            Me._PaidLeave = value
        End Set
    End Property

    Public Property RemainingLeaveForNextYear() As Decimal
        Get
            Return Me._RemainingLeaveForNextYear
        End Get
        Set(ByVal value As Decimal)
            Me._RemainingLeaveForNextYear = value
        End Set
    End Property

    Public Property ExpiredLeave() As Decimal
        Get
            Return Me._ExpiredLeave
        End Get
        Set(ByVal value As Decimal)
            Me._ExpiredLeave = value
        End Set
    End Property

    Public Property ExpiryDate() As Date
        Get
            Return Me._ExpiryDate
        End Get
        Set(ByVal value As Date)
            Me._ExpiryDate = value
        End Set
    End Property
End Class
