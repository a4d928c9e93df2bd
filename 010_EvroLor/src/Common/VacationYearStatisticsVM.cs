/*
 * Wraps a VacationYearStatistics for display and editing; the constructor copies one year's data
 * from an existing instance. The properties here pass straight through to the base members of the
 * same name, so values written through this wrapper land in the base storage. ExpiredLeaveShow
 * adds the rule that expired leave appears only once the expiry date is reached. IsLockedYear is a
 * flag held only by this class.
 */
using System;
using EvroLor.UserManagement;
using System.Windows;
using System.Windows.Controls;
using EvroLor.AbsenceManagement;

namespace Evrolor.Common
{
    public class VacationYearStatisticsVM : EvroLor.AbsenceManagement.VacationYearStatistics
    {
        /// <summary>
        /// This and the following pass-through properties hide the base members of the same name.
        /// Each getter and setter only calls the base member, adding no checks and no change
        /// notifications.
        /// </summary>
        public bool CarriedLeaveIsModified
        {
            get { return base.CarriedLeaveIsModified; }
            set
            {
                base.CarriedLeaveIsModified = value;
            }
        }
        /// <summary>
        /// Uebertragener Urlaub
        /// </summary>
        public decimal CarriedLeave
        {
            get
            {
                return base.CarriedLeave;
            }
            set
            {
                base.CarriedLeave = value;
            }
        }


        /// <summary>
        /// Verbrauchter Urlaub vor Verfall
        /// </summary>
        public decimal LeavePaidBeforeExpiry
        {
            get { return base.LeavePaidBeforeExpiry; }
            set { base.LeavePaidBeforeExpiry = value; }
        }

        /// <summary>
        /// Jahresurlaub
        /// </summary>
        public decimal AnnualLeave
        {
            get
            { return base.AnnualLeave; }
            set
            {
                base.AnnualLeave = value;
            }
        }

        /// <summary>
        /// Zusatzurlaub
        /// </summary>
        public decimal Zusatzurlaub
        {
            get { return base.Zusatzurlaub; }
            set
            {
                base.Zusatzurlaub = value;
            }
        }

        /// <summary>
        /// Sonderurlaub
        /// </summary>
        public decimal SpecialLeave
        {
            get { return base.SpecialLeave; }
            set
            {
                base.SpecialLeave = value;
            }
        }

        /// <summary>
        /// Bereits verfallener Urlaub, wird erst nach dem Datum der Beantragung angezeigt.
        /// </summary>
        public decimal ExpiredLeaveToShow
        {
            get
            {
                return base.ExpiredLeaveToShow;
            }
            set
            {
                base.ExpiredLeaveToShow = value;
            }
        }

        /// <summary>
        /// Bereits verbrauchter Urlaub
        /// </summary>
        public decimal LeavePaidAfterExpiry
        {
            get { return base.LeavePaidAfterExpiry; }
            set
            {
                base.LeavePaidAfterExpiry = value;
            }
        }

        /// <summary>
        /// Bereits verfallener Urlaub, wird erst nach dem Datum der Beantragung angezeigt.
        /// </summary>
        public decimal ExpiredLeaveShow
        {
            get
            {

                // Compares local time with ExpiryDate. One day before ExpiryDate the result is 0;
                // at or after it, base.ExpiredLeave is returned.
                if (DateTime.Now >= base.ExpiryDate)
                {
                    return base.ExpiredLeave;
                }
                return new decimal(0.00);
            }
        }

        /// <summary>
        /// Not copied by the constructor, so it starts false.
        /// </summary>
        public bool IsLockedYear { get; set; }

        /// <summary>
        /// Copies the listed members one by one; the expiry date is assigned through the field
        /// _expiryDate rather than through a property. Members not listed keep their default
        /// values.
        /// </summary>
        public VacationYearStatisticsVM(EvroLor.AbsenceManagement.VacationYearStatistics item)
        {
            CalculateRequestedEx = item.CalculateRequestedEx;
            CarriedLeaveIsModified = item.CarriedLeaveIsModified;
            CarriedLeaveModificationUserID = item.CarriedLeaveModificationUserID;
            User = item.User;
            YearNumber = item.YearNumber;
            CalculationDate = item.CalculationDate;
            YearStartDate = item.YearStartDate;
            YearEndDate = item.YearEndDate;
            this._expiryDate = item._expiryDate;
            ExpiredLeaveToShow = item.ExpiredLeaveToShow;
            AnnualLeave = item.AnnualLeave;
            Zusatzurlaub = item.Zusatzurlaub;
            SpecialLeave = item.SpecialLeave;
            LeavePaidBeforeExpiry = item.LeavePaidBeforeExpiry;
            LeavePaidAfterExpiry = item.LeavePaidAfterExpiry;
            CarriedLeave = item.CarriedLeave;
            CarriedLeaveCache = item.CarriedLeaveCache;
            SpecialLeaveComment = item.SpecialLeaveComment;
            VacationNote = item.VacationNote;
            UserEntries = item.UserEntries;
        }
    }
}
