' Computes one user's leave balance for one year from a list of calendar entries and formats parts
' of it for display. UserEntries is the only source: EntriesAbsences and EntriesModifiers filter
' it by calendar class, and each subtraction property sums charge values over a date window (year
' start to the day before expiry, the whole year, or up to CalculationDate). ExpiredLeave,
' LeaveEntitlement and LeaveRemaining combine these totals. Several public nullable fields
' override a computed value when set. The shared flags change results for every instance at once.
Imports EvroLor.Utils
Imports EvroLor.UserManagement

#Region "Class VacationYearStatistics"

Public Class VacationYearStatistics

    ''' <summary>
    ''' Shared, so changing it affects every instance; it adds pending absences to
    ''' LeaveSubtractionsBeforeExpiry, LeaveRemaining and LeaveRemainingOnDueDate.
    ''' </summary>
    Public Shared CalculateRequested As Boolean = False
    ''' <summary>
    ''' Shared; it picks the end of the charge window in LeaveSubtractionsBeforeExpiry: the day
    ''' before expiry when True, the year end when False.
    ''' </summary>
    Public Shared CalculatePartially As Boolean = True

    ''' <summary>
    ''' Per-instance switch, read only by LeaveRemaining, where it is OR'd with the shared
    ''' CalculateRequested.
    ''' </summary>
    Public CalculateRequestedEx As Boolean = False

    Public CarriedLeaveIsModified As Boolean = False

    Public Property CarriedLeaveModificationUserID As ULong

    Public Property User As User

    Public Property YearNumber As Integer
    ''' <summary>
    ''' Set when the instance is created; it is the cut-off for the due-date properties and for the
    ''' expiry test in LeaveRemainingOnDueDate.
    ''' </summary>
    Public Property CalculationDate As Date = DateTime.Now

    Public Property YearStartDate As Date
    Public Property YearEndDate As Date
    ''' <summary>
    ''' Public backing store, so assigning it directly skips the year adjustment in the ExpiryDate
    ''' setter.
    ''' </summary>
    Public Property _expiryDate As Date?
    Public Property IsExpiryDateManualSet As Boolean

    Public Overloads Property ExpiryDate As Date?
        Get
            Return _expiryDate
        End Get
        Set(ByVal value As Date?)
            ' Only month and day are kept and moved into YearNumber, so YearNumber must be set
            ' first; e.g. month 3, day 31 becomes day 31 of month 3 in YearNumber. Month 2, day 29
            ' throws when YearNumber is not a leap year.
            If value.HasValue Then
                _expiryDate = New Date(YearNumber, value.Value.Month, value.Value.Day)
            Else
                _expiryDate = value
            End If

        End Set
    End Property

    Public Property ExpiredLeaveToShow As Decimal

    Public Property AnnualLeave As Decimal
    Public Property Zusatzurlaub As Decimal
    Public Property SpecialLeave As Decimal
    Public Property LeavePaidBeforeExpiry As Decimal
    Public Property LeavePaidAfterExpiry As Decimal

    Public Property CarriedLeave As Decimal
    Public Property CarriedLeaveCache As Decimal

    Public ReadOnly Property LeaveSubtractionsApproved As Decimal
        Get
            ' The window ends the day before expiry, so the expiry day itself is not counted; with
            ' no expiry it covers the whole year.
            Dim dateUpTo As Date = Me.YearEndDate
            If ExpiryDate.HasValue Then
                dateUpTo = ExpiryDate.Value.AddDays(-1)
            End If

            Return -1 * EntriesAbsences.Where(
                Function(ce) ce.IsCompleted).Sum(
                Function(ce) ce.GetChargeValueInTimeRange(Me.YearStartDate, dateUpTo, Date.MinValue))
        End Get
    End Property

    Private _leaveSubtractionsApprovedEndYear As Decimal

    Public Property LeaveSubtractionsApprovedEndYear As Decimal
        Get
            ' Zero means "not set", so a stored zero cannot override the computed value, and the
            ' sum is recalculated on every read until a non-zero value is stored.
            If _leaveSubtractionsApprovedEndYear = 0 Then
                Return -1 * EntriesAbsences.Where(
                Function(ce) ce.IsCompleted).Sum(
                Function(ce) ce.GetChargeValueInTimeRange(Me.YearStartDate, Me.YearEndDate, Date.MinValue))
            End If

            Return _leaveSubtractionsApprovedEndYear
        End Get
        Set(value As Decimal)
            _leaveSubtractionsApprovedEndYear = value
        End Set
    End Property

    ''' <summary>
    ''' When this has a value, LeaveSubtractionsRequested returns it without summing entries.
    ''' </summary>
    Public _LeaveSubtractionsRequested As Decimal?

    Public ReadOnly Property LeaveSubtractionsRequested() As Decimal
        Get
            If _LeaveSubtractionsRequested.HasValue Then Return _LeaveSubtractionsRequested.Value

            Dim dateUpTo As Date = Me.YearEndDate
            If ExpiryDate.HasValue Then
                dateUpTo = ExpiryDate.Value.AddDays(-1)
            End If

            Return -1 * EntriesAbsences.Where(
                Function(ce) ce.IsPending).Sum(
                Function(ce) ce.GetChargeValueInTimeRange(Me.YearStartDate, dateUpTo, Date.MinValue))
        End Get

    End Property

    ''' <summary>
    ''' Same filter and window as LeaveSubtractionsRequested but always computed, so a preset
    ''' _LeaveSubtractionsRequested has no effect here.
    ''' </summary>
    Public ReadOnly Property LeaveSubtractionsRequestedEx As Decimal
        Get
            Dim dateUpTo As Date = Me.YearEndDate
            If ExpiryDate.HasValue Then
                dateUpTo = ExpiryDate.Value.AddDays(-1)
            End If

            Return -1 * EntriesAbsences.Where(
                Function(ce) ce.IsPending).Sum(
                Function(ce) ce.GetChargeValueInTimeRange(Me.YearStartDate, dateUpTo, Date.MinValue))
        End Get
    End Property

    Public ReadOnly Property LeaveSubtractionsRequestedWithExpiryDate As Decimal
        Get
            Dim dateUpTo As Date = Me.YearEndDate
            If ExpiryDate.HasValue Then
                dateUpTo = ExpiryDate.Value.AddDays(-1)
            End If

            Return -1 * EntriesAbsences.Where(
                Function(ce) ce.IsPending).Sum(
                Function(ce) ce.GetChargeValueInTimeRange(Me.YearStartDate, dateUpTo, Date.MinValue))
        End Get
    End Property
    Private _leaveSubtractionsRequestedEndYear As Decimal

    Public Property LeaveSubtractionsRequestedEndYear As Decimal
        Get
            ' Same zero-as-unset rule as LeaveSubtractionsApprovedEndYear, applied to pending
            ' absences over the whole year.
            If _leaveSubtractionsRequestedEndYear = 0 Then
                Return -1 * EntriesAbsences.Where(
                Function(ce) ce.IsPending).Sum(
                Function(ce) ce.GetChargeValueInTimeRange(Me.YearStartDate, Me.YearEndDate, Date.MinValue))

            End If

            Return _leaveSubtractionsRequestedEndYear
        End Get
        Set(value As Decimal)
            _leaveSubtractionsRequestedEndYear = value
        End Set
    End Property

    Public ReadOnly Property LeaveModifiersTotal As Decimal
        Get
            ' Completed modifiers over the whole year; unlike the subtractions, the sum is not
            ' negated before it is added to LeaveEntitlement.
            Return EntriesModifiers.Where(
                Function(ce) ce.IsCompleted).Sum(
                Function(ce) ce.GetChargeValueInTimeRange(Me.YearStartDate, Me.YearEndDate, Date.MinValue))
        End Get
    End Property

    Public ReadOnly Property LeaveSubtractionsBeforeExpiry As Decimal
        Get
            If Not ExpiryDate.HasValue Then
                Return 0
            End If

            ' AndAlso binds tighter than OrElse, so an entry counts if it is completed, or pending
            ' while CalculateRequested is on, and in both cases only if it starts before the
            ' expiry date. With CalculatePartially off, an absence that starts before expiry is
            ' charged through the year end.
            Return -1 * EntriesAbsences.Where(
                    Function(ce) (VacationYearStatistics.CalculateRequested AndAlso ce.IsPending OrElse ce.IsCompleted) AndAlso
                        ce.EntryStart < ExpiryDate.Value).Sum(
                    Function(ce) ce.GetChargeValueInTimeRange(Me.YearStartDate,
                        If(VacationYearStatistics.CalculatePartially = True, ExpiryDate.Value.AddDays(-1), Me.YearEndDate), Date.MinValue))
        End Get
    End Property

    Public ReadOnly Property ExpiredLeave As Decimal
        Get
            If Not ExpiryDate.HasValue Then
                Return 0
            End If

            ' Clamped at zero; e.g. carried 10, paid 2, used 5 gives 3 expired, while used 12
            ' gives 0 rather than -4.
            Return Math.Max(0,
                    Me.CarriedLeave -
                    Me.LeavePaidBeforeExpiry -
                    Me.LeaveSubtractionsBeforeExpiry)
        End Get
    End Property

    Public _LeaveEntitlement As Decimal?

    Public ReadOnly Property LeaveEntitlement As Decimal
        Get

            If _LeaveEntitlement.HasValue Then Return _LeaveEntitlement.Value
            ' A preset value wins; otherwise e.g. annual 25 + additional 5 + special 0 + modifiers
            ' 1 + carried 10 - paid before expiry 2 = 39.
            Return Me.AnnualLeave + Me.Zusatzurlaub + Me.SpecialLeave + Me.LeaveModifiersTotal + Me.CarriedLeave - Me.LeavePaidBeforeExpiry
        End Get
    End Property

    Public _LeaveRemaining As Decimal?

    Public ReadOnly Property LeaveRemaining As Decimal
        Get
            If _LeaveRemaining.HasValue Then Return _LeaveRemaining.Value
            ' With no ExpiryDate the comparison yields Nothing, which If treats as False, so no
            ' expired leave is deducted. Requested leave uses the whole-year total, not the total
            ' cut at expiry.
            Return Me.LeaveEntitlement -
                If(Me.ExpiryDate <= DateTime.Now,
                    Me.ExpiredLeave,
                    0) -
                Me.LeavePaidAfterExpiry -
                Me.LeaveSubtractionsApprovedEndYear -
                If(CalculateRequestedEx Or CalculateRequested, Me.LeaveSubtractionsRequestedEndYear, 0)
        End Get
    End Property

    Public ReadOnly Property LeaveRemainingOnDueDate As Decimal
        Get
            ' Like LeaveRemaining, but approved and requested leave are cut at CalculationDate,
            ' expiry is judged against CalculationDate, and only the shared CalculateRequested
            ' switches requested leave on.
            Return Me.LeaveEntitlement -
                If(Me.ExpiryDate <= Me.CalculationDate,
                    Me.ExpiredLeave,
                    0) -
                Me.LeavePaidAfterExpiry -
                Me.LeaveSubstractionsApprovedUptoDueDate -
                If(CalculateRequested, Me.LeaveSubstractionsRequestedUptoDueDate, 0)
        End Get
    End Property
    Public _LeaveSubstractionsApprovedUptoDueDate As Decimal?

    Public ReadOnly Property LeaveSubstractionsApprovedUptoDueDate As Decimal
        Get
            If _LeaveSubstractionsApprovedUptoDueDate.HasValue Then Return _LeaveSubstractionsApprovedUptoDueDate.Value
            ' Covers YearStartDate through CalculationDate; LeaveSubstractionsApprovedAfterDueDate
            ' starts the next day, so the two windows meet without overlapping.
            Return -1 * EntriesAbsences.Where(
                Function(ce) ce.IsCompleted).Sum(
                Function(ce) ce.GetChargeValueInTimeRange(Me.YearStartDate, Me.CalculationDate, Date.MinValue))
        End Get
    End Property

    Public _LeaveSubstractionsApprovedAfterDueDate As Decimal?

    Public ReadOnly Property LeaveSubstractionsApprovedAfterDueDate As Decimal
        Get
            If _LeaveSubstractionsApprovedAfterDueDate.HasValue Then Return _LeaveSubstractionsApprovedAfterDueDate.Value
            Return -1 * EntriesAbsences.Where(
                Function(ce) ce.IsCompleted).Sum(
                Function(ce) ce.GetChargeValueInTimeRange(Me.CalculationDate.AddDays(1), Me.YearEndDate, Date.MinValue))
        End Get
    End Property

    Public ReadOnly Property LeaveSubstractionsRequestedUptoDueDate As Decimal
        Get
            Return -1 * EntriesAbsences.Where(
                Function(ce) ce.IsPending).Sum(
                Function(ce) ce.GetChargeValueInTimeRange(Me.YearStartDate, Me.CalculationDate, Date.MinValue))
        End Get
    End Property

    ''' <summary>
    ''' All sums read this list; the Entries properties filter it again on each read, so changes to
    ''' the list show up on the next property access.
    ''' </summary>
    Public Property UserEntries As New List(Of Utils.CalendarEntry)

    Public ReadOnly Property EntriesAbsences As IEnumerable(Of Utils.CalendarEntry)
        Get
            Return UserEntries.Where(Function(ce) ce.Type.CalClass = "LEAVESUB_ABSENCE")
        End Get
    End Property

    Public ReadOnly Property EntriesModifiers As IEnumerable(Of Utils.CalendarEntry)
        Get
            Return UserEntries.Where(Function(ce) ce.Type.CalClass = "LEAVEMOD_PRESENCE")
        End Get
    End Property

    ''' <summary>
    ''' Returns text1 plus the date while the expiry is still ahead, text2 plus the date once it has
    ''' passed, and text3 when there is no expiry. A non-zero year only changes the year of the date
    ''' shown; the ahead-or-passed test still uses the real ExpiryDate.
    ''' </summary>
    Public Function VerfaelltText(ByVal text1 As String, ByVal text2 As String, ByVal text3 As String, Optional ByVal year As Integer = 0) As String
        Dim text As String = String.Empty
        If year = 0 Then
            If ExpiryDate.HasValue Then
                If ExpiryDate.Value > DateTime.Now Then
                    text = text1 & ExpiryDate.Value.ToShortDateString

                Else
                    text = text2 & ExpiryDate.Value.ToShortDateString
                End If
            Else
                text = text3
            End If
        Else
            If ExpiryDate.HasValue Then
                Dim date1 As New Date(year, ExpiryDate.Value.Month, ExpiryDate.Value.Day)
                If ExpiryDate.Value > DateTime.Now Then
                    text = text1 & date1.ToShortDateString
                Else
                    text = text2 & date1.ToShortDateString
                End If

            Else
                text = text3
            End If
        End If

        Return text
    End Function

    Public Function GenemigtText(Optional ByVal vorVerfallAnzeigen As Boolean = True) As String
        Dim text As String = String.Empty

        ' Shows "before expiry / whole year" only when an expiry exists and vorVerfallAnzeigen is
        ' set; "0.##" keeps at most two decimals, so 12.50 prints as 12.5.
        If ExpiryDate.HasValue And vorVerfallAnzeigen Then
            text = String.Format("{0} / {1}", LeaveSubtractionsApproved.ToString("0.##"), LeaveSubtractionsApprovedEndYear.ToString("0.##"))

        Else
            text = String.Format("{0}", LeaveSubtractionsApprovedEndYear.ToString("0.##"))
        End If

        Return text
    End Function

    Public Function GenemigtToolTip(Optional ByVal vorVerfallAnzeigen As Boolean = True) As String
        ' Returns Nothing instead of a tooltip when only the single whole-year value is meant to
        ' be shown.
        If vorVerfallAnzeigen = False Then
            Return Nothing
        End If

        Dim tooltip As String = String.Empty
        If ExpiryDate.HasValue Then
            tooltip = "Bis zum Verfalldatum / ganze Jahr"
        Else
            tooltip = "Ganze Jahr"
        End If

        Return tooltip
    End Function

    Public Function BeantragtText(Optional ByVal vorVerfallAnzeigen As Boolean = True) As String
        Dim text As String = String.Empty

        If ExpiryDate.HasValue AndAlso vorVerfallAnzeigen Then
            ' LeaveSubtractionsRequested honours a preset _LeaveSubtractionsRequested, while the
            ' whole-year figure comes from LeaveSubtractionsRequestedEndYear.
            text = String.Format("{0} / {1}", LeaveSubtractionsRequested.ToString("0.##"), LeaveSubtractionsRequestedEndYear.ToString("0.##"))

        Else
            text = String.Format("{0}", LeaveSubtractionsRequestedEndYear.ToString("0.##"))
        End If

        Return text
    End Function

    Public Function BeantragtToolTip(Optional ByVal vorVerfallAnzeigen As Boolean = True) As String
        If vorVerfallAnzeigen = False Then
            Return Nothing
        End If
        Dim tooltip As String = String.Empty
        ' The tooltip labels match the pair or single value that BeantragtText shows.
        If ExpiryDate.HasValue Then
            tooltip = "Bis zum Verfalldatum / ganze Jahr"
        Else
            tooltip = "Ganze Jahr"
        End If

        Return tooltip
    End Function


    Public Property SpecialLeaveComment() As String = String.Empty
    Public Property VacationNote() As String = String.Empty

End Class

#End Region
