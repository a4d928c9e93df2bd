/*
 * Handles user login and time stamping for the time-tracking logic, working through an
 * absence/user manager (_UM4Manager) and a SQL client (_databaseClient). Each login path
 * authenticates through the manager, calls ZEDesktopInstanceManager.NewLogin on success and builds
 * a LoginInfo from the manager's LoggedUser, so that user is read only after authentication has
 * succeeded. The stamp methods first read the user's status with GetCurrentStatus and reject
 * invalid states with TimeTrackingStateException. They then insert a timetable entry and an action
 * row pointing to that entry's ID, and finally update a TimeTable sync object for the user.
 * TestConnection(string) creates the SQL client that the parameterless TestConnection and the
 * pending-message path rely on, so it has to run first.
 */
namespace Evrolor.Zeiterfassung.Logic
{
    // Imports
    using Evrolor.Zeiterfassung.Database;
    using EvroLor.AbsenceManagement;
    using System;
    using System.Collections.Generic;
    using Evrolor.Zeiterfassung.Data;
    using Evrolor.Zeiterfassung.Data.Exceptions;
    using Evrolor.Zeiterfassung.Data.Interfaces;
    using Evrolor.Zeiterfassung.Data.Einstellungen;

    using EvroLor.UserManagement;
    using User = Evrolor.Zeiterfassung.Data.User;

    public abstract partial class AbstractBusinessFacade : IBusinessFacade
    {
        #region Public fields

        /// <summary>
        /// Monatsbericht Tage.
        /// </summary>
        public List<AuswertungMonatsberichtTagDto> monatsberichtTage;
        
        public TimeSpan arbeitszeit;
        public TimeSpan sollArbeitszeit;
        public TimeSpan diffArbeitszeit;
        public TimeSpan pausen;

        public AuswertungMonatsberichtParameter monatsberichtParameter { get; set; }
        
        #endregion

        #region Properties

        /// <summary>
        /// Backing accessor for the manager that every login, password and ISO-card method here
        /// calls; it must be assigned before any of them run, or they dereference null.
        /// </summary>
        public AbsenceManager UM4Manager
        {
            get
            {
                return this._UM4Manager;
            }
            set
            {
                this._UM4Manager = value;
            }
        }

        #endregion

        #region Public methods

        #region Login

        /// <summary>
        /// Replaces _databaseClient with a new client for this connection string before testing it,
        /// so the new client stays in place even when the test returns false.
        /// </summary>
        public bool TestConnection(string connectionString)
        {
            var connectionSuccessfull = false;
            this._databaseClient = new MsSqlDBClient(connectionString);

            // Test DB Connection
            if (this._databaseClient.TestConnection())
            {
                connectionSuccessfull = true;
            }

            return connectionSuccessfull;
        }

        /// <summary>
        /// Tests whichever client an earlier TestConnection(string) call stored; if none was
        /// stored, the call on the null field throws.
        /// </summary>
        public bool TestConnection()
        {
            var connectionSuccessfull = false;

            // Test DB Connection
            if (this._databaseClient.TestConnection())
            {
                connectionSuccessfull = true;
            }

            return connectionSuccessfull;
        }

        /// <summary>
        /// Authenticates the administrator as user ID 0 with only a password; on failure the
        /// manager's message, filled through the ref parameter, is logged and carried by
        /// WrongPasswordException.
        /// </summary>
        public LoginInfo LoginAdmin(string password)
        {
            // If set on true the userAuthorization will succed even if the user is deactivated.
            var checkActive = true;
            string message = string.Empty;

            if (this._UM4Manager.AuthenticateUser(0, password, ref message, false, checkActive))
            {
                // Create login info as person type
                var info = new LoginInfo 
                { 
                    Method = LoginMethod.UserAdmin,
                    LoggedUser = null //Because its an administrator
                };
					
                // Registers the new login only after authentication has succeeded; callers must
                // handle LoggedUser being null for this login method.
                ZEDesktopInstanceManager.NewLogin();

                return info;
            }

            EvroLor.Utils.Data.BL.AppLogManager.Info(message, EvroLor.Utils.LogAppModul.ZeitErfassung);
            throw new WrongPasswordException(message);
        }

