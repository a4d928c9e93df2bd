''' <summary>
''' How collisions of a new entry are weighed, and which days users are taken as absent on when
''' a series of entries is checked.
''' </summary>
Public Class CollisionTests

    Private Shared Function Collision(level As EntryCreationWarningLevel, adjustable As Boolean) As CalendarEntryCollision
        Return New CalendarEntryCollision() With {.CollisionLevel = level, .Adjustable = adjustable}
    End Function

    ''' <summary>A manager for the rules that need one but no database: nothing connects here.</summary>
    Private Shared Function Manager() As AbsenceManager
        Return New AbsenceManager(EvroLor.DataManagement.DbEngine.MSSQL, "Data Source=127.0.0.1,1;Initial Catalog=none;User ID=none;Password=none")
    End Function

    <Fact>
    Public Sub HighestWarnLevelIsErrorAsSoonAsOneCollisionIsAnError()
        ' A result with no collisions yet reports NoWarning, so the level starts from nothing
        ' rather than from the first entry.
        Dim results As New CollisionTestResults()
        Assert.Equal(EntryCreationWarningLevel.NoWarning, results.HighestWarnLevel)

        results.EntryCollisions.Add(Collision(EntryCreationWarningLevel.Warning, False))
        results.EntryCollisions.Add(Collision(EntryCreationWarningLevel.WarningOnCreate, False))
        ' The other levels are combined.
        Assert.Equal(EntryCreationWarningLevel.Warning Or EntryCreationWarningLevel.WarningOnCreate, results.HighestWarnLevel)

        ' Once an Error is present the result is Error alone: the earlier warnings and the
        ' ActionAborted added after it are not combined into it, and the adjustable flag plays no
        ' part in the level.
        results.EntryCollisions.Add(Collision(EntryCreationWarningLevel.Error, True))
        results.EntryCollisions.Add(Collision(EntryCreationWarningLevel.ActionAborted, False))
        Assert.Equal(EntryCreationWarningLevel.Error, results.HighestWarnLevel)
    End Sub

    <Fact>
    Public Sub CollisionsMayBeAdjustedOnlyWhenEveryErrorIsAdjustable()
        Dim results As New CollisionTestResults()
        results.EntryCollisions.Add(Collision(EntryCreationWarningLevel.Warning, True))
        ' Nothing to adjust without an error.
        Assert.False(results.MayAdjustCollision)

        ' With one adjustable error, the warning that cannot be adjusted does not block
        ' adjustment, since only the errors are weighed.
        results.EntryCollisions.Add(Collision(EntryCreationWarningLevel.Error, True))
        results.EntryCollisions.Add(Collision(EntryCreationWarningLevel.Warning, False))
        Assert.True(results.MayAdjustCollision)

        ' A single error that cannot be adjusted, among adjustable ones, turns the answer to
        ' False.
        results.EntryCollisions.Add(Collision(EntryCreationWarningLevel.Error, False))
        Assert.False(results.MayAdjustCollision)
    End Sub

    <Fact>
    Public Sub SeriesEntryMakesEveryUserAbsentOnEachOfItsDays()
        Dim users As New List(Of EvroLor.UserManagement.User) From {New AbsenceUser(1UL, "A", "A"), New AbsenceUser(2UL, "B", "B")}
        ' The template runs from 1 PM on 1 March to noon on 3 March, so its first and last days
        ' are only partly covered.
        Dim template = Leave("PLAN", #3/1/2021#, 1D)
        template.EntryStart = #3/1/2021 1:00:00 PM#
        template.EntryEnd = #3/3/2021 12:00:00 PM#

        Dim spans = Manager().CreateDateRangeUserAssociations(users, template)

        ' The partly covered first and last days are listed as whole dates: three days at
        ' midnight.
        Assert.Equal({#3/1/2021#, #3/2/2021#, #3/3/2021#}, spans.AllDays.ToArray())
        ' Each user in the list gets an entry keyed by ID, in list order.
        Assert.Equal({1UL, 2UL}, spans.Associations.Keys.ToArray())
        ' The timespan keeps the template's exact times, 1 PM and noon, and is not widened to
        ' whole days.
        Assert.Equal(Tuple.Create(template.EntryStart, template.EntryEnd), spans.Associations(2UL).Single())
    End Sub

    <Fact>
    Public Sub UserIsPresentOnDaysNoneOfHisTimespansTouches()
        Dim mgr = Manager()
        ' Only user 1 has a timespan in the dictionary, so user 2 is looked up by an ID that is
        ' absent.
        Dim spans As New Dictionary(Of ULong, List(Of Tuple(Of Date, Date))) From {
            {1UL, New List(Of Tuple(Of Date, Date)) From {Tuple.Create(#3/1/2021 1:00:00 PM#, #3/3/2021 12:00:00 PM#)}}}
        Dim absentUser As New AbsenceUser(1UL, "A", "A")

        ' Any day the timespan touches, even partly, counts as absent.
        Assert.False(mgr.CheckTimespanOverlapWithUserList(absentUser, #3/1/2021#, #3/1/2021#, spans))
        ' 3 to 4 March touches the span's last half day, so the result is absent even though 4
        ' March itself is free.
        Assert.False(mgr.CheckTimespanOverlapWithUserList(absentUser, #3/3/2021#, #3/4/2021#, spans))
        ' 4 to 5 March starts after the span ends at noon on 3 March, so the user counts as
        ' present.
        Assert.True(mgr.CheckTimespanOverlapWithUserList(absentUser, #3/4/2021#, #3/5/2021#, spans))
        ' A user without timespans is present.
        Assert.True(mgr.CheckTimespanOverlapWithUserList(New AbsenceUser(2UL, "B", "B"), #3/1/2021#, #3/1/2021#, spans))
    End Sub

End Class
