/*
 * Handles corrections, deletions and decisions on time stamps, reads a user's current status and
 * answers permission questions. Each change to a stamp is recorded as a TimeTableAction carrying
 * the session's source data. An action is either approved at once or stored as pending; a pending
 * action is later approved, rejected or cancelled through the decision methods, which run
 * ExecuteTimeTableAction or RevertTimeTableAction. After a change, AdjustDBStatus rebuilds the
 * stored DB state (running project, customer ID, pause state) from the latest stamps. Messages are
 * then written for the affected user, and a TimestampsOfEmployee sync object is updated for that
 * employee. GetCurrentStatus also writes the last stamp's table type into
 * SharedDataZE.TimeTableTypeID, which TimeStampNettoZeitKorrektur reads.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Collections;
using System.Linq.Expressions;
using Evrolor.Zeiterfassung.Database;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.Interfaces;
using Evrolor.Zeiterfassung.Data.Exceptions;
using EvroLor.AbsenceManagement;
using EvroLor.UserManagement;
using User = Evrolor.Zeiterfassung.Data.User;
using TimeSetting = EvroLor.Utils.Data.BO.TimeSetting;
using TimeSettingManagerStatic = EvroLor.Utils.Data.BL.TimeSettingManagerStatic;
using System.Data;
using System.Text.RegularExpressions;
using static Evrolor.Zeiterfassung.Logic.Service.UeberstundenService;

namespace Evrolor.Zeiterfassung.Logic
{
    public abstract partial class AbstractBusinessFacade : IBusinessFacade
    {
        /// <summary>
        /// Compares the stamp's database time with the net working window configured for the
        /// stamp's weekday, read from settings group 3 of the logged user's org unit. When a
        /// message results, it writes newValue to the stamp, adds the message as a comment and
        /// records an approved NettoZeitKorrektur action. In one end-time case it only adds a
        /// comment.
        /// </summary>
        internal void TimeStampNettoZeitKorrektur (LoginInfo session, TimeTableEntry lastTableEntry, DateTimeOffset newValue, NettoZeitKorrekturTyp actionTyp)
        {
            long timeStampId = lastTableEntry.ID;

            // Read by ID before any change. Its TimeStamp becomes the action's OldEntryValue, and
            // its UserID drives the state and balance upkeep.
            TimeTableEntry tteEntry = GetTimeStampByID(timeStampId);
            
            // Taken before any change, so the action's initiated time and decided time are the
            // same moment.
            DateTimeOffset actionInitiatedTimeStamp = GetCurrentSQLTime();
            
            bool hasSendMessage = false;
            bool isApproved = true;
            if (isApproved)
            {
                string Messagestr = String.Empty;
                // Templates for the start and end cases. Their %StartZeit%/%StartNettoZeit% and
                // %EndZeit%/%EndNettoZeit% placeholders are replaced case-insensitively below.
                TimeSetting StartNettoZeitMessage = TimeSettingManagerStatic.GetItem(session.LoggedUser.OrgUnit.ID, 3, "AnfangsZeitText", false);
                TimeSetting EndeNettoZeitMessage = TimeSettingManagerStatic.GetItem(session.LoggedUser.OrgUnit.ID, 3, "EndeZeitText", false);

                TimeSetting StartTimePicker = null;
                TimeSetting EndTimePicker = null;

                // The weekday of TimeStamp picks the setting pair; for example, a Wednesday stamp
                // reads NettozeitVon_MI and NettozeitBis_MI.
                switch (lastTableEntry.TimeStamp.DayOfWeek)
                {
                    case DayOfWeek.Monday:
                        StartTimePicker = TimeSettingManagerStatic.GetItem(session.LoggedUser.OrgUnit.ID, 3, "NettozeitVon_MO", false);
                        EndTimePicker = TimeSettingManagerStatic.GetItem(session.LoggedUser.OrgUnit.ID, 3, "NettozeitBis_MO", false);
                        break;
                    case DayOfWeek.Tuesday:
                        StartTimePicker = TimeSettingManagerStatic.GetItem(session.LoggedUser.OrgUnit.ID, 3, "NettozeitVon_DI", false);
                        EndTimePicker = TimeSettingManagerStatic.GetItem(session.LoggedUser.OrgUnit.ID, 3, "NettozeitBis_DI", false);
                        break;
                    case DayOfWeek.Wednesday:
                        StartTimePicker = TimeSettingManagerStatic.GetItem(session.LoggedUser.OrgUnit.ID, 3, "NettozeitVon_MI", false);
                        EndTimePicker = TimeSettingManagerStatic.GetItem(session.LoggedUser.OrgUnit.ID, 3, "NettozeitBis_MI", false);
                        break;
                    case DayOfWeek.Thursday:
                        StartTimePicker = TimeSettingManagerStatic.GetItem(session.LoggedUser.OrgUnit.ID, 3, "NettozeitVon_DO", false);
                        EndTimePicker = TimeSettingManagerStatic.GetItem(session.LoggedUser.OrgUnit.ID, 3, "NettozeitBis_DO", false);
                        break;
                    case DayOfWeek.Friday:
                        StartTimePicker = TimeSettingManagerStatic.GetItem(session.LoggedUser.OrgUnit.ID, 3, "NettozeitVon_FR", false);
                        EndTimePicker = TimeSettingManagerStatic.GetItem(session.LoggedUser.OrgUnit.ID, 3, "NettozeitBis_FR", false);
                        break;
                    case DayOfWeek.Saturday:
                        StartTimePicker = TimeSettingManagerStatic.GetItem(session.LoggedUser.OrgUnit.ID, 3, "NettozeitVon_SA", false);
                        EndTimePicker = TimeSettingManagerStatic.GetItem(session.LoggedUser.OrgUnit.ID, 3, "NettozeitBis_SA", false);
                        break;
                    case DayOfWeek.Sunday:
                        StartTimePicker = TimeSettingManagerStatic.GetItem(session.LoggedUser.OrgUnit.ID, 3, "NettozeitVon_SO", false);
                        EndTimePicker = TimeSettingManagerStatic.GetItem(session.LoggedUser.OrgUnit.ID, 3, "NettozeitBis_SO", false);
                        break;
                }

                // The picker values are turned into "H:mm" strings and parsed with exactly that
                // format. A parsed DateTime without a date carries today's date, so the
                // comparisons below compare only the time of day.
                String StartNettoZeitString = DatePickerValueToString(StartTimePicker.valueAsDouble);
                DateTime StartNettoZeit = DateTime.ParseExact(StartNettoZeitString, "H:mm", null);

                String EndNettoZeitString = DatePickerValueToString(EndTimePicker.valueAsDouble);
                DateTime EndNettoZeit = DateTime.ParseExact(EndNettoZeitString, "H:mm", null);

                //and check for max values because db tabel NNETTO_ZEIT_KORREKTURTYP is dumb: 
                newValue = CheckNewValue(newValue, actionTyp, lastTableEntry.UserID);

                // Start-time case. It reads hours and minutes of DBTimeStamp, zero-padded, so 6:05
                // becomes "06:05".
                if (actionTyp == NettoZeitKorrekturTyp.NettoMaxArbeitszeitAdd)
                {
                    string ChangedTimeInput = lastTableEntry.DBTimeStamp.DateTime.Hour.ToString("00") + ":" + lastTableEntry.DBTimeStamp.DateTime.Minute.ToString("00");
                    DateTime ChangedTimeInputTime = DateTime.ParseExact(ChangedTimeInput, "H:mm", null);

                    // Example with a window of 7:00 to 18:00: a stamp at 06:45 gets the
                    // AnfangsZeitText message, and one at 18:00 or later gets the fixed end-time
                    // text. Anything in between leaves hasSendMessage false, so nothing is
                    // written.
                    if (ChangedTimeInputTime< StartNettoZeit)// Admin has changed the time to smaller than net start time
                    {
                        Messagestr = Regex.Replace(StartNettoZeitMessage.value, "%StartZeit%", ChangedTimeInput, RegexOptions.IgnoreCase);
                        Messagestr = Regex.Replace(Messagestr, "%StartNettoZeit%", StartNettoZeitString, RegexOptions.IgnoreCase);
                        hasSendMessage = true;
                    }
                    else if(ChangedTimeInputTime >= EndNettoZeit) // ausserhalb der mögliche Mehrzeit muss eine Meldung erscheinen, weil spätere Aufrufe könnte Startzeit weiter einschränken
                    {
                        Messagestr = @"Die Endezeit %firstendDate% ist kleiner als der festgelegte Arbeitsbegin %startZeitDate%";
                        Messagestr = Regex.Replace(Messagestr, "%firstendDate%", EndNettoZeitString, RegexOptions.IgnoreCase);
                        Messagestr = Regex.Replace(Messagestr, "%startZeitDate%", ChangedTimeInput, RegexOptions.IgnoreCase);
                        hasSendMessage = true;
                    }
                }
                else if (actionTyp == NettoZeitKorrekturTyp.NettoMaxArbeitszeitDef)// end Zeit
                {
                    string ChangedTimeInput = lastTableEntry.DBTimeStamp.DateTime.Hour.ToString("00") + ":" + lastTableEntry.DBTimeStamp.DateTime.Minute.ToString("00");
                    DateTime ChangedTimeInputTime = DateTime.ParseExact(ChangedTimeInput, "H:mm", null);

                    // With the window 7:00 to 18:00: before 7:00 gives the fixed text, after 18:00
                    // depends on the table type, and exactly 18:00 or anything inside the window
                    // gives no message.
                    if (ChangedTimeInputTime < StartNettoZeit) // admin has changed the time to smaller than the net time
                    {
                        Messagestr = "Da die Geht-Zeit vor der festgelegten Kommen-Zeit ist, wird die Gehzeit " + ChangedTimeInput + " auf die Startzeit " + StartNettoZeitString + " festgelegt";
                        hasSendMessage = true;
                    }
                    else if (EndNettoZeit < ChangedTimeInputTime) // admin has changed the time to larger than the net end-time
                    {
                        // TimeTableTypeID is the shared value that GetCurrentStatus set from the
                        // user's last stamp. At 1 or below, the end-time template is used and the
                        // stamp is updated below. Above 1, only a comment is written and
                        // hasSendMessage stays false, so the stored time, the action log and the
                        // messages are left as they are.
                        if (EvroLor.Utils.Data.Tools.SharedDataZE.TimeTableTypeID <= 1)
                        {
                            Messagestr = Regex.Replace(EndeNettoZeitMessage.value, "%EndZeit%", ChangedTimeInput, RegexOptions.IgnoreCase);
                            Messagestr = Regex.Replace(Messagestr, "%EndNettoZeit%", EndNettoZeitString, RegexOptions.IgnoreCase);
                            hasSendMessage = true;
                        }
                        else
                        {
                            Messagestr = @"Die Netto-Gehzeit wurde nicht auf das festgelegte Abeitsende %EndNettoZeit% gesetzt, weil es noch offene Projekte gibt. Es wird die Gehzeit %EndZeit% gespeichert";
                            Messagestr = Regex.Replace(Messagestr, "%EndZeit%", ChangedTimeInput, RegexOptions.IgnoreCase);
                            Messagestr = Regex.Replace(Messagestr, "%EndNettoZeit%", EndNettoZeitString, RegexOptions.IgnoreCase);
                            AddCommentToTimeStamp(session,timeStampId, Messagestr);
                        }
                    }
                }

                // Only this branch changes the stamp: it sets the time to newValue, logs the
                // action, sends messages and maintains the balance.
                if (hasSendMessage)// Message to User
                {
                    _databaseClient.UpdatePanelTimeStampTime(timeStampId, newValue, actionTyp);
                    // The stamp is reread after the update so that its current comment is put in
                    // front of the new message, joined by "/".
                    TimeTableEntry tteEntryUpdated = GetTimeStampByID(timeStampId);

                    if (!string.IsNullOrWhiteSpace(tteEntryUpdated.Comment))
                    {
                        Messagestr = tteEntryUpdated.Comment + "/" + Messagestr;
                    }

                    // The final text is also left in the shared SharedDataZE.NettoZeitKorrektur
                    // field.
                    EvroLor.Utils.Data.Tools.SharedDataZE.NettoZeitKorrektur = Messagestr;
                    AddCommentToTimeStamp(session,timeStampId, Messagestr);

                    // Logged with decider 0, the same value RemoveTimeStamp uses for application
                    // actions.
                    TimeTableAction action = new TimeTableAction
                    {
                        ActionInitiatedUserID = session.LoggedUser.ID,
                        ActionInitiatedTimeStamp = actionInitiatedTimeStamp,
                        ActionType = TimeTableActionTypes.NettoZeitKorrektur,
                        ActionState = isApproved ? TimeTableActionStates.Approved : TimeTableActionStates.PendingApproval,
                        ActionDecidedUserID = 0,
                        ActionDecidedDateTime = isApproved ? (DateTimeOffset?)actionInitiatedTimeStamp : null,
                        TimeTableEntryID = timeStampId,
                        OldEntryValue = tteEntry.TimeStamp,
                        NewEntryValue = newValue,
                        SoftwareTyp = session.SoftwareTyp,
                        SourceDeviceName = session.SourceDeviceName,
                        SourceIpaddress = session.SourceIpaddress,
                        SourceGeretTyp = session.SourceGeretTyp,
                        ClientVersion = session.ClientVersion,
                        ServerVersion = Service.GlobalCache.Instance.serverVersion,
                        Comment = string.Empty
                    };
                    // The returned ID reloads the stored action, whose TargetUserID decides which
                    // messages are sent.
                    long? actionID = TimeStampDB.InsertTimeTableAction(action);

                    // Sessions marked fromOffLine skip rebuilding the user's DB state.
                    if (!session.fromOffLine)
                    {
                        AdjustDBStatus(_UM4Manager.GetUserLight((ulong)tteEntry.UserID).ToZeiterfassungUser());
                    }

                    TimeTableAction actionToSend = _databaseClient.GetTimeTableActionByID(actionID.Value);
                    if (isApproved)
                    {
                        // A user who corrected their own stamp gets no info message.
                        if (actionToSend.TargetUserID != session.LoggedUser.ID)
                        {
                            InsertTimeTableMessage(CreateCorrectionInfoMessage(actionToSend, session.LoggedUser));
                        }
                    }
                    else
                    {
                        InsertTimeTableMessage(CreateCorrectionRequestMessage(actionToSend, session.LoggedUser));
                    }

                    //Bedarfsweise muss Schattenbilanz angepasste werden
                    if (isApproved && actionTyp == NettoZeitKorrekturTyp.NettoMaxArbeitszeitDef)
                    {
                        Service.UeberstundenService.SchattenArbeitszeitsaldoNachBedarfPflegen((ulong)tteEntry.UserID, tteEntry.TimeStamp.Date);
                    }


                }
            }
        }

        /// <summary>
        /// Die Funktion löscht einen Zeitstempel
        /// </summary>
        public void RemoveTimeStamp(LoginInfo session, long timeStampID, string comment,
                                    bool isApplicationAction = false, NettoZeitKorrekturTyp actionTyp = NettoZeitKorrekturTyp.NoMaxArbeitszeit,
                                    bool istMitfPflegen = true)
        {
            // Read before the delete, so OldEntryValue and the owner's user ID are still available
            // afterwards.
            TimeTableEntry requestedEntry = GetTimeStampByID(timeStampID);
            long actionDecidedUserID;
            bool isApproved;
            // Application actions are approved without a permission check and with decider 0.
            // Otherwise the logged user's delete permission for the stamp's owner decides, and on
            // approval the logged user is stored as decider.
            if (isApplicationAction)
            {
                isApproved = true;
                actionDecidedUserID = 0;
            }
            else
            {
                isApproved = LoggedUserMayDecideAction(TimeTableActionTypes.DeleteEntry, requestedEntry.UserID);
                actionDecidedUserID = isApproved ? session.LoggedUser.ID : 0;
            }

            // When not approved, the stamp stays in place and the action is stored as
            // PendingApproval, to be carried out later by AcceptTimeTableDecisionAction.
            if (isApproved)
            {
                _databaseClient.DeleteTimeStamp(timeStampID, actionTyp);
            }

            DateTimeOffset actionInitiatedTimeStamp = GetCurrentSQLTime();
            TimeTableAction action = new TimeTableAction
            {
                ActionInitiatedUserID = session.LoggedUser.ID,
                ActionInitiatedTimeStamp = actionInitiatedTimeStamp,
                ActionType = TimeTableActionTypes.DeleteEntry,
                ActionState = isApproved ? TimeTableActionStates.Approved : TimeTableActionStates.PendingApproval,
                ActionDecidedUserID = actionDecidedUserID,
                ActionDecidedDateTime = isApproved ? (DateTimeOffset?)actionInitiatedTimeStamp : null,
                TimeTableEntryID = timeStampID,
                OldEntryValue = requestedEntry.TimeStamp,
                NewEntryValue = null,
                SoftwareTyp = session.SoftwareTyp,
                SourceDeviceName = session.SourceDeviceName,
                SourceIpaddress = session.SourceIpaddress,
                SourceGeretTyp = session.SourceGeretTyp,
                ClientVersion = session.ClientVersion,
                ServerVersion = Service.GlobalCache.Instance.serverVersion,
                Comment = comment
            };
            long? actionID = TimeStampDB.InsertTimeTableAction(action);

            // Any exception from rebuilding the owner's state is swallowed, so the messages,
            // balance upkeep and sync below still run.
            try
            {
                AdjustDBStatus(_UM4Manager.GetUserLight((ulong)requestedEntry.UserID).ToZeiterfassungUser());
            }
            catch
            {

            }

            TimeTableAction actionToSend = _databaseClient.GetTimeTableActionByID(actionID.Value);
            // Approved deletions inform the stamp's owner unless they deleted their own stamp.
            // Pending ones send a correction request instead.
            if (isApproved)
            {
                if (actionToSend.TargetUserID != session.LoggedUser.ID)
                {
                    InsertTimeTableMessage(CreateCorrectionInfoMessage(actionToSend, session.LoggedUser));
                }
            }
            else
            {
                InsertTimeTableMessage(CreateCorrectionRequestMessage(actionToSend, session.LoggedUser));
            }

            // istMitfPflegen lets a caller skip the shadow balance upkeep for the stamp's day.
            if (isApproved && istMitfPflegen)
            {
                Service.UeberstundenService.SchattenArbeitszeitsaldoNachBedarfPflegen((ulong)requestedEntry.UserID, requestedEntry.TimeStamp.Date);
            }

            if (isApproved)
            {
                // The sync object is updated only for approved deletions, since only then has the
                // employee's stamp list changed.
                EvroLor.Utils.Data.BL.SyncManager.UpdateSyncObject(new EvroLor.Utils.SyncObject
                {
                    SyncTyp = EvroLor.Utils.SyncTypEnum.TimestampsOfEmployee,
                    UserId = (ulong)requestedEntry.UserID
                },
                    (ulong)session.LoggedUser.ID);
            }
        }

       

        /// <summary>
        /// Throws TimeTrackingAuthorizationException when the logged user may not decide this
        /// action type for the target user. Otherwise it carries out the action, stores it as
        /// Approved, updates sync, sends an approval message and marks the action's open
        /// DeleteActionInfo messages as acted on.
        /// </summary>
        public void AcceptTimeTableDecisionAction(LoginInfo session, TimeTableAction action)
        {
            if (!LoggedUserMayDecideAction(action.ActionType, action.TargetUserID))
            {
                throw new TimeTrackingAuthorizationException(string.Format("Insufficient rights to decide action of type {0} affecting user with ID {1} !", action.ActionType.ToString(), action.TargetUserID));
            }

            // Read before the action runs, so the entry as it was supplies the user ID for the
            // sync update even when the action deletes it.
            TimeTableEntry beforeDeleteTimeStamp = GetTimeStampByID(action.TimeTableEntryID);

            ExecuteTimeTableAction(action, beforeDeleteTimeStamp);

                _databaseClient.SubmitTimeTableActionDecision(action.ID, session.LoggedUser, TimeTableActionStates.Approved) ;

                EvroLor.Utils.Data.BL.SyncManager.UpdateSyncObject(new EvroLor.Utils.SyncObject
                {
                    SyncTyp = EvroLor.Utils.SyncTypEnum.TimestampsOfEmployee,
                    UserId = (ulong)beforeDeleteTimeStamp.UserID
                },
                    (ulong)action.ActionDecidedUserID);

                InsertTimeTableMessage(CreateCorrectionApprovalMessage(action, session.LoggedUser));



                //set all messages of this action to acted on
                GetMessagesRelatedToAction(action.ID).ToList().ForEach(delegate(TimeTableMessage msg)
                {
                    // Only messages that are neither obsolete nor already acted on get a date, so
                    // earlier dates are kept.
                    if (msg.Type == TimeTableMessageTypes.DeleteActionInfo && !msg.IsObsolete && !msg.IsActedOn)
                    {
                        SetMessageActedOnDate(msg.ID, DateTimeOffset.Now);
                    }
                });
        }

        /// <summary>
        /// Writes the approval and the comment first, then updates the sync object for
        /// targetUserId. That ID is taken from the caller, not read from the stamp.
        /// </summary>
        public void MehrArbeitGenehmigen(LoginInfo session, long timeStampId, ulong targetUserId, bool? isMehrMaxArtbeitZeit, String comment)
        {
            _databaseClient.MehrArbeitGenehmigen(timeStampId, isMehrMaxArtbeitZeit);

            AddCommentToTimeStamp(session, timeStampId, comment);

            EvroLor.Utils.Data.BL.SyncManager.UpdateSyncObject(new EvroLor.Utils.SyncObject
            {
                SyncTyp = EvroLor.Utils.SyncTypEnum.TimestampsOfEmployee,
                UserId = targetUserId
            },
                (ulong)session.LoggedUser.ID);
        }

        /// <summary>
        /// Same permission check as approval. RevertTimeTableAction acts only on CreateEntry and
        /// ComingOrGoingOutside. A pending deletion from RemoveTimeStamp has left the stamp in
        /// place, so rejecting it needs no undo.
        /// </summary>
        public void DenyTimeTableDecisionAction(LoginInfo session, TimeTableAction action)
        {
            if (!LoggedUserMayDecideAction(action.ActionType, action.TargetUserID))
            {
                throw new TimeTrackingAuthorizationException(string.Format("Insufficient rights to decide action of type {0} affecting user with ID {1} !", action.ActionType.ToString(), action.TargetUserID));
            }

            RevertTimeTableAction(action);

            _databaseClient.SubmitTimeTableActionDecision(action.ID, session.LoggedUser, TimeTableActionStates.Rejected);

            // Read after reverting; its UserID is the target of the sync update.
            TimeTableEntry tte = GetTimeStampByID(action.TimeTableEntryID);

            EvroLor.Utils.Data.BL.SyncManager.UpdateSyncObject(new EvroLor.Utils.SyncObject
            {
                SyncTyp = EvroLor.Utils.SyncTypEnum.TimestampsOfEmployee,
                UserId = (ulong)tte.UserID
            },
                (ulong)action.ActionDecidedUserID);

            InsertTimeTableMessage(CreateCorrectionRejectionMessage(action, session.LoggedUser));

            //set all messages of this action to acted on
            GetMessagesRelatedToAction(action.ID).ToList().ForEach(delegate(TimeTableMessage msg)
            {
                if (msg.Type == TimeTableMessageTypes.DeleteActionInfo && !msg.IsObsolete && !msg.IsActedOn)
                {
                    SetMessageActedOnDate(msg.ID, DateTimeOffset.Now);
                }
            });
        }

        /// <summary>
        /// Follows the rejection path, with four differences: it is guarded by
        /// LoggedUserMayCancelAction, stored as CanceledByInitiatingUser, sends no message, and
        /// makes open DeleteActionInfo messages obsolete instead of acted on.
        /// </summary>
        public void CancelOwnTimeTableDecisionAction(LoginInfo session, TimeTableAction action)
        {

            if (!LoggedUserMayCancelAction(session, action))
            {
                throw new TimeTrackingAuthorizationException(string.Format("Insufficient rights to cancel action of type {0} affecting user with ID {1} !", action.ActionType.ToString(), action.TargetUserID));
            }

            RevertTimeTableAction(action);

            _databaseClient.SubmitTimeTableActionDecision(action.ID, session.LoggedUser, TimeTableActionStates.CanceledByInitiatingUser);

            TimeTableEntry tte = GetTimeStampByID(action.TimeTableEntryID);

            EvroLor.Utils.Data.BL.SyncManager.UpdateSyncObject(new EvroLor.Utils.SyncObject
            {
                SyncTyp = EvroLor.Utils.SyncTypEnum.TimestampsOfEmployee,
                UserId = (ulong)tte.UserID
            },
                (ulong)action.ActionDecidedUserID);

            //set all messages of this action to obsolete
            GetMessagesRelatedToAction(action.ID).ToList().ForEach(delegate(TimeTableMessage msg)
            {
                if (msg.Type == TimeTableMessageTypes.DeleteActionInfo && !msg.IsObsolete && !msg.IsActedOn)
                {
                    SetMessageObsoletionDate(msg.ID, DateTimeOffset.Now);
                }
            });
        }

        /// <summary>
        /// Carries out a pending action when it is approved. Created entries lose their pending
        /// flag, a correction writes NewEntryValue, and a deletion removes the stamp. The last two
        /// also rebuild the target user's DB state, and other types do nothing.
        /// </summary>
        private void ExecuteTimeTableAction(TimeTableAction action, TimeTableEntry beforedeleteTimeStamp)
        {
            switch (action.ActionType)
            {
                case TimeTableActionTypes.CreateEntry:
                case TimeTableActionTypes.ComingOrGoingOutside:

                    _databaseClient.SetTimeStampPendingState(action.TimeTableEntryID, false);
                    break;

                case TimeTableActionTypes.NettoZeitKorrektur:
                    // A correction without a new value throws before anything is written.
                    if (!action.NewEntryValue.HasValue)
                    {
                        throw new Exception("No value is set for this correction!");
                    }
                    
                    _databaseClient.UpdatePanelTimeStampTime(action.TimeTableEntryID, action.NewEntryValue.Value, NettoZeitKorrekturTyp.NoMaxArbeitszeit);
                   
                    // Schatten aktualisieren
                    AdjustDBStatus(GetUserInfo(action.TargetUserID));
                    break;
                case TimeTableActionTypes.DeleteEntry:
                     _databaseClient.DeleteTimeStamp(action.TimeTableEntryID, NettoZeitKorrekturTyp.NoMaxArbeitszeit);

                    // Schatten aktualisieren
                    AdjustDBStatus(GetUserInfo(action.TargetUserID));

                    break;
            }
        }

        /// <summary>
        /// Undoes a pending created entry by deleting it and clearing its pending flag, then
        /// rebuilds the target user's DB state. Every other action type is left unchanged.
        /// </summary>
        private void RevertTimeTableAction(TimeTableAction action)
        {
            switch (action.ActionType)
            {
                case TimeTableActionTypes.CreateEntry:
                case TimeTableActionTypes.ComingOrGoingOutside:
                    _databaseClient.DeleteTimeStamp(action.TimeTableEntryID, NettoZeitKorrekturTyp.NoMaxArbeitszeit);
                    _databaseClient.SetTimeStampPendingState(action.TimeTableEntryID, false);

                    // Schatten aktualisieren
                    AdjustDBStatus(GetUserInfo(action.TargetUserID));
                    break;
            }
        }

        public void DeleteTimeTableEntry(long timeTableEntryId)
        {
            _databaseClient.DeleteTimeStamp(timeTableEntryId, NettoZeitKorrekturTyp.NoMaxArbeitszeit);
        }

        /// <summary>
        /// Where is deferred, so the permission check runs once per action each time the result is
        /// enumerated.
        /// </summary>
        public IEnumerable<TimeTableAction> GetPendingTimeTableActionsForApproval()
        {
            return _databaseClient.GetAllPendingTimeTableActions().Where(tta => LoggedUserMayDecideAction(tta.ActionType, tta.TargetUserID));
        }

        /// <summary>
        /// Same status as for the user, with the session attached as LoginStatus; the User overload
        /// leaves LoginStatus null.
        /// </summary>
        public UserStatus GetCurrentStatus(LoginInfo session)
        {
            User user = session.LoggedUser;
            UserStatus currentStatus = GetCurrentStatus(user);
            currentStatus.LoginStatus = session;
            return currentStatus;
        }

        /// <summary>
        /// Builds a User carrying only the ID for the lookup.
        /// </summary>
        public UserStatus GetCurrentStatus(long userId)
        {
            User user = new User();
            user.ID = userId;
            return GetCurrentStatus(user);
        }

        public TimeTableEntry GetLastStampOfUser(long userId, DateTimeOffset? date = null)
        {
            User user = new User();
            user.ID = userId;
            return _databaseClient.GetLastStampOfUser(user, date);
        }

        /// <summary>
        /// Besides building the status, stores the last stamp's table type in
        /// SharedDataZE.TimeTableTypeID. When the user has no stamp, the previous value stays.
        /// </summary>
        public UserStatus GetCurrentStatus(User user)
        {
            
            TimeTableEntry lastCheck = GetLastCheckOfUser(user);
            TimeTableEntry lastTimeStamp = _databaseClient.GetLastStampOfUser(user);

            // Active TimeTable aktualisieren
            if (lastTimeStamp != null)
            {
                EvroLor.Utils.Data.Tools.SharedDataZE.TimeTableTypeID = lastTimeStamp.TimeTableTypeID;
            }
            DBUserState state = _databaseClient.GetDBUserState(user);
            // With no stored state, it defaults to project 0, customer 0 and no interrupted pause.
            if (state == null) { state = new DBUserState { IsPauseInterrupted = false, InterruptedType = null, RunningProject = GetTimeProjectByID(0), CurrentKundeID = 0 }; }
            return new UserStatus { LastCheck = lastCheck,
                LastStamp = lastTimeStamp,
                LoginStatus = null,
                RunningProject = state.RunningProject,
                IsPauseInterrupted = state?.IsPauseInterrupted ?? false,
                InterruptedType = state.InterruptedType,
                CurrentKundeID = state?.CurrentKundeID ?? 0 };
        }

        private void SetRunningProject(User user, TimeTableProject project)
        {
            _databaseClient.UpdateRunningProject(user, project);
        }
        private void SetCurrentKundeID(User user, long kundeID)
        {
            _databaseClient.UpdateCurrentKundeID(user, kundeID);
        }
        public void ClearPausedState(User user)
        {
            UpdatePausedState(user, false, null);
        }
        /// <summary>
        /// Resets the saved running project to null, the customer ID to 0 and the pause state.
        /// </summary>
        private void ClearSavedState(LoginInfo session)
        {
            SetRunningProject(session.LoggedUser, null);
            SetCurrentKundeID(session.LoggedUser, 0);
            ClearPausedState(session.LoggedUser);
        }

        #region Normale Aktionen
        /// <summary>
        /// Check time table entries and set DB-State accordingly
        /// </summary>
        private void AdjustDBStatus(User user)
        {
            // This status, built from the latest stamps and the stored DB state, is the reference
            // for each correction below.
            UserStatus curStatus = GetCurrentStatus(user);

            //if user has running project, update project on server to match state in db. Unset running project if not.
            if (curStatus != null && curStatus.InType != null)
            {
                // A differing running project is replaced by the last stamp's project. A differing
                // customer ID is reset to 0, not copied from the stamp.
                if (curStatus.LastStamp.Project.ID != curStatus.RunningProject.ID)
                {
                    SetRunningProject(user, curStatus.LastStamp.Project);
                }
                if (curStatus.LastStamp.KundeID != curStatus.CurrentKundeID)
                {
                    SetCurrentKundeID(user, 0);
                }
            }
            else
            {
                SetRunningProject(user, null);
                SetCurrentKundeID(user, 0);
            }

            //if user has interrupted pause and was interrupted in the last entry from being in an interrupted activity, clear pause state
            if (curStatus != null && curStatus.InType?.IsPause==true && curStatus.IsPauseInterrupted)
            {
                // The stamp before the last decides whether an interrupted pause stays. If that
                // stamp is a check-in or check-out, a pause, deleted, or of a type other than the
                // stored InterruptedType, the pause state is cleared; otherwise it is kept.
                TimeTableEntry lastStamp = _databaseClient.GetLastMinusOneStampOfUser(user);
                if (lastStamp.IsCheckInOut || lastStamp.IsPause || lastStamp.IsDeleted || lastStamp.Type.ID != curStatus.InterruptedType.ID)
                {
                    ClearPausedState(user);
                }
            }
            else
            {
                // Any other status, including one that is not a pause or a pause that was not
                // interrupted, clears the pause state.
                ClearPausedState(user);
            }
        }

        public void AddLastActivityToCurrentCheckIn(LoginInfo session)
        {

        }
        /// <summary>
        /// Throws ArgumentException when the ID has no stamp or the stamp is not the start of a
        /// check-in. Otherwise it returns the database's last activity time for that check-in,
        /// which may be null.
        /// </summary>
        public DateTimeOffset? GetLastActivityForCheckIn(LoginInfo session, long checkInID)
        {
            TimeTableEntry checkIn = GetTimeStampByID(checkInID);
            if (checkIn == null)
            {
                throw new ArgumentException("Timestamp does not exist!");
            }
            if (!checkIn.IsCheckInOut || !checkIn.IsStart)
            {
                throw new ArgumentException("ID is not a check-in");
            }
            return _databaseClient.GetLastActivityTime(checkInID);
        }
        #endregion

        #region Permissions and Authorization

        public bool LoggedUserMayViewTimeStampsOfUser (long userID)
        {
            return Service.ZeitstempelService.ZE_MayViewUserTimestamps((ulong)userID);
        }

        public bool LoggedUserMayEditTimeStampsOfUser(long userID)
        {
            return Service.ZeitstempelService.ZE_MayEditUserTimestamps((ulong)userID);
        }

        public bool LoggedUserMayEditUserZahlungs(ulong userId)
        {
            return Service.ZeitstempelService.ZE_MayEditUserZahlungs(userId);  
        }

        public bool LoggedUserMayViewUserZahlungs(ulong userId)
        {
            return Service.ZeitstempelService.ZE_MayViewUserZahlungs(userId);  
        }

        /// <summary>
        /// Creation, coming or going outside, net-time correction and deletion all need edit rights
        /// on the target user's stamps. SettingChange and NormalEntry always pass, and NormalEntry
        /// also writes a log entry. Any other value is logged and throws ArgumentException.
        /// </summary>
        public bool LoggedUserMayDecideAction(TimeTableActionTypes actionType, long targetUserID)
        {
            switch (actionType)
            {
                case TimeTableActionTypes.CreateEntry:
                case TimeTableActionTypes.ComingOrGoingOutside:
                case TimeTableActionTypes.NettoZeitKorrektur:
                    return LoggedUserMayEditTimeStampsOfUser(targetUserID); // because target-user can also edit time stamps himself (and must confirm only if requested)
                case TimeTableActionTypes.DeleteEntry:
                    return LoggedUserMayEditTimeStampsOfUser(targetUserID);
                case TimeTableActionTypes.SettingChange:
                    return true; //while setting changes don't really need an approval, this case should not occur.
                case TimeTableActionTypes.NormalEntry:
                    EvroLor.Utils.Data.BL.AppLogManager.Important("LoggedUserMayDecideAction; actionType is NormalEntry", EvroLor.Utils.LogAppModul.ZEL);
                    return true; //old bug; NormalEntry isn't a TimeTableActionType. Just backwards compatibility
                default:
                    EvroLor.Utils.Data.BL.AppLogManager.Important("LoggedUserMayDecideAction; unrecognized action type!", EvroLor.Utils.LogAppModul.ZEL);
                    throw new ArgumentException("unrecognized action type!");
            }
        }

        /// <summary>
        /// User ID 0 passes this check and the following admin checks; any other user needs the
        /// named authorisation.
        /// </summary>
        public bool LoggedUserMayAdminGlobalSettings()
        {
            return (_UM4Manager.LoggedUser.ID == 0) || _UM4Manager.LoggedUser.HasAuthorisation("UM_ADM_GLOBALSETTINGS");
        }

        public bool LoggedUserMayAdminEntryTypes()
        {
            return (_UM4Manager.LoggedUser.ID == 0) || _UM4Manager.LoggedUser.HasAuthorisation("UM_ADM_CALENDAR_ENTRY_TYPES");
        }

        public bool LoggedUserMayAdminProjects()
        {
            return (_UM4Manager.LoggedUser.ID == 0) || _UM4Manager.LoggedUser.HasAuthorisation("UM_ADM_PROJECTS");
        }

        public bool LoggedUserMayReport()
        {
            return (_UM4Manager.LoggedUser.ID == 0) || _UM4Manager.LoggedUser.HasAuthorisation("UM_REPORTS");
        }

        public bool LoggedUserMayAdminUsers()
        {
            return (_UM4Manager.LoggedUser.ID == 0) || _UM4Manager.LoggedUser.HasAuthorisation("UM_ADM_USERS");
        }
        #endregion

    }
}