        /// <summary>
        /// Looks up the login name in the user database first. If the name is not found, it tries
        /// an Active Directory login with the same name and password and, if that works, logs in
        /// through the returned Windows SID. If neither source knows the user, it throws
        /// UnknownUserException; otherwise it checks the password against the database user.
        /// </summary>
        public LoginInfo LoginManual(ManualLoginCredentials namePassword, bool isZEWeb = false)
        {
            EvroLor.Utils.Data.BL.AppLogManager.Info("Manual Login of '" + namePassword.Name + "' started...", EvroLor.Utils.LogAppModul.ZeitErfassung);

            System.Security.Principal.WindowsIdentity windowsUser = null;
            LoginInfo info = null;

            bool windowsLogin = false;
            // A null ID means the name is unknown to the manager, which is the only case that
            // leads to the Active Directory fallback below.
            var userId = this._UM4Manager.GetUserIDByLoginName(namePassword.Name);

            if (userId != null)
                EvroLor.Utils.Data.BL.AppLogManager.Info(string.Format("'{0}' found; Id:{1}", namePassword.Name, userId), EvroLor.Utils.LogAppModul.ZeitErfassung);
            else
                EvroLor.Utils.Data.BL.AppLogManager.Important("LoginManual: Login name '" + namePassword.Name + "' doesn't exist in the database",
                    EvroLor.Utils.LogAppModul.ZeitErfassung);

            // The user don't exist in the database
            if (userId == null)
            {
                // Check if the user exist in the AD
                windowsUser = Common.ActiveDirectoryUtil.PerformAdLogin(namePassword.Name, namePassword.Password);

                if (windowsUser != null)
                {
                    // LoginWithNTSID does the actual authentication and NewLogin call; its
                    // UnknownNtsidException propagates out of this method unchanged.
                    info = this.LoginWithNTSID(windowsUser.User.Value.ToString(), isZEWeb);
                    // Setting userId here stops the unknown-user check below from firing on the AD
                    // path.
                    userId = (ulong)info.LoggedUser.ID;
                    windowsLogin = true;
                }
            }

            // Check if user name exist in the UM4 database or AD
            if ((userId == null) && (windowsUser == null))
            {
                // Reached only when the name was not in the database and the AD login returned no
                // identity; a known database name always skips this, even with a wrong password.
                EvroLor.Utils.Data.BL.AppLogManager.Error("User '" + namePassword.Name + "' doesn't exist in the database",
                    EvroLor.Utils.LogAppModul.ZeitErfassung);

                throw new UnknownUserException("This user doesn't exist in the database");
            }

            // Login with the AD user
            if (windowsLogin)
            {
                // The AD path returns a fresh LoginInfo marked Manual built from the manager's
                // LoggedUser, and discards the WindowsUser-method info from LoginWithNTSID.
                return new LoginInfo { Method = LoginMethod.Manual, LoggedUser = LoginDB.GetZeiterfassungUser(this._UM4Manager.LoggedUser) };
            }
            else
            {
                string returnMessage = String.Empty;

                // Uses the short AuthenticateUser overload, so isZEWeb is not passed to the
                // manager on this path; a false result throws WrongPasswordException with the
                // manager's message.
                if (this._UM4Manager.AuthenticateUser(userId.Value, namePassword.Password, ref returnMessage))
                {
                    ZEDesktopInstanceManager.NewLogin();
                    return new LoginInfo { Method = LoginMethod.Manual, LoggedUser = LoginDB.GetZeiterfassungUser(this._UM4Manager.LoggedUser) };
                }

                throw new WrongPasswordException(returnMessage);
            }
        }

        /// <summary>
        /// Authenticates by numeric user ID and password, logs and throws WrongPasswordException on
        /// failure, and otherwise returns a Manual login for the manager's LoggedUser.
        /// </summary>
        public LoginInfo LoginDirect(DirectLoginCredentials idPassword, bool isZEWeb = false)
        {
            EvroLor.Utils.Data.BL.AppLogManager.Info(string.Format("Direct Login of UserId:'{0}' started...", idPassword.ID), EvroLor.Utils.LogAppModul.ZeitErfassung);
            LoginInfo result = null;

            string returnMessage = String.Empty;

            // isZEWeb goes in as the fifth argument, the position where LoginAdmin passes
            // checkActive.
            if (!this._UM4Manager.AuthenticateUser(idPassword.ID, idPassword.Password, ref returnMessage, false, isZEWeb))
            {
                EvroLor.Utils.Data.BL.AppLogManager.Info(returnMessage, EvroLor.Utils.LogAppModul.ZeitErfassung);
                throw new WrongPasswordException(returnMessage);
            }
            ZEDesktopInstanceManager.NewLogin();
            result = new LoginInfo { Method = LoginMethod.Manual, LoggedUser = LoginDB.GetZeiterfassungUser(this._UM4Manager.LoggedUser) };
            EvroLor.Utils.Data.BL.AppLogManager.Info(string.Format("'{0}' (Id:{1}) is directly logged", result.LoggedUser.FullName, result.LoggedUser.ID), EvroLor.Utils.LogAppModul.ZeitErfassung);

            return result;
        }

