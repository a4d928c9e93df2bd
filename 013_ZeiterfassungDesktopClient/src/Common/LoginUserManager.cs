/*
 * Caches the login users from the business facade in a static list and filters them by date and by
 * the logged-in user's rights. Each query loads the cache on first use, and Reset clears it so the
 * next call reloads it. Every query keeps users whose EntryDate is not later than now and whose
 * retirementDate is on or after the given date. On any exception the error is logged and the list
 * built so far is returned.
 */
using EvroLor.Utils;
using EvroLor.Utils.Data.BL;
using Evrolor.Zeiterfassung.Logic;
using System;
using System.Collections.Generic;

namespace Zeiterfassung.DesktopClient.Common
{
    public static class LoginUserManager
    {
        /// <summary>
        /// Null means not loaded; shared by every query method.
        /// </summary>
        private static List<LoginUser> _cacheList;

        public static List<LoginUser> CanViewUserList(DateTime date)
        {
            List<LoginUser> retVal = new List<LoginUser>();
            List<LoginUser> emitList = new List<LoginUser>();
            try
            {
                if (_cacheList == null)
                {
                    SetAllZEMitarbeiter();
                }
                // EntryDate is compared with the current time, not with date. So for a date ten
                // days ahead, a user entering tomorrow is still excluded.
                List<LoginUser> foundEmitList = _cacheList.FindAll(c => c.EntryDate <= DateTime.Now && c.retirementDate >= date);

                foreach (LoginUser item in foundEmitList)
                {
                    // Users with an ID of zero or below are skipped before the permission check is
                    // asked.
                    if (item.UserId > 0 && SingletonBusinessFacade.Instance.LoggedUserMayViewTimeStampsOfUser(
                        item.UserId))
                    {
                        retVal.Add(item);
                    }
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
            }

            return retVal;
        }

        public static List<LoginUser> CabZahlungUserList(DateTime date)
        {
            List<LoginUser> retVal = new List<LoginUser>();
            List<LoginUser> emitList = new List<LoginUser>();
            try
            {
                if (_cacheList == null)
                {
                    SetAllZEMitarbeiter();
                }
                List<LoginUser> foundEmitList = _cacheList.FindAll(c => c.EntryDate <= DateTime.Now && c.retirementDate >= date);

                foreach (LoginUser item in foundEmitList)
                {
                    // The payment permission takes the ID as ulong; the UserId > 0 test above
                    // keeps the cast from turning a negative ID into a huge value.
                    if (item.UserId > 0 && SingletonBusinessFacade.Instance.LoggedUserMayViewUserZahlungs(
                        (ulong)item.UserId))
                    {
                        retVal.Add(item);
                    }
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
            }

            return retVal;
        }

        public static List<LoginUser> CanEditUserList(DateTime date)
        {
            List<LoginUser> retVal = new List<LoginUser>();
            List<LoginUser> emitList = new List<LoginUser>();
            try
            {
                if (_cacheList == null)
                {
                    SetAllZEMitarbeiter();
                }
                List<LoginUser> foundEmitList = _cacheList.FindAll(c => c.EntryDate <= DateTime.Now && c.retirementDate >= date);

                foreach (LoginUser item in foundEmitList)
                {
                    // Same date filter as the other queries, but users are kept only if the
                    // logged-in user may edit their timestamps.
                    if (item.UserId > 0 && SingletonBusinessFacade.Instance.LoggedUserMayEditTimeStampsOfUser(
                        item.UserId))
                    {
                        retVal.Add(item);
                    }
                }
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex);
            }

            return retVal;
        }

        public static List<LoginUser> LoginUserList(DateTime date)
        {
            List<LoginUser> emitList = new List<LoginUser>();
            try
            {
                if (_cacheList == null)
                {
                    SetAllZEMitarbeiter();
                }
                // Unlike the other queries, this one applies no ID or permission filter; only the
                // date rule is used.
                emitList = _cacheList.FindAll(
                    delegate(LoginUser c)
                    {
                        return ((c.EntryDate <= DateTime.Now)
                                && (c.retirementDate >= date));
                    }
                );
            }
            catch (Exception ex)
            {
                AppLogManager.Error(ex, "LoginUserList, Fehler:");
            }
            return emitList;
        }


        public static void SetAllZEMitarbeiter()
        {
            // Replaces the cache with a fresh list from the facade, so later queries see current
            // data.
            _cacheList = SingletonBusinessFacade.Instance.GetLoginUsersForZE();
        }

        public static void Reset()
        {
            // Forces the next query to reload the users from the facade.
            _cacheList = null;
        }
    }
}
