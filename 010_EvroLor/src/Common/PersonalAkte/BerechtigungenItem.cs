/*
 * Models one access right as a checkbox row and keeps a shared static list of such rows in step
 * with the contexts in KontextItem.AllKontext. Setting IsChecked writes the choice into the
 * checked or partly checked contexts of the selected group and property and recomputes each one's
 * Vollzugriff entry. It then calls UpdateBerechtigungenList, which rebuilds the shared rows from
 * those contexts and raises change notifications. Both paths need
 * SicherGruppe.userSicherGruppeSelected and SicherPropertyItem.sicherPropertySelected to be set;
 * without them the setter does nothing and UpdateBerechtigungenList resets every row to unchecked.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;

namespace Evrolor.Common.PersonalAkte
{
    public class BerechtigungenItem : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// UpdateBerechtigungenList overwrites each row's own isChecked on every refresh.
        /// </summary>
        public static List<BerechtigungenItem> BerechtigungenList { get; set; } = new List<BerechtigungenItem>();
        /// <summary>
        /// Text reads this map, so a right without an entry throws KeyNotFoundException.
        /// </summary>
        public static Dictionary<Berechtigungen, string> BerechtigungenText = new Dictionary<Berechtigungen, string>();
        public bool IsCorrupted { get; set; }
        /// <summary>
        /// The code here and in KontextItem writes this field directly; going through IsChecked
        /// instead would run the setter's propagation again.
        /// </summary>
        public bool? isChecked = false;

        public BerechtigungenItem(Berechtigungen item, bool isChecked)
        {
            this.Item = item;
            this.isChecked = isChecked;
        }

        public BerechtigungenItem(Berechtigungen item, bool isChecked, string sqlGuid)
        {
            // A guid mismatch marks the item corrupted and forces it unchecked, whatever flag was
            // passed.
            this.IsCorrupted = sqlGuid != this.GetGuid();

            this.Item = item;
            if (this.IsCorrupted)
            {
                this.isChecked = false;
            }
            else
            {
                this.isChecked = isChecked;
            }
        }

        public Berechtigungen Item { get; set; }

        public string Text
        {
            get
            {
                return BerechtigungenText[Item];
            }
        }

        public bool? IsChecked
        {
            get
            {
                return isChecked;
            }
            set
            {
                // Without a selected group and property the value is dropped. The setter does not
                // store the value on this item itself; a shared row gets its state back from
                // UpdateBerechtigungenList.
                if (SicherGruppe.userSicherGruppeSelected == null || SicherPropertyItem.sicherPropertySelected == null) return;

                foreach (KontextItem item in KontextItem.AllKontext.Where(k => k.SicherGruppeId == SicherGruppe.userSicherGruppeSelected.SicherGruppeId &&
                                                                          k.Property == SicherPropertyItem.sicherPropertySelected.Item).ToList())
                {
                    // Unchecked contexts are skipped; checked and partly checked (null) ones both
                    // take the change.
                    if (item.IsChecked != false)
                    {
                        foreach (BerechtigungenItem tempBer in item.BerechtigungenValue)
                        {
                            // Choosing Ohne applies the value to every right of the context except
                            // Ohne; any other right touches only its matching entry. A null value
                            // changes nothing.
                            if (tempBer.Item != Berechtigungen.Ohne && (this.Item == Berechtigungen.Ohne || this.Item == tempBer.Item))
                            {
                                if (value == true) tempBer.isChecked = true;
                                else if (value == false) tempBer.isChecked = false;
                            }
                        }
                        // gesamt ends true only when value is true and every non-Ohne entry is
                        // true. It ends false only when value is false and every such entry is
                        // false, and null otherwise. Example: value true with one entry still
                        // false gives null.
                        bool? gesamt = value;
                        foreach (BerechtigungenItem tempBer in item.BerechtigungenValue)
                        {
                            if (tempBer.Item != Berechtigungen.Ohne)
                            {
                                if (tempBer.isChecked == true && gesamt != true)
                                {
                                    if (gesamt == false) gesamt = null;
                                    else gesamt = null;
                                }
                                else if (tempBer.isChecked == false && gesamt == true)
                                {
                                    gesamt = null;
                                }
                                else if (tempBer.isChecked == false && gesamt == null)
                                {
                                    gesamt = null;
                                }
                            }
                        }

                        // The summary goes into the Vollzugriff entry, which was itself part of
                        // the check above.
                        if (item.BerechtigungenValue.Any(b => b.Item == Berechtigungen.Vollzugriff))
                        {
                            item.BerechtigungenValue.Find(b => b.Item == Berechtigungen.Vollzugriff).isChecked = gesamt;
                        }
                    }
                }

                UpdateBerechtigungenList();
            }
        }

        /// <summary>
        /// Every row is reset to false, then merged over the selected group's contexts for the
        /// selected property whose isChecked field is true.
        /// </summary>
        public static void UpdateBerechtigungenList()
        {
            bool first = true;

            foreach (BerechtigungenItem item in BerechtigungenList)
            {
                item.isChecked = false;
            }
            if (SicherGruppe.userSicherGruppeSelected == null || SicherPropertyItem.sicherPropertySelected == null)
            {
                foreach (BerechtigungenItem item in BerechtigungenList)
                {
                    item.NotifyPropertyChanged("IsChecked");
                }
                return;
            }

            foreach (KontextItem item in KontextItem.AllKontext.Where(k => k.SicherGruppeId == SicherGruppe.userSicherGruppeSelected.SicherGruppeId &&
                                                                      k.Property == SicherPropertyItem.sicherPropertySelected.Item).ToList())
            {
                // This reads the field, not IsChecked, so a parent context counts only by its own
                // stored flag and not by its computed child state.
                if (item.isChecked == true)
                {
                    foreach (BerechtigungenItem berechtigunge in BerechtigungenList)
                    {
                        BerechtigungenItem berechtigungenItem = item.BerechtigungenValue.Find(b => b.Item == berechtigunge.Item);
                        // A right missing from the context falls back to its Vollzugriff entry,
                        // and to false when that is missing too.
                        if (berechtigungenItem == null) berechtigungenItem = item.BerechtigungenValue.Find(b => b.Item == Berechtigungen.Vollzugriff);
                        bool? tempBool = false;
                        if (berechtigungenItem != null) tempBool = berechtigungenItem.IsChecked;

                        // The first checked context copies its values, and later ones can only
                        // turn true into false. A null from the first context stays null, because
                        // no branch matches it. Example: two contexts with true and false for a
                        // right give false.
                        if (first == true)
                        {
                            berechtigunge.isChecked = tempBool;
                        }
                        else
                        {
                            if (berechtigunge.isChecked == true)
                            {
                                if (tempBool == true)
                                {
                                    continue;
                                }
                                else if (tempBool == false)
                                {
                                    berechtigunge.isChecked = false;
                                }
                                else
                                {
                                    berechtigunge.isChecked = false;
                                }
                            }
                            else if (berechtigunge.isChecked == false)
                            {
                                if (tempBool == true)
                                {
                                    berechtigunge.isChecked = false;
                                }
                                else if (tempBool == false)
                                {
                                    continue;
                                }
                                else
                                {
                                    berechtigunge.isChecked = false;
                                }
                            }
                        }
                    }
                    first = false;
                }
            }

            foreach (BerechtigungenItem item in BerechtigungenList)
            {
                item.NotifyPropertyChanged("IsChecked");
            }
        }

        public void NotifyPropertyChanged(string property)
        {
            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs(property));
        }

        public string GetGuid()
        {
            return "";
        }
    }
}