        /// <summary>
        /// Parses the string as a Windows security identifier, then asks the manager whether that
        /// SID belongs to a user; both failures surface as UnknownNtsidException.
        /// </summary>
        public LoginInfo LoginWithNTSID(string ntsid, bool isZEWeb = false)
        {
            EvroLor.Utils.Data.BL.AppLogManager.Info("NTSID Login started...", EvroLor.Utils.LogAppModul.ZeitErfassung);

            string returnMessage = String.Empty;

            //check if the given NTSID string is valid.
            System.Security.Principal.SecurityIdentifier sID;
            try
            {
                // Any exception from the SecurityIdentifier constructor, such as a malformed SID
                // string, is caught below and turned into "Invalid NTSID".
                sID = new System.Security.Principal.SecurityIdentifier(ntsid);
            }
            catch
            {
                EvroLor.Utils.Data.BL.AppLogManager.Info("Invalid NTSID", EvroLor.Utils.LogAppModul.ZeitErfassung);
                throw new UnknownNtsidException("Invalid NTSID");
            }

            //check if this NTSID belongs to a user.
            if (!this._UM4Manager.AuthenticateUserOverWinID(sID, ref returnMessage, isZEWeb))
            {
                EvroLor.Utils.Data.BL.AppLogManager.Info(returnMessage, EvroLor.Utils.LogAppModul.ZeitErfassung);
                throw new UnknownNtsidException(returnMessage);
            }

            // Create login info as UCCNode 
            ZEDesktopInstanceManager.NewLogin();
            var info = new LoginInfo
            {
                Method = LoginMethod.WindowsUser,
                LoggedUser = Database.LoginDB.GetZeiterfassungUser(this._UM4Manager.LoggedUser)
            };
            EvroLor.Utils.Data.BL.AppLogManager.Info(string.Format("'{0}' (Id:{1}) with NTSID is logged ", info.LoggedUser.FullName, info.LoggedUser.ID), EvroLor.Utils.LogAppModul.ZeitErfassung);
            return info;
        }

        /// <summary>
        /// Authenticates by ISO card number alone, with no password, and returns a LoginInfo with
        /// the ISOCard method.
        /// </summary>
        public LoginInfo LoginWitISOCard(long isoId, bool isZEWeb = false)
        {
            EvroLor.Utils.Data.BL.AppLogManager.Info("ISO Card Login started...", EvroLor.Utils.LogAppModul.ZeitErfassung);

            string returnMessage = String.Empty;
            if (!this._UM4Manager.AuthenticateISOCard(isoId, ref returnMessage, isZEWeb))
            {
                // Card failures are logged at Important level, while the other login failures in
                // this class log at Info level.
                EvroLor.Utils.Data.BL.AppLogManager.Important(returnMessage, EvroLor.Utils.LogAppModul.ZeitErfassung);
                throw new WrongISOCardException(returnMessage);
            }

            // Create login info as UCCNode 
            ZEDesktopInstanceManager.NewLogin();
            var info = new LoginInfo
            {
                Method = LoginMethod.ISOCard,
                LoggedUser = Database.LoginDB.GetZeiterfassungUser(this._UM4Manager.LoggedUser)
            };
            EvroLor.Utils.Data.BL.AppLogManager.Info(string.Format("'{0}' (Id: {1}) with ISO Card is logged ", info.LoggedUser.FullName, info.LoggedUser.ID), EvroLor.Utils.LogAppModul.ZeitErfassung);
            return info;
        }

