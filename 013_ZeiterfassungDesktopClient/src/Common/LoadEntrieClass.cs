/*
 * Builds the list of time-stamp rows that the main window shows for one employee over a date
 * range, and keeps a per-user store of error rows in step with it. LoadEntries4User narrows the
 * requested range using the activation dates, entry date, retirement date and, on a warning click,
 * the first open month. It then either reuses stored error rows, fetches and verifies day data, or
 * both. Rows go into the static CurrentListEntries through AddCurrentListEntries, and the static
 * _Settings record holds the date range the error store already covers. Error rows are converted
 * between list items and stored records by the two copy methods.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Media;
using Evrolor.Common;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.Einstellungen;
using Evrolor.Zeiterfassung.Logic;
using Evrolor.Zeiterfassung.Logic.Service;
using EvroLor.Utils;
using EvroLor.Utils.Data;
using EvroLor.Utils.Data.BL;
using Zeiterfassung.DataAccess;

namespace Zeiterfassung.DesktopClient.Common
{
  /// <summary>
  /// All state here is static, so one shown list, one settings record and one running flag exist
  /// per process and are shared by every caller.
  /// </summary>
  public static class LoadEntrieClass
  {
    /// <summary>
    /// Settings record for the user being loaded, re-read at each call; a StartDate or EndDate in
    /// year 1900 is treated throughout as "no range stored yet".
    /// </summary>
    private static TimeTableErrorSettings _Settings;
    /// <summary>
    /// Re-entry guard: while set, LoadEntries4User returns null at once without touching the list.
    /// It is set only after the permission check, and every return after that point clears it
    /// again.
    /// </summary>
    public static bool IsRunning { get; set; } = false;

    /// <summary>
    ///   die aktuelle Liste die Angezeigt wird für den Export als exel
    /// </summary>
    public static List<EntryListItemObject> CurrentListEntries = new List<EntryListItemObject>();

    /// <summary>
    ///   Startdatum im Lajufinden Monat wo der User falsche Einträge hat
    /// </summary>
    public static DateTimeOffset CorrectStartDate { get; set; }

    /// <summary>
    ///   Enddatum im Lajufinden Monat wo der User falsche Einträge hat
    /// </summary>
    public static DateTimeOffset CorrectEndDate { get; set; }

    /// <summary>
    /// Returns null when loading finished or was skipped, and returns the caught exception when
    /// fetching or processing failed. A missing global activation date is thrown instead, because
    /// that check runs before the try block. The flags select between a full reload, a pass that
    /// only reads stored error rows, and filters that decide which rows reach CurrentListEntries.
    /// </summary>
    public static Exception LoadEntries4User(
      User user,
      MainWindow mainWindow,
      DateTimeOffset needStartDate,
      DateTimeOffset needEndDate,
      bool rbOrgUnitIsChecked,
      bool checkFilterProjectsIsChecked,
      bool checkFilterRequestIsChecked,
      bool checkFilterErrorIsChecked,
      bool onlyFromLocalCache,
      bool kompletPeriod,
      bool warningClick,
      bool ersteLogin,
      bool isChanged
    )
    {
      if (IsRunning)
      {
        return null;
      }

      var datenTransfer = false;
      // Per-employee settings; their activation date can only move dates later than the global
      // one, never earlier.
      var mitarbeiterEinstellungen = SingletonBusinessFacade.Instance.ErmittleMitarbeiterEinstellungen((ulong)user.ID);

      // Thrown outside the try block, so the caller sees this as an exception rather than as a
      // return value.
      if (GlobalCache.Instance.GlobaleEinstellungen.ZeiterfassungAktivSeit == null)
      {
        throw new ApplicationException("Datum von 'Zeiterfassung aktiv' ist nicht definiert.");
      }

      DateTimeOffset mitarebeitefirstDateTo;
      if (mitarbeiterEinstellungen.ZeiterfassungAktivSeit != null)
      {

        // Takes the later of the global and employee activation dates by comparing clock ticks;
        // the result carries the global setting's offset. This value is used only to pull the
        // stored settings start forward.
        mitarebeitefirstDateTo = new DateTimeOffset(
                                                    Math.Max(GlobalCache.Instance.GlobaleEinstellungen
                                                                        .ZeiterfassungAktivSeit.Value.Ticks,
                                                             mitarbeiterEinstellungen.ZeiterfassungAktivSeit.Value
                                                                                     .Ticks),
                                                    GlobalCache.Instance.GlobaleEinstellungen.ZeiterfassungAktivSeit
                                                               .Value.Offset);
      }
      else
      {
        mitarebeitefirstDateTo = GlobalCache.Instance.GlobaleEinstellungen.ZeiterfassungAktivSeit.Value;
      }

      DateTimeOffset startDate;
      DateTimeOffset endDate;
      // Whole-period mode runs from the global activation date to midnight today, and starts later
      // if the user's entry date is later.
      if (kompletPeriod)
      {
        startDate = GlobalCache.Instance.GlobaleEinstellungen.ZeiterfassungAktivSeit.Value;
        endDate = new DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day);
        if (user.EntryDate != null)
        {
          if (user.EntryDate > startDate)
          {
            startDate = user.EntryDate.Value;
          }
        }
      }
      else
      {
        startDate = needStartDate;
        endDate = needEndDate;
      }

      // If the employee became active after the chosen start, loading begins on the day before
      // that activation. The end is raised to match so the range never becomes inverted.
      if (mitarbeiterEinstellungen.ZeiterfassungAktivSeit != null)
      {
        if (mitarbeiterEinstellungen.ZeiterfassungAktivSeit.Value > startDate)
        {

          startDate = mitarbeiterEinstellungen.ZeiterfassungAktivSeit.Value.AddDays(-1);
          if (startDate > endDate)
          {
            endDate = startDate;
          }

        }
      }

      // A stored start earlier than the effective activation date is moved up to it in memory; a
      // 1900 start is left alone because it means no range exists yet.
      _Settings = TimeTableErrorSettingsManager.GetItemFirst(user.ID);
      if (_Settings.StartDate.Year != 1900 && _Settings.StartDate < mitarebeitefirstDateTo)
      {
        _Settings.StartDate = mitarebeitefirstDateTo.Date;
      }

      // Reading only from the local store needs a stored range, so without one the call falls back
      // to a normal load.
      if (onlyFromLocalCache)
      {
        if (_Settings.StartDate.Year == 1900)
        {
          onlyFromLocalCache = false;
        }
      }

      // A normal load rebuilds the list from scratch; local-store mode keeps existing rows so
      // stored errors can be merged in.
      if (onlyFromLocalCache == false)
      {
        CurrentListEntries.Clear();
      }

      // A start in a later month of the current year has nothing to show. IsRunning has not been
      // set yet, so returning here needs no reset.
      if (startDate.Year == DateTime.Now.Year)
      {
        if (startDate.Month > DateTime.Now.Month)
        {
          return null;
        }
      }

      try
      {
        // Without permission to view this user's time stamps the call ends quietly with an empty
        // or unchanged list.
        if (!SingletonBusinessFacade.Instance.LoggedUserMayViewTimeStampsOfUser(user.ID))
        {
          return null;
        }

        IsRunning = true;
        var ladeDaten = true;
        var globaleEinstellungen = GlobalCache.Instance.GlobaleEinstellungen;
        // Clamp again after the earlier adjustments, because moving the start to the day before
        // the employee activation can place it before the global activation date.
        if (startDate < globaleEinstellungen.ZeiterfassungAktivSeit.Value)
        {
          startDate = globaleEinstellungen.ZeiterfassungAktivSeit.Value;
        }

        // A null EntryDate makes this lifted comparison false, so the start stays unchanged and
        // the 1900 default is not used.
        if (startDate < user.EntryDate)
        {
          startDate = new DateTimeOffset(user.EntryDate.ToDateTimeOrDefault(new DateTime(1900, 1, 1)));
        }

        var timetableerror = new List<TimeTableError>();
        if (warningClick)
        {
          // On a warning click the start is pushed forward to the date this lookup returns when
          // that date is later.
          var firstDateTo = SingletonBusinessFacade.Instance.FindeErstenNichtAbgeschlossenenMonatStandardkonto((ulong)user.ID);
          if (firstDateTo > startDate)
          {
            startDate = firstDateTo;
          }
        }

        // A null RetirementDate makes the comparison false, so the end is only cut back when a
        // retirement date exists and falls before it.
        if (endDate > user.RetirementDate)
        {
          endDate = new DateTimeOffset(user.RetirementDate.ToDateTimeOrDefault(new DateTime(1900, 1, 1)));
        }

        // These parameters are passed by value, so the caller's dates are unaffected. From here on
        // they hold the clamped range used for filtering stored errors and for widening the
        // settings range.
        needStartDate = startDate;
        needEndDate = endDate;


        // The stored error range fully covers the clamped range, so stored error rows alone can
        // answer an error-only request.
        if (_Settings.StartDate <= startDate && _Settings.EndDate >= endDate)
        {
          datenTransfer = true;
        }

        // Error filter on, a limited period, triggered by a warning click or first login, and the
        // range is already covered: skip fetching day data and show stored rows only.
        if (checkFilterErrorIsChecked && kompletPeriod == false
                                      && (warningClick || ersteLogin))
        {
          if (datenTransfer)
          {
            ladeDaten = false;
          }
        }

        // Stored error rows are loaded whenever the error filter is on after a warning click or
        // first login. If the stored range does not cover the request, the fetch start moves to
        // the stored EndDate so only the uncovered tail is verified again.
        if (checkFilterErrorIsChecked && (warningClick || ersteLogin))
        {
          if (!datenTransfer)
          {

            if (_Settings.StartDate.Year != 1900)
            {
              startDate = _Settings.EndDate;
            }
          }

          CorrectStartDate = needStartDate;
          CorrectEndDate = needEndDate;
          CurrentListEntries.Clear();

          // The warning button reflects any stored error for this user inside the whole stored
          // range, before the rows are narrowed to the requested range.
          timetableerror = TimeTableErrorManager.GetList();
          timetableerror = timetableerror.FindAll(x => x.UserID == user.ID);
          timetableerror = timetableerror.FindAll(x => (x.TimeStamp >= _Settings.StartDate)
                                                       && (x.TimeStamp < _Settings.EndDate));

          mainWindow.IsBtnWarningVisible = timetableerror.Count > 0;

          // The extra day makes the end inclusive for stamps taken during the last day, since
          // needEndDate is usually at midnight.
          timetableerror = timetableerror.FindAll(x => x.TimeStamp >= needStartDate
                                                       && x.TimeStamp <= needEndDate.AddDays(1));



          foreach (var tableError in timetableerror)
          {
            AddCurrentListEntries(CopyEntryListItemObject(tableError));
          }

          // Local-store mode with a covered range is finished at this point; the stored rows are
          // the result.
          if (onlyFromLocalCache && datenTransfer)
          {

            IsRunning = false;
            return null;
          }
        }



        if (ladeDaten)
        {
          if (endDate >= startDate)
          {
            var timeTableDays = new List<TimeTableDay>();
            try
            {
              // The fetch adds one day on each side. The day loop below skips those outer days,
              // but their time stamps still go into allZeitstempel, so verification of the first
              // and last day can see the neighbouring days' stamps.
              timeTableDays =
                SingletonBusinessFacade.Instance.GetWorkDayDataForTimeInterval(user, startDate.AddDays(-1), endDate.AddDays(1));
            }
            catch (Exception ex)
            {
              AppLogManager.Error(ex);
              IsRunning = false;
              return ex;
            }

            var allEntries = new List<TimeTableEntry>();
            foreach (var timeTableDay in timeTableDays)
            {
              allEntries.AddRange(timeTableDay.TimeStamps);
            }

            var allZeitstempel = new List<ZeiterfassungZeitstempel>();
            foreach (var timeTableEntry in allEntries)
            {
              allZeitstempel.Add(new ZeiterfassungZeitstempel(timeTableEntry));
            }

            // Both orderings are passed to the verification calls, which take an ascending and a
            // descending list.
            allZeitstempel = allZeitstempel.OrderBy(z => z.TimeStamp).ToList();
            var allZeitstempelDesc =
              allZeitstempel.OrderByDescending(z => z.TimeStamp).ToList();

            foreach (var timeTableDay in timeTableDays)
            {
              // Captions of the day's calendar entries joined one per line; a non-empty value
              // marks a day covered by such an entry.
              var um4 = string.Join(Environment.NewLine,
                                    timeTableDay.CalendarEntries.Select(um4Entry => um4Entry.Caption));

              // Only days inside the clamped range are shown, and days later in the current month
              // are skipped because they have not happened yet.
              if (timeTableDay.Date > endDate || timeTableDay.Date < startDate)
              {
                continue;
              }
              else if (timeTableDay.Date.Year == DateTime.Now.Year
                       && timeTableDay.Date.Month == DateTime.Now.Month
                       && timeTableDay.Date.Day > DateTime.Now.Day)
              {
                continue;
              }

              var holidays = string.Join(" ",
                                         timeTableDay.Holidays.Select(um4Holiday => um4Holiday.Name));

              // Day-level issues are reported only for past days, since today is still running.
              // The text starts with "  - " and appends each message followed by ". " in a fixed
              // order, whatever order VerifyDayData returns them in.
              var issues = SingletonBusinessFacade.Instance.VerifyDayData(timeTableDay, allZeitstempel).ToList();
              var dayIssuesString = string.Empty;
              if (issues.Any())
              {
                if (DateTime.Now.Date != timeTableDay.Date.Date)
                {
                  dayIssuesString = "  - ";
                  if (issues.Contains(TimeTableDayIssue.MultipleChecksOnDay))
                  {
                    dayIssuesString += mainWindow.GetResourceString("MsgMultipleChecksOnDay") + ". ";
                  }

                  if (issues.Contains(TimeTableDayIssue.ErrorOverMaximumWorkTimeWithEnd))
                  {
                    dayIssuesString += mainWindow.GetResourceString("MsgOverMaximumWorkTimeWithEnd") + ". ";
                  }

                  if (issues.Contains(TimeTableDayIssue.WarningMinimumWorkdayDistanceNotSatisfied))
                  {
                    dayIssuesString += mainWindow.GetResourceString("MsgMinimumWorkdayDistanceNotSatisfied") + ". ";
                  }

                  if (issues.Contains(TimeTableDayIssue.ErrorPlannedWorkTimeNotReached))
                  {
                    dayIssuesString += mainWindow.GetResourceString("MsgPlannedWorkTimeNotReached") + ". ";
                  }

                  if (issues.Contains(TimeTableDayIssue.WarningInsufficientPauseTime))
                  {
                    dayIssuesString += mainWindow.GetResourceString("MsgInsufficientPauseTime") + ". ";
                  }

                  if (issues.Contains(TimeTableDayIssue.ErrorNoEntriesOnWorkDay))
                  {
                    dayIssuesString += mainWindow.GetResourceString("MsgNoEntriesOnWorkDay") + ". ";
                  }

                  if (issues.Contains(TimeTableDayIssue.ErrorEntriesOnWorkFreeDay))
                  {
                    dayIssuesString += mainWindow.GetResourceString("MsgEntriesOnWorkFreeDay") + ". ";
                  }

                  if (issues.Contains(TimeTableDayIssue.ErrorMissingEnd))
                  {
                    dayIssuesString += mainWindow.GetResourceString("MsgMissingEnd") + ". ";
                  }

                  if (issues.Contains(TimeTableDayIssue.WarningCoreTimeNotSatisfied))
                  {
                    dayIssuesString += mainWindow.GetResourceString("MsgCoreTimeNotSatisfied") + ". ";
                  }
                }
              }

              // Despite its name this holds the group header text: the long date, the holiday
              // names in parentheses if any, then the day issues. In org-unit mode only the date
              // is used.
              string bgHeaderColor;
              if (string.IsNullOrEmpty(holidays))
              {
                bgHeaderColor = timeTableDay.Date.DateTime.ToLongDateString() + dayIssuesString;
              }
              else
              {
                bgHeaderColor = timeTableDay.Date.DateTime.ToLongDateString() + " (" + holidays + ")" +
                                dayIssuesString;
              }

              if (rbOrgUnitIsChecked)
              {
                bgHeaderColor = timeTableDay.Date.DateTime.ToLongDateString();
              }

              var timeStamps = new List<TimeTableEntry>();

              timeStamps = timeTableDay.TimeStamps;
              // A day without stamps becomes one row. A day with calendar entries shows their
              // captions on regular work days and the work-free text otherwise, both green. A
              // planned work day without entries is a red error row. Any other day is a green
              // work-free row.
              if (!timeStamps.Any())
              {
                string eventText;
                Color colorEvent;
                var hasError = false;
                if (!string.IsNullOrEmpty(um4))
                {
                  eventText = timeTableDay.IsRegularWorkDay
                                ? um4
                                : mainWindow.GetResourceString("TxtWorkfree");
                  colorEvent = Colors.Green;
                }
                else if (timeTableDay.IsPlannedWorkDay)
                {
                  eventText = mainWindow.GetResourceString("MsgNoEntriesOnWorkDay");
                  colorEvent = Colors.Red;
                  hasError = true;
                }
                else
                {
                  eventText = mainWindow.GetResourceString("TxtWorkfree");
                  colorEvent = Colors.Green;
                }


                // TimeStampID is left at 0, so AddCurrentListEntries always appends these rows and
                // never replaces one.
                var entryListItemObject = new EntryListItemObject
                {
                  Time = timeTableDay.Date,
                  GroupHeader = bgHeaderColor,
                  TypeName = eventText,
                  ActionColor = colorEvent,
                  EmployeeName = user.FullName,
                  UserID = user.ID,
                  OrgUnitName = user.OrgUnit.Name,
                  OrgUnitID = user.OrgUnit.ID,
                  ActionIdEx = -1,
                  istHatError = hasError
                };

                // These rows are hidden when the projects filter is on, or when the request filter
                // is on without the error filter; with the error filter only the red rows remain.
                if (!checkFilterProjectsIsChecked
                    && (!checkFilterRequestIsChecked || checkFilterErrorIsChecked))
                {
                  if (checkFilterErrorIsChecked)
                  {
                    if (hasError)
                    {
                      entryListItemObject.istHatError = true;
                      AddCurrentListEntries(entryListItemObject);
                    }
                  }
                  else
                  {
                    AddCurrentListEntries(entryListItemObject);
                  }
                }

                // Skips the stamp loop, which would have nothing to iterate for this day.
                continue;
              }

              foreach (var entry in timeStamps)
              {
                // Only entries that are not check-in/out carry a type, and the type is read only
                // in that case when the event text is built.
                TimeTableType typeOfEntry = null;

                if (entry.IsCheckInOut == false)
                {
                  typeOfEntry = entry.Type;
                }


                // ISSUE
                string errorInfo = null;
                // The first reported issue is what marks the row as faulty, while errorInfo
                // collects the messages for every issue found. If verification throws, the error
                // is logged and the entry is treated as having no issue.
                var issue = default(TimeTableIssue);
                try
                {
                  var entryIssues = SingletonBusinessFacade.Instance.VerifyTimeStamp(entry, allZeitstempelDesc, allZeitstempel);
                  if (entryIssues.Any())
                  {
                    issue = entryIssues.First();
                    if (entryIssues.Contains(TimeTableIssue.ErrorMissingStart))
                    {
                      errorInfo += mainWindow.GetResourceString("MsgMissingStart") + ". ";
                    }

                    if (entryIssues.Contains(TimeTableIssue.ErrorMissingEnd))
                    {
                      errorInfo += mainWindow.GetResourceString("MsgMissingEnd") + ". ";
                    }

                    if (entryIssues.Contains(TimeTableIssue.ErrorInvalidStart))
                    {
                      errorInfo += mainWindow.GetResourceString("MsgInvalidStart") + ". ";
                    }

                    if (entryIssues.Contains(TimeTableIssue.ErrorInvalidEnd))
                    {
                      errorInfo += mainWindow.GetResourceString("MsgInvalidEnd") + ". ";
                    }

                    if (entryIssues.Contains(TimeTableIssue.ErrorInvalidProject))
                    {
                      errorInfo += mainWindow.GetResourceString("MsgInvalidProject") + ". ";
                    }

                    if (entryIssues.Contains(TimeTableIssue.ErrorInvalidCustomer))
                    {
                      errorInfo += mainWindow.GetResourceString("MsgInvalidCustomer") + ". ";
                    }

                    if (entryIssues.Contains(TimeTableIssue.ErrorOutsideOfWorkDay))
                    {
                      errorInfo += mainWindow.GetResourceString("MsgOutsideOfWorkDay") + ". ";
                    }

                    if (entryIssues.Contains(TimeTableIssue.WarningOutsideCoreTime))
                    {
                      errorInfo += mainWindow.GetResourceString("MsgOutsideCoreTime") + ". ";
                    }
                  }
                }
                catch (Exception eee)
                {
                  AppLogManager.Error(eee);
                }

                string correctionCommentMemo = null;
                DateTimeOffset? correctionTime = null;
                string correctionBy = null;
                var entryEditComments = "";
                string actionToolTipMemo = null;
                string actionInfoMemo = null;
                var colorText = Colors.Green;
                var isError = false;
                // Full action history of the stamp. myAction is the latest action still in the
                // Pending state, and curSt is the latest Move, Manual, RequestManual or Delete
                // action, whose state decides the colour.
                var listOfToolTip = SingletonBusinessFacade.Instance.GetActionHistoryOfTimeStamp(entry.ID).ToList();

                var myAction = listOfToolTip.LastOrDefault(a => a.ActionState == TimeTableActionStates.Pending);
                TimeTableActionStates? actionStates = null;

                if (listOfToolTip.Any())
                {

                  var curSt = listOfToolTip.LastOrDefault(ae =>
                                                            ae.ActionType == TimeTableActionTypes.Move
                                                            || ae.ActionType == TimeTableActionTypes.Manual
                                                            || ae.ActionType == TimeTableActionTypes.RequestManual
                                                            || ae.ActionType == TimeTableActionTypes.Delete);

                  actionStates = curSt?.ActionState;


                  if (actionStates != null)
                  {
                    // If the state counts as pending but no action is literally Pending, the stamp
                    // is left out of the list entirely.
                    if (actionStates.Value.IsCountedAsPending())
                    {
                      if (myAction == null)
                      {
                        continue;
                      }

                      colorText = Colors.Yellow;
                      actionToolTipMemo = mainWindow.GetResourceString("TxtEntryPending");
                      if (myAction.ActionType == TimeTableActionTypes.Manual)
                      {
                        actionInfoMemo = mainWindow.GetResourceString("TxtPendingManual");
                      }
                      else if (myAction.ActionType == TimeTableActionTypes.RequestManual)
                      {
                        actionInfoMemo = mainWindow.GetResourceString("TxtPendingRequiresApproval");
                      }
                      else if (myAction.ActionType == TimeTableActionTypes.Move)
                      {
                        var newEntryValue = myAction.NewEntryValue;
                        if (newEntryValue != null)
                        {
                          // A pending move with a known target shows that target time in the
                          // message, for example a move to 08:30 fills the placeholder with the
                          // hour-minute string of 08:30.
                          actionInfoMemo = string.Format(mainWindow.GetResourceString("TxtPendingMoveWithParam"),
                                                         newEntryValue.Value.TimeOfDay.ToHourMinuteString());
                        }
                        else
                        {
                          actionInfoMemo = mainWindow.GetResourceString("TxtPendingMove");
                        }
                      }
                      else if (myAction.ActionType == TimeTableActionTypes.Delete)
                      {
                        actionInfoMemo = mainWindow.GetResourceString("TxtPendingDelete");
                      }
                    }
                    else if (actionStates.Value.IsCountedAsExecuted())
                    {
                      colorText = Colors.Green;
                      actionToolTipMemo = mainWindow.GetResourceString("TxtEntryExecuted");

                      if (curSt.ActionType == TimeTableActionTypes.Manual)
                      {
                        actionInfoMemo = mainWindow.GetResourceString("TxtManualEintrag");
                      }
                      else if (curSt.ActionType == TimeTableActionTypes.Move)
                      {
                        actionInfoMemo = mainWindow.GetResourceString("TxtEintragKerrektur");
                      }
                    }
                    else if (actionStates.Value.IsCountedAsDeleted())
                    {
                      colorText = Colors.Red;
                      isError = true;
                      actionToolTipMemo = mainWindow.GetResourceString("TxtEntryRejected");
                      actionInfoMemo = mainWindow.GetResourceString("TxtApprovalRejected");
                    }
                  }
                }

                if (listOfToolTip.Any())
                {
                  // The edit history is built only when at least one Move or Manual action exists.
                  // Its lines also include Normal actions, each formatted as "name, date time,
                  // type (comment)" and ending with a line break.
                  var modificationlist =
                    listOfToolTip.Where(ae =>
                                          ae.ActionType == TimeTableActionTypes.Move
                                          || ae.ActionType == TimeTableActionTypes.Manual).ToList();
                  if (modificationlist.Count > 0)
                  {
                    var historyActions =
                      listOfToolTip.Where(ae =>
                                            ae.ActionType == TimeTableActionTypes.Move
                                            || ae.ActionType == TimeTableActionTypes.Manual
                                            || ae.ActionType == TimeTableActionTypes.Normal).ToList();
                    foreach (var historyAction in historyActions)
                    {
                      var commentSuffix = !string.IsNullOrWhiteSpace(historyAction.Comment)
                                            ? " (" + historyAction.Comment + ")"
                                            : "";
                      entryEditComments += SingletonBusinessFacade.Instance
                                                                 .GetUserByID(historyAction.DisplayUserID, false, false,
                                                                              true, false, false).FullName
                                           + ", " + historyAction.DisplayDateTime.Value.DateTime
                                           + ", " + historyAction.ActionType
                                           + commentSuffix + Environment.NewLine;
                    }

                    // Drops the last two characters, which are the line break added after the
                    // final history line.
                    entryEditComments = entryEditComments.Substring(0, entryEditComments.Length - 2);

                    // show the last (most current) correction or manual entry as tooltip info
                    var lastModification =
                      listOfToolTip.Where(ae =>
                                            ae.ActionType == TimeTableActionTypes.Move
                                            || ae.ActionType == TimeTableActionTypes.Manual
                                            || ae.ActionType == TimeTableActionTypes.RequestManual
                                            || ae.ActionType == TimeTableActionTypes.Delete).LastOrDefault();
                    correctionTime = lastModification.DisplayDateTime;
                    correctionBy =
                      SingletonBusinessFacade.Instance.GetUser((ulong)lastModification.DisplayUserID).UserFullName;
                  }
                }

                // A verification issue overrides the colour unless a change is pending. Stamps of
                // today turn orange with no message because the day may still be completed. Older
                // stamps turn red, count as errors, and show the issue messages as tooltip.
                if (issue != default(TimeTableIssue))
                {
                  if (actionStates == null || !actionStates.Value.IsCountedAsPending())
                  {
                    if (DateTime.Now.Date == entry.TimeStamp.Date)
                    {
                      colorText = Colors.Orange;
                      errorInfo = null;
                    }
                    else
                    {
                      isError = true;
                      colorText = Colors.Red;
                      actionToolTipMemo = errorInfo;
                    }
                  }
                }

                // Check-in/out entries show the coming or going label; other entries show their
                // type name with begin or end in parentheses.
                var eventText = entry.IsCheckInOut
                                  ? mainWindow.GetResourceString(entry.IsStart ? "BtnComing" : "BtnGoing")
                                  : typeOfEntry.Name + " (" + mainWindow.GetResourceString(entry.IsStart
                                                                                             ? "TxtBegin"
                                                                                             : "TxtEnd") + ")";

                Kunde kunde = null;
                try
                {
                  // A failed customer lookup is ignored and the row gets an empty customer name.
                  kunde = SingletonBusinessFacade.Instance.ErmittleKunde((ulong)entry.KundeID);
                }
                catch (Exception)
                {
                }

                // Placeholder so the row's ActionIdEx is -1 when no action is pending.
                if (myAction == null)
                {
                  myAction = new TimeTableAction { ID = -1 };
                }

                var IsStart = entry.IsStart;
                // The comment comes from the latest Move or Manual action only, even when a later
                // RequestManual or Delete action exists.
                correctionCommentMemo = listOfToolTip.Where(ae => ae.ActionType == TimeTableActionTypes.Move
                                                                  || ae.ActionType == TimeTableActionTypes.Manual)
                                                     .LastOrDefault()?.Comment;
                var entryListItemObject = new EntryListItemObject
                {
                  GroupHeader = bgHeaderColor,
                  Time = entry.TimeStamp,
                  TimeStampID = entry.ID,
                  Entry = entry,
                  TypeName = eventText,
                  HasErrors = issue != default(TimeTableIssue),
                  Error = issue,
                  CorrectionComment = correctionCommentMemo,
                  CorrectionInfo = errorInfo,
                  CorrectionDate = correctionTime,
                  CorrectionBy = correctionBy,
                  ActionIdEx = myAction.ID,
                  ActionState = actionStates,
                  ActionColor = colorText,
                  istHatError = isError,
                  ActionToolTip = actionToolTipMemo,
                  ListOfActionsToolTip = entryEditComments,
                  ActionInfo = actionInfoMemo,
                  CustomerName = (kunde == null) ? "" : kunde.Bezeichnung,
                  EmployeeName = user.FullName,
                  UserID = user.ID,
                  OrgUnitName = user.OrgUnit.Name,
                  OrgUnitID = user.OrgUnit.ID,
                  IsStart = IsStart,
                  IsMehrMaxArtbeitZeit = entry.IsMehrMaxArtbeitZeit
                };
                // With the error filter on, only rows flagged as errors are kept; today's orange
                // rows are not flagged and therefore dropped.
                if (checkFilterErrorIsChecked)
                {
                  if (isError)
                  {
                    // filter nur Fehler
                    AddCurrentListEntries(entryListItemObject);
                  }
                }
                else
                {
                  AddCurrentListEntries(entryListItemObject);
                }
              }
            }

            // Persists the error rows. Stored errors from the stored EndDate to one day past the
            // requested end are deleted first, so repeated loads do not add duplicates. Then every
            // error row in the list from the stored EndDate onward is saved again.
            if (checkFilterErrorIsChecked || isChanged)
            {

              // damit die Fehler nicht wachsen
              TimeTableErrorManager.Delete(user.ID, _Settings.EndDate, needEndDate.AddDays(1));

              var timetableerr = CurrentListEntries.Where(x => x.istHatError)
                                                   .ToList()
                                                   .Where(x => x.Time.DateTime >= _Settings.EndDate).ToList();

              foreach (var item in timetableerr)
              {
                var tte1 = CopyTimeTableError(item);
                tte1.HasErrors = true;
                TimeTableErrorManager.Save(tte1);
              }

              CorrectStartDate = needStartDate;
              CorrectEndDate = needEndDate;
              var einTransfer = false;
              // Widens the stored range to include the requested one, or sets it if none existed,
              // and saves only if a bound changed. For example, a stored range of the 5th to the
              // 20th and a request for the 1st to the 25th becomes the 1st to the 25th.
              if (needStartDate.DateTime < _Settings.StartDate || _Settings.StartDate.Year == 1900)
              {
                _Settings.StartDate = needStartDate.DateTime;
                einTransfer = true;
              }

              if (needEndDate.DateTime > _Settings.EndDate || _Settings.EndDate.Year == 1900)
              {
                _Settings.EndDate = needEndDate.DateTime;
                einTransfer = true;
              }

              if (einTransfer)
              {
                TimeTableErrorSettingsManager.Save(_Settings);
              }

              // Same recount as in the stored-rows path, now taken over the possibly widened
              // range.
              timetableerror = TimeTableErrorManager.GetList();
              timetableerror = timetableerror.FindAll(x => x.UserID == user.ID);
              timetableerror = timetableerror.FindAll(x => (x.TimeStamp >= _Settings.StartDate)
                                                           && (x.TimeStamp < _Settings.EndDate));

              mainWindow.IsBtnWarningVisible = timetableerror.Count > 0;
            }
          }
        }
      }
      catch (Exception ex)
      {
        AppLogManager.Error(ex);
        IsRunning = false;
        return ex;
      }

      IsRunning = false;
      return null;
    }

    /// <summary>
    /// Keeps at most one row per non-zero TimeStampID: adding stamp 42 a second time removes the
    /// earlier row and appends the new one at the end. Rows with ID 0, such as empty days, are
    /// always appended.
    /// </summary>
    private static void AddCurrentListEntries(EntryListItemObject item)
    {
      if (CurrentListEntries.Exists(c => c.TimeStampID == item.TimeStampID && item.TimeStampID != 0))
      {
        CurrentListEntries.Remove(CurrentListEntries.Find(c => c.TimeStampID == item.TimeStampID));
      }

      CurrentListEntries.Add(item);
    }

    /// <summary>
    /// Turns a stored error record back into a list row. The row is always red, its error flag
    /// mirrors HasErrors, the stored integers are cast back to their enums, and only the entry ID
    /// is kept, not the entry itself.
    /// </summary>
    private static EntryListItemObject CopyEntryListItemObject(TimeTableError timeTableError)
    {
      var copy = new EntryListItemObject()
      {
        ActionInfo = timeTableError.ActionInfo,
        ActionToolTip = timeTableError.ActionToolTip,
        CorrectionBy = timeTableError.CorrectionBy,
        CorrectionComment = timeTableError.CorrectionComment,
        CorrectionDate = timeTableError.CorrectionDate,
        CorrectionInfo = timeTableError.CorrectionInfo,
        CustomerName = timeTableError.CustomerName,
        GroupHeader = timeTableError.GroupHeader,
        OrgUnitID = timeTableError.OrgUnitID,
        OrgUnitName = timeTableError.OrgUnitName,
        Time = timeTableError.TimeStamp,
        TimeStampID = timeTableError.TimestampID,
        TypeName = timeTableError.TypeName,
        UserID = timeTableError.UserID,
        ActionColor = Colors.Red,
        IsStart = timeTableError.IsStart,
        HasErrors = timeTableError.HasErrors,
        Error = (TimeTableIssue)timeTableError.Errors,
        EmployeeName = timeTableError.EmployeeName,
        EntryIdEx = timeTableError.EntryID,
        ActionIdEx = timeTableError.ActionId,
        ActionState = (TimeTableActionStates)timeTableError.ActionState,
        istHatError = timeTableError.HasErrors
      };

      return copy;
    }

    /// <summary>
    /// Turns a list row into a record for the error store. Monat is year times 100 plus month, so
    /// month 7 of any year ends in 07 and the values sort by year then month. ActionState stays
    /// unset when the row has none. EntryID falls back to TimeStampID for rows without an entry.
    /// Any exception is swallowed, and the copy is returned with only the fields set so far.
    /// </summary>
    private static TimeTableError CopyTimeTableError(EntryListItemObject entryListItemObject)
    {
      var copy = new TimeTableError();
      try
      {
        copy.ActionInfo = entryListItemObject.ActionInfo;
        copy.ActionToolTip = entryListItemObject.ActionToolTip;
        copy.CorrectionBy = entryListItemObject.CorrectionBy;
        copy.CorrectionComment = entryListItemObject.CorrectionComment;
        copy.CorrectionDate = entryListItemObject.CorrectionDate;
        copy.CorrectionInfo = entryListItemObject.CorrectionInfo;
        copy.CustomerName = entryListItemObject.CustomerName;
        copy.GroupHeader = entryListItemObject.GroupHeader;
        copy.OrgUnitID = entryListItemObject.OrgUnitID;
        copy.OrgUnitName = entryListItemObject.OrgUnitName;
        copy.TimeStamp = entryListItemObject.Time;
        copy.TimestampID = entryListItemObject.TimeStampID;
        copy.TypeName = entryListItemObject.TypeName;
        copy.UserID = entryListItemObject.UserID;
        copy.Monat = (long)((copy.TimeStamp.Year * 100) + (copy.TimeStamp.Month));
        copy.IsStart = entryListItemObject.IsStart;
        copy.HasErrors = entryListItemObject.HasErrors;
        copy.Errors = (int)entryListItemObject.Error;
        copy.EmployeeName = entryListItemObject.EmployeeName;
        if (entryListItemObject.ActionState != null)
        {
          copy.ActionState = (int)entryListItemObject.ActionState;
        }

        copy.ActionId = entryListItemObject.ActionIdEx;
        if (entryListItemObject.Entry != null)
        {
          copy.EntryID = entryListItemObject.Entry.ID;
        }
        else
        {
          copy.EntryID = entryListItemObject.TimeStampID;
        }
      }
      catch
      {
        // ignored
      }

      return copy;
    }

    /// <summary>
    /// Returns the latest action of the stamp still in the Pending state, or null if none is
    /// pending; this is the same rule used to pick myAction while loading.
    /// </summary>
    public static TimeTableAction GetTimePendingAction(long timeStampId)
    {
      return SingletonBusinessFacade.Instance
                                    .GetActionHistoryOfTimeStamp(timeStampId)
                                    .LastOrDefault(a => a.ActionState == TimeTableActionStates.Pending);
    }

  }
}
