using System;
using System.ComponentModel;
using System.Windows;
using EvroLor.Utils;
using System.Windows.Controls;
using EvroLor.UserManagement;

namespace Evrolor.Common
{
    /// <summary>
    /// Plain pairing of an org unit, a user and that user's priority within it.
    /// </summary>
    public class UserLevelAssignmentBasic
    {
        public Int32 OrgUnitId { get; set; }
        public ulong UserId { get; set; }
        public Int32 Priority { get; set; }

        public UserLevelAssignmentBasic(Int32 orgUnitId, ulong userId, Int32 priority)
        {
            this.OrgUnitId = orgUnitId;
            this.UserId = userId;
            this.Priority = priority;
        }
    }

    /// <summary>
    /// Klasse zur Aufnahme der Daten, die auf der UserControl "UserControlUserLevels.xaml" angezeigt werden
    /// Es spiegelt den Benutzer mit seiner spezifischen Zuordnung wider.
    /// Erweitert um Eigenschaften zur Kennzeichnung der Sollbemeberschaft und des Aenderungsstatus
    /// </summary>
    public class UserLevelAssignmentVM : INotifyPropertyChanged
    {
        /// <summary>
        /// Der Benutzer
        /// </summary>
        public AbsenceUser User { get; }

        /// <summary>
        /// aktuelle, tatsaechliche Abteilung
        /// </summary>
        public string ZugewiesenAbteilungName { get; } = "";
        /// <summary>
        /// -1 and "" mean no department; the single-argument constructor keeps them.
        /// </summary>
        public int ZugewiesenAbteilungId { get; }= -1;


        /// <summary>
        /// Benutzer ohne Zuordnung, neuer
        /// </summary>
        /// <param name="usr"></param>
        public UserLevelAssignmentVM(AbsenceUser usr)
        {
            // A user with no department yet, so ZugewiesenAbteilungId stays -1.
            this.User = usr;
        }
        /// <summary>
        /// Zuordnung zur Abteilung (Sollmitgliedschaft)
        /// </summary>
        /// <param name="usr"></param>
        /// <param name="orgUnit"></param>
        public UserLevelAssignmentVM(AbsenceUser usr, OrganisationalUnit orgUnit)
        {
            this.User = usr;
            ZugewiesenAbteilungId = orgUnit.ID;
            ZugewiesenAbteilungName = orgUnit.Name;
        }
        /// <summary>
        /// Bereits vorhandene Beziehung von Abteilung zu Benutzer
        /// (wichtig auch fuer anzuzeigende Wirkmitgliedschaften ueber die Abteilungshierarchie hinweg)
        /// </summary>
        /// <param name="usr"></param>
        /// <param name="orgUnitId"></param>
        /// <param name="orgUnitName"></param>
        public UserLevelAssignmentVM(AbsenceUser usr, int orgUnitId, string orgUnitName, int unitId)
        {
            this.User = usr;

            // Inherited when the listed unit differs from the unit being viewed. For example,
            // orgUnitId 5 shown while viewing unitId 2 is inherited; 5 and 5 is direct.
            if (unitId == orgUnitId)
            {
                this._isInherited = false;
            }
            else
            {
                this._isInherited = true;
            }
            ZugewiesenAbteilungId = orgUnitId;
            ZugewiesenAbteilungName = orgUnitName;
        }

        private bool _isInherited = false;
        /// <summary>
        /// Bezug der Abteilung zum Benutzer wird ueberschrieben oder weitergereicht
        /// </summary>
        public bool IsInherited
        {
            get { return _isInherited; }
        }

        /// <summary>
        /// The priority of User. Assigning an
        /// unchanged value neither marks the row changed nor raises the event. IsChanged is set
        /// before the notification, so handlers already see it.
        /// </summary>
        public Int32 Priority
        {
            get { return User.Priority; }
            set 
            {
                if (User.Priority != value)
                {
                    User.Priority = value;
                    IsChanged = true;
                    NotifyPropertyChanged("Priority");
                }
            }
        }

        /// <summary>
        /// Within this class only the Priority setter sets it; callers clear it after saving.
        /// </summary>
        private bool isChanged = false;
        /// <summary>
        /// Kennzeichen zum Changestatus. Interne Eigenschaft setzt das Aenderungssignal, dass Benutzer abzubilden ist
        /// </summary>
        public bool IsChanged { get { return isChanged; } set { isChanged = value; } }


        public event PropertyChangedEventHandler PropertyChanged;
        private void NotifyPropertyChanged(String property)
        {
            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs(property));
        }

    }
}
