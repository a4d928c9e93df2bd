/*
 * Groups the notification rules of one user into a single row for display. Either constructor
 * copies the user's identity fields, taken from a user directly or from a rule's user.
 * AddNotificationsRuleIntoExistingItem then appends further rules for the same user and skips any
 * rule whose status and type ID are already present. CountRules counts only the rules that have
 * SendMail set, and setting it raises PropertyChanged so that bound views refresh.
 */
using EvroLor.UserManagement;
using EvroLor.Utils;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;

namespace Evrolor.Common
{
    public class ExtendedNotificationRuleVM : INotifyPropertyChanged
    {
        public ulong userID { get; set; }
        public string FirstName { get; set; }
        public string SurName { get; set; }
        /// <summary>
        /// This property has no setter, so the full name is fixed by whichever constructor ran.
        /// </summary>
        public string userFullName { get; }
        public string OrgUnitName { get; set; }
        public string Email { get; set; }
        public Gender UserGender { get; set; }

        private int _countRules ;
        public int CountRules
        {
            get { return _countRules; }
            set {
                _countRules = value;
                NotifyPropertyChanged("CountRules");
            }
        }

        public bool IsEnabled { get; set; } = true;
        public List<ExtendedNotificationRule> notifications = new List<ExtendedNotificationRule>();
        public event PropertyChangedEventHandler PropertyChanged;

        public ExtendedNotificationRuleVM(AbsenceUser user)
        {
            userID = user.ID;
            userFullName = user.UserFullName;
            FirstName = user.FirstName;
            SurName = user.SurName;
            OrgUnitName = user.OrgUnit.Name;
            Email = user.Email;
            UserGender = user.Gender;
            // No handler can be attached while the constructor runs, so this assignment raises no
            // event and only sets the count.
            CountRules = 0;
        }

        public ExtendedNotificationRuleVM(ExtendedNotificationRule rule)
        {
            userID = rule.User.ID;
            userFullName = rule.User.UserFullName;
            FirstName = rule.User.FirstName;
            SurName = rule.User.SurName;
            OrgUnitName = rule.User.OrgUnit.Name;
            Email = rule.User.Email;
            UserGender = rule.User.Gender;
            // If SendMail is false, CountRules keeps its default of 0. The rule is still stored in
            // notifications below, so it takes part in the duplicate check.
            if (rule.SendMail)
            {
                CountRules = 1;
            }

            IsEnabled = rule.IsEnabled;
            notifications.Add(rule);
        }


        /// <summary>
        /// Diese Methode wird verwendet, um einen weiteren E-Mail-Benachrichtigungseintrag unter einem vorhandenen Eintrag 
        /// hinzuzufügen. Regeln mit gleichem Status und gleichem Typ werden nicht doppelt aufgenommen.
        /// Verwirren Sie hier bitte nicht den Namen – es handelt sich um eine Benachrichtigungsregel.
        /// </summary>
        /// <param name="rule"></param>
        public void AddNotificationsRuleIntoExistingItem(ExtendedNotificationRule rule)
        {
            // A rule counts as a duplicate when it has the same Status and Type.ID as one already
            // stored, including the rule from the constructor. For example, a second rule with the
            // same status and type 3 is ignored and the count stays unchanged.
            if(notifications.Any(n => n.Status == rule.Status && n.Type.ID == rule.Type.ID))
            { 
                return;
            }

            if (rule.SendMail)
            {
                CountRules++;
            }
           
            notifications.Add(rule);
        }

        #region Extensions    
        /// <summary>
        /// Löst PropertyChanged für die angegebene Eigenschaft aus
        /// </summary>
        /// <param name="property"></param>
        private void NotifyPropertyChanged(string property)
        {
            // With no subscribers the event field is null, so the event is raised only when a
            // handler exists.
            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs(property));
        }
    }
    #endregion
}