        /// <summary>
        /// Returns only users whose employee settings have time tracking switched on and an
        /// activation date already reached. With ZeiterfassungAktiv true and ZeiterfassungAktivSeit
        /// one day after today, the user is left out. A null activation date also leaves the user
        /// out, even when time tracking is active.
        /// </summary>
        public List<User> GetLoginUsers()
        {
            var users = this._UM4Manager.GetLoginUsersLight();

            // Filter users
            var result = new List<User>();
            MitarbeiterEinstellungen mitarbeiterEinstellungen;

            foreach (User user in users)
            {
                // Settings are fetched through the singleton facade, once per user in the list.
                mitarbeiterEinstellungen = SingletonBusinessFacade.Instance.ErmittleMitarbeiterEinstellungen((ulong)user.ID);

                if (mitarbeiterEinstellungen.ZeiterfassungAktiv)
                {
                    if (mitarbeiterEinstellungen.ZeiterfassungAktivSeit != null)
                    {
                        // DateTimeOffset.DateTime is the stored clock time with its offset
                        // dropped, so it is compared as-is with the local DateTime.Now.
                        if (DateTime.Now >= mitarbeiterEinstellungen.ZeiterfassungAktivSeit.Value.DateTime)
                        {
                            result.Add(user);
                        }
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Applies the same activation filter as GetLoginUsers to the database's login users, and
        /// also copies each accepted user's KeineZeitBuchungen flag onto the user object.
        /// </summary>
        public List<EvroLor.Utils.LoginUser> GetLoginUsersForZE()
        {
            var result = new List<EvroLor.Utils.LoginUser>();

            // A cached activation date before 1900, such as a default value with year 1, means
            // time tracking was never activated; the method then returns a new empty list without
            // querying users.
            if (Service.GlobalCache.Instance.zeAktivierung.DateTime.Year < 1900)
                return new List<EvroLor.Utils.LoginUser>(); // Empty

            MitarbeiterEinstellungen mitarbeiterEinstellungen;

            var zeAktivierung = Service.GlobalCache.Instance.zeAktivierung;
            // The global activation date is passed to the user query; the per-user activation
            // check below is still applied on top of it.
            var users = MitarbeiterDB.GetLoginUsersForZE(zeAktivierung.DateTime);

            foreach (EvroLor.Utils.LoginUser user in users)
            {
                mitarbeiterEinstellungen = SingletonBusinessFacade.Instance.ErmittleMitarbeiterEinstellungen((ulong)user.UserId);

                if (mitarbeiterEinstellungen.ZeiterfassungAktiv)
                {
                    if (mitarbeiterEinstellungen.ZeiterfassungAktivSeit != null)
                    {
                        if (DateTime.Now >= mitarbeiterEinstellungen.ZeiterfassungAktivSeit.Value.DateTime)
                        {
                            user.KeineZeitBuchungen = mitarbeiterEinstellungen.KeineZeitBuchungen;
                            result.Add(user);
                        }
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Builds a manager User carrying only the ID, cast from long to ulong, and returns
        /// whatever password the manager reports for it.
        /// </summary>
        public string GetUM4Password(long userID)
        {
            return this._UM4Manager.GetUserPassword(new EvroLor.UserManagement.User() { ID = (ulong)userID });
        }

        public bool SaveISOCardId(long userId, long isoId)
        {
            return this._UM4Manager.SaveISOCardId(userId, isoId);
        }

        #endregion

        #region Time stamps

        /// <summary>
        /// Records a check-in ("Kommen") for the session user. It refuses only while an earlier
        /// check-in is recent, then writes the entry and its action row. Non-master clients also
        /// get a correction request message. It returns the new entry ID, or null when no entry was
        /// created.
        /// </summary>
        public long? SetCheckInTimeStamp(LoginInfo session, DateTimeOffset? timeStamp = null)
        {
            // Use server SQL time if timeStamp is null
            if (timeStamp == null)
                timeStamp = GetCurrentSQLTime();

            // The user status supplies AtWork and the last stamp that the duplicate check-in test
            // below uses.
            UserStatus userStatus = GetCurrentStatus(session);

            if (userStatus.AtWork)
            {
                // A user still marked at work may check in again once the last stamp is older than
                // the maximum work time without breaks. If that maximum is 10 hours, a check-in 3
                // hours after the last stamp throws, while one 11 hours later goes through.
                TimeSpan maxArbeitszeitOhnePausen = Zeiterfassung.Logic.Service.ArbeitstagService.GetMaxArtbeitZeitOhnePausen(session.LoggedUser.ID, DateTimeOffset.Now, null, false);

                // The age is measured from DateTimeOffset.Now, not from the timeStamp argument, so
                // a back-dated timeStamp does not change this test.
                if (DateTimeOffset.Now - userStatus.LastCheck.TimeStamp < maxArbeitszeitOhnePausen)
                {
                    EvroLor.Utils.Data.BL.AppLogManager.Info("Invalid state: at already work", EvroLor.Utils.LogAppModul.ZeitErfassung);
                    throw new TimeTrackingStateException("Invalid state: at already work");
                }
            }

            long? createdID = null;
            // Stamps from a client that is not the master application are stored as pending and
            // need a decision later.
            var isPending = !session.MasterApplication;

            TimeTableEntryRequest request = new TimeTableEntryRequest
            {
                UserID = session.LoggedUser.ID,
                TypeID = TimeTableType.CHECKIN_CHECKOUT_TYPE_VALUE, //Arbeitszeit
                TimeStamp = (DateTimeOffset)timeStamp,
                IsStart = true,
                IsPending = isPending
            };

            createdID = TimeStampDB.InsertPanelTimeStamp(request, NettoZeitKorrekturTyp.Undefined);

            // A null ID means no entry exists; the method returns before writing an action row, a
            // message or a sync update.
            if (createdID == null)
            {
                EvroLor.Utils.Data.BL.AppLogManager.Important("SetCheckInTimeStamp; createdID is null", EvroLor.Utils.LogAppModul.ZeitErfassung);
                return null;
            }

            // Links an audit action to the new entry. Pending stamps get state PendingIn, decider
            // 0 and no decision time, while direct stamps are recorded as Created and decided by
            // the user at the stamp time.
            var actionInsertResult = TimeStampDB.InsertTimeTableAction(new TimeTableAction()
            {
                ActionInitiatedUserID = session.LoggedUser.ID,
                ActionInitiatedTimeStamp = request.TimeStamp,
                ActionType = TimeTableActionTypes.StampCheck,
                ActionState = isPending ? TimeTableActionStates.PendingIn : TimeTableActionStates.Created,
                ActionDecidedUserID = isPending ? 0 : session.LoggedUser.ID,
                ActionDecidedDateTime = isPending ? null : (DateTimeOffset?)request.TimeStamp,
                TimeTableEntryID = (long)createdID,
                OldEntryValue = null,
                NewEntryValue = request.TimeStamp,
                SoftwareTyp = session.SoftwareTyp,
                SourceDeviceName = session.SourceDeviceName,
                SourceIpaddress = session.SourceIpaddress,
                SourceGeretTyp = session.SourceGeretTyp,
                ClientVersion = session.ClientVersion,
                ServerVersion = Service.GlobalCache.Instance.serverVersion,
                Comment = string.Empty
            });

            EvroLor.Utils.Data.BL.AppLogManager.Info("Buchung 'Kommen' von " + session.LoggedUser.FullName + "; Successful", EvroLor.Utils.LogAppModul.ZeitErfassung);
            // Saved status is cleared only after the entry and action were written.
            ClearSavedState(session);
            // Create TimeTableMessage if not master client
            if (isPending)
            {
                // Reads the action back by the ID returned from the insert to build the correction
                // request; the cast assumes that insert returned a value.
                TimeTableAction timeTableAction = this._databaseClient.GetTimeTableActionByID((long)actionInsertResult);
                this.InsertTimeTableMessage(CreateCorrectionRequestMessage(timeTableAction, session.LoggedUser));
            }

            // Signals a TimeTable change for this user so that synchronized clients refresh.
            EvroLor.Utils.Data.BL.SyncManager.UpdateSyncObject(new EvroLor.Utils.SyncObject() { SyncTyp = EvroLor.Utils.SyncTypEnum.TimeTable, UserId = (ulong)session.LoggedUser.ID }, (ulong)session.LoggedUser.ID);
            return createdID;
        }

        /// <summary>
        /// Records a check-out ("Gehen"). The user must be at work with no typed period running and
        /// no project active, and the checks run in that order, so the first failing state decides
        /// the exception message. Writing, pending handling, ClearSavedState and sync follow the
        /// same steps as SetCheckInTimeStamp.
        /// </summary>
        internal long? SetCheckOutTimeStamp(LoginInfo session)
        {
            long? createdID = null;
            var userStatus = GetCurrentStatus(session);

            if (!userStatus.AtWork)
            {
                EvroLor.Utils.Data.BL.AppLogManager.Info("Invalid state: Not at work yet", EvroLor.Utils.LogAppModul.ZeitErfassung);
                throw new TimeTrackingStateException("Invalid state: Not at work yet");
            }
            else if (userStatus.InType != null)
            {
                EvroLor.Utils.Data.BL.AppLogManager.Info("Invalid state: Current time is counted as " + userStatus.InType.Name, EvroLor.Utils.LogAppModul.ZeitErfassung);
                throw new TimeTrackingStateException("Invalid state: Current time is counted as " + userStatus.InType.Name);
            }
            else if (userStatus.IsProjectActive)
            {
                EvroLor.Utils.Data.BL.AppLogManager.Info("Invalid state: Current time is assigned to project \"" + userStatus.RunningProject.Name + "\"", EvroLor.Utils.LogAppModul.ZeitErfassung);
                throw new TimeTrackingStateException("Invalid state: Current time is assigned to project \"" + userStatus.RunningProject.Name + "\"");
            }

            var isPending = !session.MasterApplication;

            DateTimeOffset time;
            // When the last stamp lies in the future, the check-out is placed 100 ms after it so
            // that it follows that stamp. Example: at 16:58 with a last stamp of 17:00, the
            // check-out is 17:00:00.100; otherwise SQL server time is used.
            if (userStatus.LastCheck.TimeStamp > DateTimeOffset.Now)
                time = userStatus.LastCheck.TimeStamp.AddMilliseconds(100); // Due to 'goings' being usually done in the expected finish time or atleast 1 or 2 minutes earlier, ideally, when 'goings' are registered in advance, the earlier time get's counted.
            else
                time = GetCurrentSQLTime();

            TimeTableEntryRequest request = new TimeTableEntryRequest
            {
                UserID = session.LoggedUser.ID,
                TypeID = TimeTableType.CHECKIN_CHECKOUT_TYPE_VALUE, //Arbeitszeit
                TimeStamp = time,
                IsStart = false,
                IsPending = isPending
            };

            createdID = TimeStampDB.InsertPanelTimeStamp(request, NettoZeitKorrekturTyp.Undefined);

            if (createdID == null)
            {
                EvroLor.Utils.Data.BL.AppLogManager.Important("SetCheckOutTimeStamp; createdID is null.", EvroLor.Utils.LogAppModul.ZeitErfassung);
                return null;
            }

            var actionInsertResult = TimeStampDB.InsertTimeTableAction(new TimeTableAction()
            {
                ActionInitiatedUserID = session.LoggedUser.ID,
                ActionInitiatedTimeStamp = request.TimeStamp,
                ActionType = TimeTableActionTypes.StampCheck,
                ActionState = isPending ? TimeTableActionStates.PendingIn : TimeTableActionStates.Created,
                ActionDecidedUserID = isPending ? 0 : session.LoggedUser.ID,
                ActionDecidedDateTime = isPending ? null : (DateTimeOffset?)request.TimeStamp,
                TimeTableEntryID = (long)createdID,
                OldEntryValue = null,
                NewEntryValue = request.TimeStamp,
                SoftwareTyp = session.SoftwareTyp,
                SourceDeviceName = session.SourceDeviceName,
                SourceIpaddress = session.SourceIpaddress,
                SourceGeretTyp = session.SourceGeretTyp,
                ClientVersion = session.ClientVersion,
                ServerVersion = Service.GlobalCache.Instance.serverVersion,
                Comment = string.Empty
            });

            EvroLor.Utils.Data.BL.AppLogManager.Info("Buchung 'Gehen' von " + session.LoggedUser.FullName + "; Successful", EvroLor.Utils.LogAppModul.ZeitErfassung);
            ClearSavedState(session);
            // Create TimeTableMessage if not master client
            if (isPending)
            {
                TimeTableAction timeTableAction = this._databaseClient.GetTimeTableActionByID((long)actionInsertResult);
                this.InsertTimeTableMessage(CreateCorrectionRequestMessage(timeTableAction, session.LoggedUser));
            }

            EvroLor.Utils.Data.BL.SyncManager.UpdateSyncObject(new EvroLor.Utils.SyncObject() { SyncTyp = EvroLor.Utils.SyncTypEnum.TimeTable, UserId = (ulong)session.LoggedUser.ID }, (ulong)session.LoggedUser.ID);
            return createdID;
        }

        /// <summary>
        /// Starts a typed period, such as a break type, for a user who is at work and has no typed
        /// period open; a running project does not block it. The entry is never pending, the action
        /// is always Created and decided by the user, and neither an ID nor a ClearSavedState call
        /// follows.
        /// </summary>
        internal void SetStartTimeStamp(LoginInfo session, TimeTableType timeStampType)
        {
            var userStatus = GetCurrentStatus(session);

            if (!userStatus.AtWork)
            {
                EvroLor.Utils.Data.BL.AppLogManager.Info("Invalid state: Not at work yet", EvroLor.Utils.LogAppModul.ZeitErfassung);
                throw new TimeTrackingStateException("Invalid state: Not at work yet");
            }
            else if (userStatus.InType != null)
            {
                EvroLor.Utils.Data.BL.AppLogManager.Info("Invalid state: Current time is counted as " + userStatus.InType.Name, EvroLor.Utils.LogAppModul.ZeitErfassung);
                throw new TimeTrackingStateException("Invalid state: Current time is counted as " + userStatus.InType.Name);
            }

            // IsPending is not set here, so the request keeps the property's default.
            TimeTableEntryRequest request = new TimeTableEntryRequest
            {
                UserID = session.LoggedUser.ID,
                TypeID = timeStampType.ID,
                TimeStamp = GetCurrentSQLTime(),
                IsStart = true
            };

            // The net-time correction check receives the finished request and the status before
            // anything is inserted.
            NettoZeitKorrektur.CheckStamp_VonOderBisNettoZeit(session, userStatus, request);

            // Mehrere NettoZeitKorrektur sind in einer Sekunde nicht abrufbar
            long? createdID = TimeStampDB.InsertPanelTimeStamp(request, NettoZeitKorrekturTyp.Undefined);

            if (createdID == null)
            {
                EvroLor.Utils.Data.BL.AppLogManager.Important("SetStartTimeStamp; createdID is null.", EvroLor.Utils.LogAppModul.ZeitErfassung);
                return;
            }

            // Unlike check-in and check-out, the action state and decider do not depend on
            // session.MasterApplication.
            var actionInsertResult = TimeStampDB.InsertTimeTableAction(new TimeTableAction()
            {
                ActionInitiatedUserID = session.LoggedUser.ID,
                ActionInitiatedTimeStamp = request.TimeStamp,
                ActionType = TimeTableActionTypes.StampCheck,
                ActionState = TimeTableActionStates.Created,
                ActionDecidedUserID = session.LoggedUser.ID,
                ActionDecidedDateTime = (DateTimeOffset?)request.TimeStamp,
                TimeTableEntryID = (long)createdID,
                OldEntryValue = null,
                NewEntryValue = request.TimeStamp,
                SoftwareTyp = session.SoftwareTyp,
                SourceDeviceName = session.SourceDeviceName,
                SourceIpaddress = session.SourceIpaddress,
                SourceGeretTyp = session.SourceGeretTyp,
                ClientVersion = session.ClientVersion,
                ServerVersion = Service.GlobalCache.Instance.serverVersion,
                Comment = string.Empty
            });

            EvroLor.Utils.Data.BL.SyncManager.UpdateSyncObject(new EvroLor.Utils.SyncObject() { SyncTyp = EvroLor.Utils.SyncTypEnum.TimeTable, UserId = (ulong)session.LoggedUser.ID }, (ulong)session.LoggedUser.ID);
        }

        /// <summary>
        /// Starts a project booking for a customer. The user must be at work, with no typed period
        /// and no other project running. The request time must not fall after the configured net
        /// working time; otherwise it is rejected. After a successful insert, the project and
        /// customer ID are stored as the user's current ones.
        /// </summary>
        public void StartProjectTimeStamp(LoginInfo session, TimeTableType timeStampType, TimeTableProject project, long kundeID)
        {
            var userStatus = GetCurrentStatus(session);

            if (!userStatus.AtWork)
            {
                EvroLor.Utils.Data.BL.AppLogManager.Info("Invalid state: Not at work yet", EvroLor.Utils.LogAppModul.ZeitErfassung);
                throw new TimeTrackingStateException("Invalid state: Not at work yet");
            }
            else if (userStatus.InType != null)
            {
                EvroLor.Utils.Data.BL.AppLogManager.Info("Invalid state: Current time is counted as " + userStatus.InType.Name, EvroLor.Utils.LogAppModul.ZeitErfassung);
                throw new TimeTrackingStateException("Invalid state: Current time is counted as " + userStatus.InType.Name);
            }
            else if (userStatus.IsProjectActive)
            {
                EvroLor.Utils.Data.BL.AppLogManager.Info("Invalid state: Current time is assigned to project \"" + userStatus.RunningProject.Name + "\"", EvroLor.Utils.LogAppModul.ZeitErfassung);
                throw new TimeTrackingStateException("Invalid state: Current time is assigned to project \"" + userStatus.RunningProject.Name + "\"");
            }

            // A null project is stored as ProjectID 0.
            TimeTableEntryRequest request = new TimeTableEntryRequest
            {
                UserID = session.LoggedUser.ID,
                TypeID = timeStampType.ID,
                TimeStamp = GetCurrentSQLTime(),
                IsStart = true,
                ProjectID = project?.ID ?? 0,
                KundeID = kundeID
            };

            // Stays Undefined only until the branch below replaces it with the correction type, or
            // throws.
            var timestampType = NettoZeitKorrekturTyp.Undefined;
            // Wenn request timestamp nicht nach Nettozeit liegt
            if (!NettoZeitKorrektur.IstTimeStampNachNettoZeit(session.LoggedUser, request.TimeStamp))
            {
                // von NettoZeitKorrektur Wert weg schieben
                timestampType = NettoZeitKorrektur.VonNetoZeitKorrektur(session, request.TimeStamp, ref request);
            }
            else
            {
                // Gives the net-time range as a pair of nullable bounds (Key and Value) for the
                // rejection message.
                var nettoZeiten = NettoZeitKorrektur.GetNettoZeit_VonBis(session.LoggedUser, request.TimeStamp);

                // The localized message is used only when both bounds are known; otherwise the
                // fixed German text is used.
                var error = nettoZeiten.Key.HasValue && nettoZeiten.Value.HasValue
                                               ? DataLocalizer.Instance.LocalizeNettoZeitMessage(nettoZeiten.Key.Value, nettoZeiten.Value.Value)
                                               : "Abgelehnt! NettoZeit (bis) ist definiert";

                EvroLor.Utils.Data.BL.AppLogManager.Info(error, EvroLor.Utils.LogAppModul.ZeitErfassung);
                throw new TimeTrackingStateException(error);
            }

            // The entry is inserted with the correction type chosen above rather than always
            // Undefined.
            long? createdID = TimeStampDB.InsertPanelTimeStamp(request, timestampType);

            if (createdID == null)
            {
                EvroLor.Utils.Data.BL.AppLogManager.Important("StartProjectTimeStamp; createdID is null.", EvroLor.Utils.LogAppModul.ZeitErfassung);
                return;
            }

            var actionInsertResult = TimeStampDB.InsertTimeTableAction(new TimeTableAction()
            {
                ActionInitiatedUserID = session.LoggedUser.ID,
                ActionInitiatedTimeStamp = request.TimeStamp,
                ActionType = TimeTableActionTypes.StampCheck,
                ActionState = TimeTableActionStates.Created,
                ActionDecidedUserID = session.LoggedUser.ID,
                ActionDecidedDateTime = (DateTimeOffset?)request.TimeStamp,
                TimeTableEntryID = (long)createdID,
                OldEntryValue = null,
                NewEntryValue = request.TimeStamp,
                SoftwareTyp = session.SoftwareTyp,
                SourceDeviceName = session.SourceDeviceName,
                SourceIpaddress = session.SourceIpaddress,
                SourceGeretTyp = session.SourceGeretTyp,
                ClientVersion = session.ClientVersion,
                ServerVersion = Service.GlobalCache.Instance.serverVersion,
                Comment = string.Empty
            });

            // The running project and customer are recorded only after the entry exists, so a null
            // createdID leaves the user's current project unchanged.
            SetRunningProject(session.LoggedUser, project);
            SetCurrentKundeID(session.LoggedUser, kundeID);

            EvroLor.Utils.Data.BL.SyncManager.UpdateSyncObject(new EvroLor.Utils.SyncObject() { SyncTyp = EvroLor.Utils.SyncTypEnum.TimeTable, UserId = (ulong)session.LoggedUser.ID }, (ulong)session.LoggedUser.ID);
        }

        #endregion

        /// <summary>
        /// Copies the manager of the SingletonBusinessFacade instance, not necessarily this
        /// instance's manager, into SingletoneUM4's shared instance.
        /// </summary>
        public void SetSingletoneUM4()
        {
            SingletoneUM4.Instance.am = SingletonBusinessFacade.Instance.UM4Manager;
        }
        #endregion

        #region Private fields
        /// <summary>
        /// WS Database access component.
        /// </summary>
        protected MsSqlDBClient _databaseClient;

        /// <summary>
        /// UM4 Access Manager
        /// </summary>
        private AbsenceManager _UM4Manager;
        #endregion
    }
}
