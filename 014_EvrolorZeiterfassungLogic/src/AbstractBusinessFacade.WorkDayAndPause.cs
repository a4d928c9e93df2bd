/*
 * Books time-tracking events for a logged-in session: switching the active time type, starting and
 * ending pauses, checking in and out, and capping a day's working time after check-out. The
 * booking methods start from GetCurrentStatus and throw TimeTrackingStateException for states they
 * refuse. They then write a stamp with TimeStampDB.InsertPanelTimeStamp, record a PENDING
 * TimeTableAction for the created entry, and raise a ZEITEN sync for the user. StartPause and
 * EndPause are built on SwitchProjectTimeStamp and EndProjectTimeStamp, with time type ID 1 as the
 * pause type. EndWorkDay closes any open type, writes the check-out, and then runs
 * MaxArbeitsZeitCorectur, which may move that check-out earlier and delete later bookings. The
 * remaining members pass time types and projects straight to the database client and sync layer.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using EvroLor.Utils;
using EvroLor.Utils.Data.BL;
using EvroLor.Utils.Data.Tools;
using Evrolor.Common;
using Evrolor.Common.Core;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.Exceptions;
using Evrolor.Zeiterfassung.Data.Interfaces;
using Evrolor.Zeiterfassung.Database;
using Evrolor.Zeiterfassung.Logic.Service;

namespace Evrolor.Zeiterfassung.Logic
{
    public abstract partial class AbstractBusinessFacade : IBusinessFacade
    {
        #region Time Tracking

        /// <summary>
        /// Closes the active type and opens newTimeStampType at the same timeStamp, so the two
        /// blocks meet with no gap. The caller must be at work with an active entry, otherwise the
        /// method throws before anything is written.
        /// </summary>
        public void SwitchProjectTimeStamp(LoginInfo session, TimeTableType newTimeStampType, DateTimeOffset timeStamp)
        {
            // Status is read once, and both requests reuse its InType, RunningProject and
            // CurrentKundeID, so the new block stays on the same project and customer as the old
            // one.
            UserStatus status = GetCurrentStatus(session);

            if (status.AtWork == false)
            {
                AppLogManager.Info("Invalid state: Not at work yet");
                throw new TimeTrackingStateException("Invalid state: Not at work yet");
            }

            if (status.InType == null)
            {
                AppLogManager.Info("Invalid state: No Entry is currently active!");
                throw new TimeTrackingStateException("Invalid state: No Entry is currently active!");
            }

            // stop previous
            TimeTableEntryRequest reqOld = new TimeTableEntryRequest
            {
                UserID = session.LoggedUser.ID,
                TypeID = status.InType.ID,
                TimeStamp = timeStamp,
                IsStart = false,
                ProjectID = status.RunningProject.ID,
                KundeID = status.CurrentKundeID
            };

            // A null ID ends the method here, after the old block was written but before its audit
            // action, its sync and the opening of the new block.
            long? previousBlockCreatedID = TimeStampDB.InsertPanelTimeStamp(reqOld);

            if (!previousBlockCreatedID.HasValue)
            {
                AppLogManager.Important("SwitchProjectTimeStamp; previousBlockCreatedID is null.");
                return;
            }

            // OldEntryValue null with NewEntryValue set to the stamp records a newly inserted
            // entry. The session user is both initiator and decider, and both times are the stamp
            // itself.
            TimeStampDB.InsertTimeTableAction(new TimeTableAction
            {
                ActionInitiatedUserID = session.LoggedUser.ID,
                ActionInitiatedTimeStamp = reqOld.TimeStamp,
                ActionType = TimeTableActionTypes.UPDATED,
                ActionState = TimeTableActionStates.PENDING,
                ActionDecidedUserID = session.LoggedUser.ID,
                ActionDecidedDateTime = reqOld.TimeStamp,
                TimeTableEntryID = previousBlockCreatedID.Value,
                OldEntryValue = null,
                NewEntryValue = reqOld.TimeStamp,
                SoftwareTyp = session.SoftwareTyp,
                SourceDeviceName = session.SourceDeviceName,
                SourceIpaddress = session.SourceIpaddress,
                SourceGeretTyp = session.SourceGeretTyp,
                ClientVersion = session.ClientVersion,
                ServerVersion = GlobalCache.Instance.serverVersion,
                Comment = string.Empty
            });

            // Raised once per inserted stamp, so a complete switch produces two ZEITEN syncs for
            // the same user.
            SyncManager.UpdateSyncObject(new SyncObject
            {
                SyncTyp = SyncTypEnum.ZEITEN,
                UserId = (ulong)session.LoggedUser.ID
            }, (ulong)session.LoggedUser.ID);

            // start new
            TimeTableEntryRequest reqNew = new TimeTableEntryRequest
            {
                UserID = session.LoggedUser.ID,
                TypeID = newTimeStampType.ID,
                TimeStamp = timeStamp,
                IsStart = true,
                ProjectID = status.RunningProject.ID,
                KundeID = status.CurrentKundeID
            };

            long? newBlockCreatedID = TimeStampDB.InsertPanelTimeStamp(reqNew);

            // When the new block's ID is null, the previous block has already been closed, logged
            // and synced, and only the opening is missing.
            if (!newBlockCreatedID.HasValue)
            {
                AppLogManager.Important("SwitchProjectTimeStamp; previousBlockCreatedID is null");
                return;
            }

            TimeStampDB.InsertTimeTableAction(new TimeTableAction
            {
                ActionInitiatedUserID = session.LoggedUser.ID,
                ActionInitiatedTimeStamp = reqNew.TimeStamp,
                ActionType = TimeTableActionTypes.UPDATED,
                ActionState = TimeTableActionStates.PENDING,
                ActionDecidedUserID = session.LoggedUser.ID,
                ActionDecidedDateTime = reqNew.TimeStamp,
                TimeTableEntryID = newBlockCreatedID.Value,
                OldEntryValue = null,
                NewEntryValue = reqNew.TimeStamp,
                SoftwareTyp = session.SoftwareTyp,
                SourceDeviceName = session.SourceDeviceName,
                SourceIpaddress = session.SourceIpaddress,
                SourceGeretTyp = session.SourceGeretTyp,
                ClientVersion = session.ClientVersion,
                ServerVersion = GlobalCache.Instance.serverVersion,
                Comment = string.Empty
            });

            SyncManager.UpdateSyncObject(new SyncObject
            {
                SyncTyp = SyncTypEnum.ZEITEN,
                UserId = (ulong)session.LoggedUser.ID
            }, (ulong)session.LoggedUser.ID);
        }


        /// <summary>
        /// Passes the day, the user ID cast to ulong and the optional comment straight to
        /// SyncAutoArbeitszeitService and returns its status.
        /// </summary>
        public AutoWorktimeStatus InsertAutomaticWorktime4User(DateTime tag, long userId, string AutoZeitbuchungKommentar = null)
        {
            return SyncAutoArbeitszeitService.CreateAutoZeitbuchungFuerVortag(tag, (ulong)userId, AutoZeitbuchungKommentar);
        }

        /// <summary>
        /// Counts as configured exactly when EinstellungenService returns a setting for that day
        /// and user. A null result means not configured.
        /// </summary>
        public bool IstMitarbeiterFuerAutomArbeitszeitKonfiguriert(DateTime tag, ulong userId)
        {
            var autoArbeitszeit = EinstellungenService.GetVonAutomArbeitszeit(tag, userId);
            return autoArbeitszeit != null;
        }

        /// <summary>
        /// Closes the active type at the server time after net-time correction, then clears the
        /// running project and customer ID and raises a sync. StartPause is not involved, but
        /// EndPause and EndWorkDay call this method.
        /// </summary>
        public void EndProjectTimeStamp(LoginInfo session)
        {
            UserStatus status = GetCurrentStatus(session);

            if (status.AtWork == false)
            {
                AppLogManager.Info("Invalid state: Not at work yet");
                throw new TimeTrackingStateException("Invalid state: Not at work yet");
            }

            if (status.InType == null)
            {
                AppLogManager.Info("Invalid state: No Entry is currently active!");
                throw new TimeTrackingStateException("Invalid state: No Entry is currently active!");
            }

            // The time comes from GetCurrentSQLTime, the same source the pause and check-in
            // methods in this class use.
            DateTimeOffset? TimeStamp = (DateTimeOffset?)GetCurrentSQLTime();

            // ProjectTimeKorrektur may change the time or return null. On null no end stamp is
            // written, but the running project and customer are still cleared below.
            TimeStamp = NettoZeitKorrektur.ProjectTimeKorrektur(session, TimeStamp);

            if (TimeStamp.HasValue)
            {
                TimeTableEntryRequest req = new TimeTableEntryRequest
                {
                    UserID = session.LoggedUser.ID,
                    TypeID = status.InType.ID,
                    TimeStamp = TimeStamp.Value,
                    IsStart = false,
                    ProjectID = status.RunningProject.ID,
                    KundeID = status.CurrentKundeID
                };

                long? createdID = TimeStampDB.InsertPanelTimeStamp(req);

                // This early return also skips clearing the running project and the sync, so the
                // status still shows the type as active.
                if (!createdID.HasValue)
                {
                    AppLogManager.Important("EndProjectTimeStamp; createdID is null");
                    return;
                }

                TimeStampDB.InsertTimeTableAction(new TimeTableAction
                {
                    ActionInitiatedUserID = session.LoggedUser.ID,
                    ActionInitiatedTimeStamp = req.TimeStamp,
                    ActionType = TimeTableActionTypes.UPDATED,
                    ActionState = TimeTableActionStates.PENDING,
                    ActionDecidedUserID = session.LoggedUser.ID,
                    ActionDecidedDateTime = req.TimeStamp,
                    TimeTableEntryID = createdID.Value,
                    OldEntryValue = null,
                    NewEntryValue = req.TimeStamp,
                    SoftwareTyp = session.SoftwareTyp,
                    SourceDeviceName = session.SourceDeviceName,
                    SourceIpaddress = session.SourceIpaddress,
                    SourceGeretTyp = session.SourceGeretTyp,
                    ClientVersion = session.ClientVersion,
                    ServerVersion = GlobalCache.Instance.serverVersion,
                    Comment = string.Empty
                });
            }

            // remove running project and status type
            SetRunningProject(session.LoggedUser, null);
            // 0 is the value written for "no current customer".
            SetCurrentKundeID(session.LoggedUser, 0);

            SyncManager.UpdateSyncObject(new SyncObject
            {
                SyncTyp = SyncTypEnum.ZEITEN,
                UserId = (ulong)session.LoggedUser.ID
            }, (ulong)session.LoggedUser.ID);

        }

        /// <summary>
        /// Refuses the pause when the user is not at work or is already paused in either form. With
        /// an active type, the pause interrupts that type and is switched in at the same instant;
        /// with no active type, a type-1 block is opened on its own.
        /// </summary>
        public void StartPause(LoginInfo session)
        {
            UserStatus status = GetCurrentStatus(session);

            if (status.AtWork == false)
            {
                AppLogManager.Info("Invalid state: Not at work yet");
                throw new TimeTrackingStateException("Invalid state: Not at work yet");
            }

            // Two forms of pause are checked: an interrupt-type pause flagged on the status, and
            // an active entry whose own type is a pause.
            if (status.IsPauseInterrupted)
            {
                AppLogManager.Info("Invalid state: Already paused (interrupt-type)");
                throw new TimeTrackingStateException("Invalid state: Already paused (interrupt-type)");
            }

            // When InType is null the check yields false, so a user with no active entry passes on
            // to the else branch below.
            if (status.InType?.IsPause ?? false)
            {
                AppLogManager.Info("Invalid state: Already paused (normal)");
                throw new TimeTrackingStateException("Invalid state: Already paused (normal)");
            }

            if (status.InType != null)
            {
                DateTimeOffset TimeStamp = GetCurrentSQLTime();

                // When IstTimeStampVorNettoZeit reports true, the pause is refused with a message
                // and nothing is written.
                if (NettoZeitKorrektur.IstTimeStampVorNettoZeit(session.LoggedUser, TimeStamp) == false)
                {
                    // The paused state is stored together with the interrupted type before the
                    // switch. EndPause later reads status.InterruptedType to switch back to it.
                    UpdatePausedState(session.LoggedUser, true, status.InType);
                    SwitchProjectTimeStamp(session, GetTimeTypeByID(1), TimeStamp);
                }
                else
                {
                    var NettoZeitValue = NettoZeitKorrektur.GetNettoZeit_VonBis(session.LoggedUser, TimeStamp);

                    // The localized message needs both bounds. If either one is missing, the fixed
                    // German text is used instead.
                    string msg = NettoZeitValue.Key.HasValue && NettoZeitValue.Value.HasValue
                        ? DataLocalizer.Instance.LocalizeNettoZeitMessage(NettoZeitValue.Key.Value, NettoZeitValue.Value.Value)
                        : "Abgelehnt! NettoZeit (von) ist definiert.";

                    AppLogManager.Info(msg);
                    throw new TimeTrackingStateException(msg);
                }
            }
            else
            {
                // Nothing runs, so a type-1 block is started directly. EndPause ends such a block
                // through EndProjectTimeStamp.
                SetStartTimeStamp(session, GetTimeTypeByID(1));
                AppLogManager.Info("Buchung 'Pause Start' von " + session.LoggedUser.FullName + "; Successful");
            }
        }

        public void EndPause(LoginInfo session)
        {
            UserStatus status = GetCurrentStatus(session);

            if (status.AtWork == false)
            {
                throw new TimeTrackingStateException("Invalid state: Not at work yet");
            }

            // An interrupt-type pause is ended by switching from the pause back to the interrupted
            // type at the current time, then clearing the flag. If the switch throws, the paused
            // state stays set.
            if (status.IsPauseInterrupted)
            {
                var TimeStamp = GetCurrentSQLTime();
                SwitchProjectTimeStamp(session, status.InterruptedType, TimeStamp);
                ClearPausedState(session.LoggedUser);
            }
            else if (status.InType?.ID != 1)
            {
                // Reached when there is no active entry (null never equals 1) or when the active
                // type is not type 1.
                throw new TimeTrackingStateException("Invalid state: Not paused");
            }
            else
            {
                // A plain pause is closed like any other block, which also clears the running
                // project and customer ID.
                EndProjectTimeStamp(session);
                AppLogManager.Info("Buchung 'Pause End' von " + session.LoggedUser.FullName + "; Successful");
            }
        }

        /// <summary>
        /// Records check-in at the SQL server time, then applies the net-time start correction, or
        /// refuses check-ins after the net-time end. The check runs before the stamp is inserted,
        /// so a refused check-in writes no record.
        /// </summary>
        public void StartWorkDay(LoginInfo session)
        {
            DateTimeOffset TimeStamp = GetCurrentSQLTime();

            if (NettoZeitKorrektur.IstTimeStampNachNettoZeit(session.LoggedUser, TimeStamp) == false)
            {
                long? createdID = SetCheckInTimeStamp(session, TimeStamp);
                // The start correction receives the created ID, which may be null. Its returned
                // status is not checked here.
                NettoZeitKorrektur.IsCalculateToNettoZeit(session, NettoZeitKorrekturTyp.Start, createdID);
            }
            else
            {
                var NettoZeitValue = NettoZeitKorrektur.GetNettoZeit_VonBis(session.LoggedUser, TimeStamp);

                string msg = NettoZeitValue.Key.HasValue && NettoZeitValue.Value.HasValue
                    ? DataLocalizer.Instance.LocalizeNettoZeitMessage(NettoZeitValue.Key.Value, NettoZeitValue.Value.Value)
                    : "Abgelehnt! NettoZeit (bis) ist definiert";

                AppLogManager.Info(msg);
                throw new TimeTrackingStateException(msg);
            }

            // After a successful check-in, the user setting holding the last shadow-balance update
            // is read back as a string.
            var tempDate = SingletonBusinessFacade.Instance.UM4Manager.GetUserSettings((ulong)session.LoggedUser.ID,
                    UserSettingsEnum.LastSchattenArbeitszeitsaldoUpdate.ToString());
            if (!DateTime.TryParse(tempDate, out DateTime lastUpdate))
            {
                // A missing or unparseable setting falls back to one month before now, measured on
                // the local clock rather than SQL time.
                lastUpdate = DateTime.Now.AddMonths(-1);
            }
            var monthDifference = DateTimeUtil.MonthDifference(lastUpdate, DateTime.Now);

            if (monthDifference > 0)
            {
                // Maintenance begins monthDifference months back from now. For example, a
                // difference of 2 starts it at DateTime.Now.AddMonths(-2).
                UeberstundenService.SchattenArbeitszeitsaldoNachBedarfPflegen((ulong)session.LoggedUser.ID, DateTime.Now.AddMonths(-monthDifference));
            }
        }

        /// <summary>
        /// Closes any open type, writes the check-out, applies the net-time stop correction, logs
        /// non-Ok results, and finally caps the working time for the day.
        /// </summary>
        public void EndWorkDay(LoginInfo session)
        {
            string msg = string.Empty;

            // The open type is ended before the check-out is written, so no type block stays open
            // after check-out. EndProjectTimeStamp reads the status again itself.
            if (GetCurrentStatus(session).InType != null)
            {
                EndProjectTimeStamp(session);
                AppLogManager.Info("Buchung 'Type Stop' von " + session.LoggedUser.FullName + "; Successful");
            }

            // A null ID is still passed to the stop correction, but it skips the
            // maximum-working-time check at the end.
            long? createdID = SetCheckOutTimeStamp(session);

            var err = NettoZeitKorrektur.IsCalculateToNettoZeit(session, NettoZeitKorrekturTyp.Stop, createdID);

            // Maps the correction result to log text. The text is logged only for non-Ok results,
            // so "Successful" is never written.
            switch (err)
            {
                case EnumCalculateToNettoZeit.NoHasValue:
                    msg = "No Value";
                    break;

                case EnumCalculateToNettoZeit.NoIsStart:
                    msg = "No Start";
                    break;

                case EnumCalculateToNettoZeit.NoCreatedID:
                    msg = "No Created-ID";
                    break;

                case EnumCalculateToNettoZeit.NettoBisToBig:
                    msg = "Bis-Datum ist zu Groß";
                    break;

                case EnumCalculateToNettoZeit.NettoVonToSmall:
                    msg = "Start-Datum ist zu Klein";
                    break;

                case EnumCalculateToNettoZeit.Error:
                    msg = "Fehler";
                    break;

                case EnumCalculateToNettoZeit.Ok:
                    msg = "Successful";
                    break;
            }

            if (err != EnumCalculateToNettoZeit.Ok)
            {
                AppLogManager.Info("Buchung 'Gehen' von " + session.LoggedUser.FullName + "; " + msg);
            }

            if (createdID.HasValue)
            {
                // Runs last, after the stop correction, and reloads the check-out by ID, so it
                // works on the corrected time.
                MaxArbeitsZeitCorectur(session, createdID.Value);
            }
        }

        /// <summary>
        /// Caps net working time on the check-out's shift. It walks the check-in/out and pause
        /// pairs in a window ending at the check-out, adds up attendance minus pauses, and on
        /// exceeding the weekday limit computes an earlier check-out. That time is then pushed
        /// later by pauses and by any missing automatic pause deduction. Later pairs are marked for
        /// deletion. The result is written back with a comment, an action, deletions,
        /// shadow-balance maintenance and a sync.
        /// </summary>
        private void MaxArbeitsZeitCorectur(LoginInfo session, long timeStampID)
        {
            ulong UserID = (ulong)session.LoggedUser.ID;

            //Einstellung für MaxArbeitsZeit aktiviert
            if (GetUserSettings(UserID, UserSettingsEnum.MaxArbeitsZeit_Checked) != "1")
            {
                return;
            }

            //Maximale Arbeitszeit von der DB
            List<KeyValuePair<WorkWeekDay, double>> MaxArbeitsZeitKeyPair = GetMaxArbeitsZeit(UserID);

            DateTimeOffset CurrentSQLTime = GetCurrentSQLTime();
            // The action written at the end uses this time, 5 ms after the current SQL time, as
            // both its initiated and decided time.
            DateTimeOffset Updated = CurrentSQLTime.AddMilliseconds(5);

            if (MaxArbeitsZeitKeyPair.Count == 0)
            {
                AppLogManager.Important(session.LoggedUser.FullName + "; Keine Definitionen gefunden. Maximale Arbeitszeit Prüfen ist stopped.");
                return;
            }

            TimeTableEntry GehenAbsolut = GetTimeStampByID(timeStampID);

            TimeSpan MaxArbeitsTagePlus1 = GetMaxArtbeitZeit(false);

            // The window ends one second after the check-out, so the check-out stamp itself lies
            // inside the range. It reaches back by the length returned from
            // GetMaxArtbeitZeit(false).
            DateTimeOffset LogEnd = GehenAbsolut.TimeStamp.AddSeconds(1);
            DateTimeOffset LogStart = LogEnd - MaxArbeitsTagePlus1;

            List<TimeTableEntryPair> TimeTableEntryPairList = GetTimeStampPairsInDayRange((long)UserID, LogStart, LogEnd);

            // A single pair missing its start or end stops the whole check, as does an empty list.
            bool ListHasError = TimeTableEntryPairList.Any(b => b.StartEntry == null || b.EndEntry == null);

            if (TimeTableEntryPairList.Count == 0 || ListHasError == true)
            {
                AppLogManager.Important(session.LoggedUser.FullName + "; Unvollständige Buchung befindet. Maximale Arbeitszeit Prüfen ist stopped.");
                return;
            }

            //KOMMEN-Buchung
            TimeTableEntry TimeTableEntryStart = TimeTableEntryPairList.FirstOrDefault(k => k.StartEntry.Type.IsCheckInOut == true && k.StartEntry.IsStart == true).StartEntry;

            //Tag ermitteln
            WorkWeekDay workWeekDay = ArbeitszeitDefinition.TransformToWorkWeekDay(TimeTableEntryStart.TimeStamp.DayOfWeek);

            // If the weekday has no entry, there is no limit for that day and nothing is checked.
            if (!MaxArbeitsZeitKeyPair.Any(m => m.Key == workWeekDay))
            {
                return;
            }

            // Value is in hours. For example, 10.0 becomes a MaxTimeSpanDay of 10:00:00.
            KeyValuePair<WorkWeekDay, double> DayValuePair = MaxArbeitsZeitKeyPair.Find(m => m.Key == workWeekDay);

            TimeSpan MaxTimeSpanDay = TimeSpan.FromHours(DayValuePair.Value);

            //Variablen
            TimeSpan SummTimeSpan = new TimeSpan();
            // PausenZeitSum only counts pauses longer than kurzPause. SummTimeSpan, by contrast,
            // has every pause subtracted.
            TimeSpan PausenZeitSum = new TimeSpan();
            // Set once the limit is exceeded and cleared again when a long pause makes the
            // correction unnecessary. CorrectGehListEntry holds the pair whose end will be moved.
            bool FindNewGehZeit = false;
            TimeSpan TimeSpanTerm = new TimeSpan();
            TimeTableEntryPair CorrectGehListEntry = null;

            //Kurzpausen für den Tag holen
            Evrolor.Common.Core.KurzPausen kurzPausen = GlobalCache.Instance.kurzPausen;
            // The short-pause threshold is looked up for the date of the check-in.
            TimeSpan kurzPause = kurzPausen.GetKurzPausen(TimeTableEntryStart.TimeStamp.Date);

            //Abgelehnt die Correkture, falls die KOMMEN-Buchung auf den vorigen Tage buchen wurde
            DateTimeOffset? CorrecturIsNotRight = null;
            // Pairs are walked in the order GetTimeStampPairsInDayRange returns them, and the
            // running sums and the FindNewGehZeit switch make the result depend on that order.
            foreach (TimeTableEntryPair EntryPair in TimeTableEntryPairList)
            {

                TimeTableEntry CurrentGehStamp = EntryPair.EndEntry;
                TimeTableEntry CurrentKommStamp = EntryPair.StartEntry;

                // Duration of the pair, from its start stamp to its end stamp.
                TimeSpanTerm = CurrentGehStamp.TimeStamp - CurrentKommStamp.TimeStamp;

                if (EntryPair.StartEntry.Type.IsCheckInOut == true)
                {
                    // A check-in/out pair that began on an earlier date and ended before the
                    // check-out belongs to a previous shift. It is not summed, and its end is kept
                    // so that pauses ending before it are skipped.
                    if (CurrentKommStamp.TimeStamp.Date < GehenAbsolut.TimeStamp.Date &&
                        CurrentGehStamp.TimeStamp < GehenAbsolut.TimeStamp)
                    {
                        CorrecturIsNotRight = CurrentGehStamp.TimeStamp;
                    }
                    else if (FindNewGehZeit == true)
                    {
                        // Once the limit is passed, every later check-in/out pair is marked for
                        // deletion.
                        EntryPair.ForDelete = true;
                    }
                    else
                    {
                        SummTimeSpan += TimeSpanTerm;

                        if (SummTimeSpan > MaxTimeSpanDay)
                        {
                            FindNewGehZeit = true;
                            // The new end is cut back by the excess. Example: limit 10 h, sum 7 h
                            // before a 13:00–17:00 pair gives 11 h, so the new end is 17:00 − 1 h
                            // = 16:00.
                            EntryPair.NewGehenTime = CurrentGehStamp.TimeStamp - (SummTimeSpan - MaxTimeSpanDay);
                            CorrectGehListEntry = EntryPair;
                        }
                    }
                }
                else if (EntryPair.StartEntry.Type.IsPause == true)
                {
                    // Pauses that end before the previous-shift check-out remembered above are
                    // ignored.
                    if (CorrecturIsNotRight.HasValue == true)
                    {
                        if (EntryPair.EndEntry.TimeStamp < CorrecturIsNotRight.Value)
                        {
                            continue;
                        }
                    }

                    #region Pausezeiten (auf den nächsten Tag Pause-Zeiten korigieren -> MaxArbeitsZeit)

                    if (FindNewGehZeit == true)
                    {
                        if (EntryPair.StartEntry.TimeStamp > CorrectGehListEntry.NewGehenTime.Value)
                        {
                            // A pause that starts after the new check-out lies in cut-off time and
                            // is deleted.
                            EntryPair.ForDelete = true;
                        }
                        //kompletter Pausen-Zeit wird hintergeschoben 
                        else if (EntryPair.EndEntry.TimeStamp < CorrectGehListEntry.NewGehenTime.Value && TimeSpanTerm < (CorrectGehListEntry.EndEntry.TimeStamp - CorrectGehListEntry.NewGehenTime.Value))
                        {
                            // A pause ending before the new check-out, and shorter than the
                            // cut-off part, pushes the check-out later by its length. Example: new
                            // 16:00, old end 17:00, pause 15:00–15:30, so the new check-out
                            // becomes 16:30 and the sum drops by 30 min.
                            CorrectGehListEntry.NewGehenTime = CorrectGehListEntry.NewGehenTime.Value + TimeSpanTerm;

                            if (TimeSpanTerm > kurzPause)
                            {
                                PausenZeitSum += TimeSpanTerm;
                            }

                            SummTimeSpan -= TimeSpanTerm;
                        }
                        //Pausen-Zeit geht ganz nach hinten und überlappt 
                        else if (EntryPair.StartEntry.TimeStamp <= CorrectGehListEntry.NewGehenTime.Value &&
                            TimeSpanTerm >= (CorrectGehListEntry.EndEntry.TimeStamp - CorrectGehListEntry.NewGehenTime.Value))
                        {
                            // A pause at least as long as the cut-off part absorbs the whole
                            // excess. Example: 60 min cut, 75 min pause. The correction is
                            // abandoned and tracking is reset, so later pauses take the branch
                            // that only subtracts them from the sum.
                            CorrectGehListEntry.NewGehenTime = null;
                            FindNewGehZeit = false;
                            CorrectGehListEntry = null;

                            SummTimeSpan -= TimeSpanTerm;

                            if (TimeSpanTerm > kurzPause)
                            {
                                PausenZeitSum += TimeSpanTerm;
                            }
                        }
                        else if (EntryPair.StartEntry.TimeStamp < CorrectGehListEntry.NewGehenTime.Value &&
                            TimeSpanTerm < (CorrectGehListEntry.EndEntry.TimeStamp - CorrectGehListEntry.NewGehenTime.Value))
                        {
                            //Pausezeit wird um die Pausenzeitlänge -> NEUE-BIS abgeschoben
                            CorrectGehListEntry.NewGehenTime = CorrectGehListEntry.NewGehenTime.Value + TimeSpanTerm;

                            // Reached when the pause starts before the new check-out and ends at
                            // or after it. It is shifted the same way as a pause lying fully
                            // before it.
                            SummTimeSpan -= TimeSpanTerm;

                            if (TimeSpanTerm > kurzPause)
                            {
                                PausenZeitSum += TimeSpanTerm;
                            }
                        }
                    }
                    else
                    {
                        // Before the limit is reached, each pause is subtracted, so SummTimeSpan
                        // holds attendance minus pauses.
                        SummTimeSpan -= TimeSpanTerm;

                        if (TimeSpanTerm > kurzPause)
                        {
                            PausenZeitSum += TimeSpanTerm;
                        }
                    }

                    #endregion
                }
            }

            if (CorrectGehListEntry != null)
            {
                // Looks up the automatic pause deduction for the check-out date and the day limit.
                // A null result skips this step.
                PausenabzugDefinition pausenabzugDefinition = EinstellungenService.ErmittleDauerAutoPausenabzug(UserID, CorrectGehListEntry.EndEntry.TimeStamp.Date, MaxTimeSpanDay);

                if (pausenabzugDefinition != null)
                {
                    // The missing pause is the required deduction minus the counted pauses.
                    // Example: 0.75 h required and 30 min counted leaves 15 min, moving a 16:30
                    // check-out to 16:45.
                    TimeSpan fehlendePause = TimeSpanUtil.FromDoubleHours(pausenabzugDefinition.pausenabzug) - PausenZeitSum;

                    if (fehlendePause > TimeSpan.Zero)
                    {
                        // If the extra pause would push the new check-out past the original one,
                        // the correction is dropped entirely.
                        if (CorrectGehListEntry.NewGehenTime.Value + fehlendePause > CorrectGehListEntry.EndEntry.TimeStamp)
                        {
                            CorrectGehListEntry = null;
                        }
                        else
                        {
                            CorrectGehListEntry.NewGehenTime = CorrectGehListEntry.NewGehenTime.Value + fehlendePause;
                        }
                    }
                }
            }

            //hat GehListEntry etwas geändert? -> Änderung durchführen
            if (CorrectGehListEntry != null)
            {
                // Writes the new check-out time with correction type NONE. EndEntry still holds
                // the old time, which the comment and the action below use.
                _databaseClient.UpdatePanelTimeStampTime(CorrectGehListEntry.EndEntry.ID, CorrectGehListEntry.NewGehenTime.Value, NettoZeitKorrekturTyp.NONE);

                // Reloaded after the update so that an existing comment on the entry can be kept.
                TimeTableEntry timeEntry = GetTimeStampByID(CorrectGehListEntry.EndEntry.ID);

                // The template comes from a global parameter. A value shorter than two characters
                // falls back to the built-in German text. Its placeholders are replaced below.
                string comment = SingletonBusinessFacade.Instance.GetUM4GlobalParameter("ANFANGS_MAX_ZEIT");
                if (comment.Length < 2)
                {
                    comment = "Die Änderung von %Gehen% auf %NeuesGehen% erfolgt aufgrund der maximalen Arbeitszeit von %MaxTagesStunden% Stunden.";
                }

                //bereitgestellt
                string timeGeh = CorrectGehListEntry.EndEntry.TimeStamp.DateTime.Hour.ToString("00") + ":" + CorrectGehListEntry.EndEntry.TimeStamp.DateTime.Minute.ToString("00");
                // Reports SummTimeSpan as it stands after the pause adjustments, not the raw
                // attendance.
                string timeIst = DatePickerValueToString(SummTimeSpan.TotalHours);
                string timeNewGeh = CorrectGehListEntry.NewGehenTime.Value.Hour.ToString("00") + ":" + CorrectGehListEntry.NewGehenTime.Value.Minute.ToString("00");
                string timeMax = DatePickerValueToString(MaxTimeSpanDay.TotalHours);

                //ersetzten
                comment = Regex.Replace(comment, "%Gehen%", timeGeh, RegexOptions.IgnoreCase);
                comment = Regex.Replace(comment, "%NeuesGehen%", timeNewGeh, RegexOptions.IgnoreCase);
                comment = Regex.Replace(comment, "%AktStunden%", timeIst, RegexOptions.IgnoreCase);
                comment = Regex.Replace(comment, "%MaxTagesStunden%", timeMax, RegexOptions.IgnoreCase);

                //ein Kommentar ist bereits vorhanden
                if (string.IsNullOrWhiteSpace(timeEntry.Comment) == false)
                {
                    // An existing comment is kept in front, separated by "/".
                    comment = timeEntry.Comment + "/" + comment;
                }

                //speichern
                SharedDataZE.NettoZeitKorrektur = comment;

                // The comment is attached to timeStampID, the check-out that EndWorkDay passed in.
                AddCommentToTimeStamp(session, timeStampID, comment);

                // Recorded with user ID 0 as both initiator and decider, carrying the old and new
                // check-out times of the moved entry.
                TimeStampDB.InsertTimeTableAction(new TimeTableAction
                {
                    ActionInitiatedUserID = 0,
                    ActionInitiatedTimeStamp = Updated,
                    ActionType = TimeTableActionTypes.MAX_ARBEITSZEIT,
                    ActionState = TimeTableActionStates.PENDING,
                    ActionDecidedUserID = 0,
                    ActionDecidedDateTime = Updated,
                    TimeTableEntryID = CorrectGehListEntry.EndEntry.ID,
                    OldEntryValue = CorrectGehListEntry.EndEntry.TimeStamp,
                    NewEntryValue = CorrectGehListEntry.NewGehenTime.Value,
                    SoftwareTyp = session.SoftwareTyp,
                    SourceDeviceName = session.SourceDeviceName,
                    SourceIpaddress = session.SourceIpaddress,
                    SourceGeretTyp = session.SourceGeretTyp,
                    ClientVersion = session.ClientVersion,
                    ServerVersion = GlobalCache.Instance.serverVersion,
                    Comment = string.Empty
                });

                //UPDATE aus Buchungen löschen
                foreach (TimeTableEntryPair EntryPair in TimeTableEntryPairList)
                {
                    // Both stamps of each flagged pair are removed through RemoveTimeStamp as
                    // automatic bookings with correction type NONE.
                    if (EntryPair.ForDelete == true)
                    {
                        string msg = "MaxArbeitsZeit hat gelöscht";
                        bool IsAutoBooking = true;
                        SingletonBusinessFacade.Instance.RemoveTimeStamp(session, EntryPair.StartEntry.ID, msg, IsAutoBooking, NettoZeitKorrekturTyp.NONE, true);
                        SingletonBusinessFacade.Instance.RemoveTimeStamp(session, EntryPair.EndEntry.ID, msg, IsAutoBooking, NettoZeitKorrekturTyp.NONE, true);
                    }
                }

                // The shadow overtime balance is maintained from the date of the new check-out
                // onward.
                UeberstundenService.SchattenArbeitszeitsaldoNachBedarfPflegen((ulong)CorrectGehListEntry.EndEntry.UserID, CorrectGehListEntry.NewGehenTime.Value.Date);

                // The sync targets the owner of the corrected entry, with the session user as the
                // initiator.
                SyncManager.UpdateSyncObject(new SyncObject
                {
                    SyncTyp = SyncTypEnum.ZEITEN,
                    UserId = (ulong)CorrectGehListEntry.EndEntry.UserID
                }, (ulong)session.LoggedUser.ID);
            }
        }

        #endregion Time Tracking

        public List<KeyValuePair<WorkWeekDay, double>> GetMaxArbeitsZeit(ulong userId)
        {
            return ArbeitstagDB.GetMaxArbeitsZeit(userId);
        }

        public void InsertTimeType(TimeTableType timeStampType)
        {
            _databaseClient.InsertTimeType(timeStampType);
        }

        public void UpdateTimeType(TimeTableType timeStampType)
        {
            _databaseClient.UpdateTimeType(timeStampType);
            //Dics löschen weil die Daten aktualisiert werden müssen
            GlobalCache.Instance.ZeitTyps.Clear();

            SyncManager.UpdateZEProjektZuweisung(0, SingletoneUM4.Instance.am.LoggedUser.ID);
        }

        public bool DeleteTimeType(TimeTableType timeStampType)
        {
            return _databaseClient.DeleteTimeType(timeStampType);
        }

        public void InsertTimeProject(TimeTableProject timeStampProject)
        {
            _databaseClient.InsertTimeProject(timeStampProject);
        }

        public void UpdateTimeProject(TimeTableProject timeStampProject)
        {
            _databaseClient.UpdateTimeProject(timeStampProject);

            SyncManager.UpdateZEProjektZuweisung(0, SingletoneUM4.Instance.am.LoggedUser.ID);
        }

        public bool DeleteTimeProject(TimeTableProject timeStampProject)
        {
            bool erg = _databaseClient.DeleteTimeProject(timeStampProject);
            // The sync runs whether or not the delete succeeded.
            SyncManager.UpdateZEProjektZuweisung(0, SingletoneUM4.Instance.am.LoggedUser.ID);

            return erg;
        }

        [Obsolete("Use VerifyTimeStamp instead for more comprehensive issue analysis")]
        public IEnumerable<Tuple<TimeTableEntry, bool>> VerifyTimeStampEndsInDayRange(User user, DateTimeOffset startDate, DateTimeOffset endDate)
        {
            // Pairs each entry in range with the VerifyTimeStampHasMatchingStamp result. The
            // Select is lazy, so the checks run only when the result is enumerated.
            return GetTimeStampsInDayRange(user, startDate, endDate).Select(en => new Tuple<TimeTableEntry, bool>(en, VerifyTimeStampHasMatchingStamp(en)));
        }
    }
}
