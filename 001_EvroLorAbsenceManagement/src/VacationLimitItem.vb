''' <summary>
''' Yearly leave limit record stored through SetVacationLimit. VacationTool recalculates
''' LeaveOfPrevYear in days and OverTimeLeaveOfPrevYear from overtime hours.
''' </summary>
Public Class VacationLimitItem
    ''' <summary>
    ''' Any Integer is accepted, including 0 or a negative year, because neither the constructors
    ''' nor the property check the value.
    ''' </summary>
    Private _VacationYear As Integer
    ''' <summary>
    ''' Decimal lets the limit hold fractional days, for example 20.5 rather than only whole days.
    ''' </summary>
    Private _VacationLimitInDays As Decimal
    ''' <summary>
    ''' Nullable, so a record can have no expiry date at all; HasValue tells that case apart from a
    ''' set date.
    ''' </summary>
    Private _VacationExpiryDate As Nullable(Of Date)
    Private _LeaveOfPrevYear As Decimal
    ''' <summary>
    ''' VacationTool fills this from CalculateOverTimeSumOfPrevYear, which adds hour values. So this
    ''' field holds hours, while the limit fields hold days.
    ''' </summary>
    Private _OverTimeLeaveOfPrevYear As Decimal
    Private _LeavePaid As Decimal
    Private _ExtraLeave As Decimal
    Private _ExtraLeaveComment As String
    ''' <summary>
    ''' Only the constructors and the Imported property write this flag, and nothing in this class
    ''' reads it.
    ''' </summary>
    Private _Imported As Boolean

    ''' <summary>
    ''' No constructor writes this flag, so only the ManuallySet setter can make it True.
    ''' </summary>
    Private _ManuallySet As Boolean
    ''' <summary>
    ''' ULong cannot go negative, so 0 is the only value that marks a missing user here.
    ''' </summary>
    Private _SetByUserID As ULong
    Private _VacationNote As String

    ''' <summary>
    ''' VacationNote starts empty rather than Nothing. ExtraLeaveComment stays Nothing unless a
    ''' constructor sets it.
    ''' </summary>
    Public Sub New()
        Me.VacationNote = String.Empty
    End Sub

    ''' <summary>
    ''' ManuallySet is not assigned here and stays False. SetByUserID is 0 when omitted.
    ''' </summary>
    Public Sub New(year As Integer, vacationLimitInDays As Decimal, vacationExpiryDate As Nullable(Of Date),
                   leaveOfPrevYear As Decimal, overTimeLeaveOfPrevYear As Decimal, leavePaid As Decimal,
                   extraLeave As Decimal, extraLeaveComment As String, imported As Boolean, Optional setByUserID As ULong = 0)

        ' Chaining to the parameterless constructor first gives VacationNote its empty default,
        ' because this overload takes no note argument.
        Me.New()
        ' Each argument goes through its property setter, and every setter stores the value as
        ' given with no range or null check.
        Me.VacationYear = year
        Me.VacationLimitInDays = vacationLimitInDays
        Me.VacationExpiryDate = vacationExpiryDate
        Me.LeaveOfPrevYear = leaveOfPrevYear
        Me.OverTimeLeaveOfPrevYear = overTimeLeaveOfPrevYear
        Me.LeavePaid = leavePaid
        Me.ExtraLeave = extraLeave
        Me.ExtraLeaveComment = extraLeaveComment
        Me.Imported = imported
        Me.SetByUserID = setByUserID
        Me.VacationNote = VacationNote
    End Sub

    ''' <summary>
    ''' Delegates first and assigns VacationNote last, so the note passed here is the one kept.
    ''' </summary>
    Public Sub New(year As Integer, vacationLimitInDays As Decimal, vacationExpiryDate As Nullable(Of Date),
               leaveOfPrevYear As Decimal, overTimeLeaveOfPrevYear As Decimal, leavePaid As Decimal,
               extraLeave As Decimal, extraLeaveComment As String, imported As Boolean, vacationNote As String, Optional setByUserID As ULong = 0)

        ' Passing setByUserID through keeps the caller's ID, or the default 0, in the chained
        ' constructor.
        Me.New(year, vacationLimitInDays, vacationExpiryDate, leaveOfPrevYear, overTimeLeaveOfPrevYear, leavePaid, extraLeave, extraLeaveComment, imported, setByUserID)
        ' A Nothing argument replaces the empty default from the parameterless constructor, so the
        ' note can end up Nothing.
        Me.VacationNote = vacationNote
    End Sub

    ''' <summary>
    ''' Every property in this class reads or writes only its own backing field, so setting one
    ''' never changes another.
    ''' </summary>
    Public Property VacationYear() As Integer
        Get
            Return Me._VacationYear
        End Get
        Set(ByVal value As Integer)
            Me._VacationYear = value
        End Set
    End Property

    Public Property VacationLimitInDays() As Decimal
        Get
            Return Me._VacationLimitInDays
        End Get
        Set(ByVal value As Decimal)
            Me._VacationLimitInDays = value
        End Set
    End Property

    Public Property VacationExpiryDate() As Nullable(Of Date)
        Get
            Return Me._VacationExpiryDate
        End Get
        Set(ByVal value As Nullable(Of Date))
            Me._VacationExpiryDate = value
        End Set
    End Property

    Public Property LeaveOfPrevYear() As Decimal
        Get
            Return Me._LeaveOfPrevYear
        End Get
        Set(ByVal value As Decimal)
            Me._LeaveOfPrevYear = value
        End Set
    End Property

    ''' <summary>
    ''' The value comes back in the hours it was stored in, since nothing in this class converts it
    ''' to days.
    ''' </summary>
    Public Property OverTimeLeaveOfPrevYear() As Decimal
        Get
            Return Me._OverTimeLeaveOfPrevYear
        End Get
        Set(ByVal value As Decimal)
            Me._OverTimeLeaveOfPrevYear = value
        End Set
    End Property

    Public Property LeavePaid() As Decimal
        Get
            Return Me._LeavePaid
        End Get
        Set(ByVal value As Decimal)
            Me._LeavePaid = value
        End Set
    End Property

    Public Property ExtraLeave() As Decimal
        Get
            Return Me._ExtraLeave
        End Get
        Set(ByVal value As Decimal)
            Me._ExtraLeave = value
        End Set
    End Property

    ''' <summary>
    ''' Reads Nothing after the parameterless constructor until a value is set.
    ''' </summary>
    Public Property ExtraLeaveComment() As String
        Get
            Return Me._ExtraLeaveComment
        End Get
        Set(ByVal value As String)
            Me._ExtraLeaveComment = value
        End Set
    End Property

    Public Property Imported() As Boolean
        Get
            Return Me._Imported
        End Get
        Set(ByVal value As Boolean)
            Me._Imported = value
        End Set
    End Property

    Public Property ManuallySet() As Boolean
        Get
            Return Me._ManuallySet
        End Get
        Set(ByVal value As Boolean)
            Me._ManuallySet = value
        End Set
    End Property

    Public Property SetByUserID() As ULong
        Get
            Return Me._SetByUserID
        End Get
        Set(ByVal value As ULong)
            Me._SetByUserID = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the empty string by default, but the setter and the note-taking constructor both
    ''' accept Nothing.
    ''' </summary>
    Public Property VacationNote() As String
        Get
            Return Me._VacationNote
        End Get
        Set(ByVal value As String)
            Me._VacationNote = value
        End Set
    End Property
End Class
