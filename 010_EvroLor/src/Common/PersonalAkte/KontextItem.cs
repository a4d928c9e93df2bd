/*
 * Builds checkable contexts per security group and property area and registers them in the shared
 * AllKontext list, where an entry with KontextId 0 acts as parent of the entries with the same
 * group and area. Each constructor sets the context's checked state and fills BerechtigungenValue
 * with one BerechtigungenItem per Berechtigungen value, taken from the loaded BerechtigungenTemp
 * rows. A parent's IsChecked is computed from its children, and setting it pushes the value down
 * to them. Every set notifies the parent and ends in BerechtigungenItem.UpdateBerechtigungenList,
 * so the shared rights list follows each change.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;

namespace Evrolor.Common.PersonalAkte
{
    public class KontextItem : INotifyPropertyChanged
    {
        /// <summary>
        /// This is the stored state of a child context; for a parent outside SicherProperty and
        /// ChangeHistory the getter ignores it.
        /// </summary>
        public bool isChecked;
        /// <summary>
        /// The list is shared by all groups; entries are told apart by SicherGruppeId, Property and
        /// KontextId.
        /// </summary>
        public static List<KontextItem> AllKontext { get; set; } = new List<KontextItem>();
        public event PropertyChangedEventHandler PropertyChanged;

        public List<BerechtigungenItem> BerechtigungenValue { get; set; } = new List<BerechtigungenItem>();

        /// <summary>
        /// Builds the parent entry of an area, with KontextId 0 and the given text.
        /// </summary>
        public KontextItem(int sicherGruppeId, SicherProperty property, string forAllText, List<BerechtigungenTemp> allBerechtigungen)
        {
            SicherGruppeId = sicherGruppeId;
            Property = property;
            KontextId = 0;
            this.Text = forAllText;
            // Registration is skipped when an entry with the same group, area and id already
            // exists; the new object is still built but not listed.
            if (!AllKontext.Any(b => b.SicherGruppeId == sicherGruppeId && b.Property == Property && b.KontextId == KontextId)) AllKontext.Add(this);

            // The getter returns the field for these two areas, so the field is set directly and
            // no children are touched.
            if (Property == SicherProperty.SicherProperty || Property == SicherProperty.ChangeHistory)
            {
                isChecked = true;
            } 
            else
            {
                if (allBerechtigungen.Any(b => b.SicherGruppeId == sicherGruppeId && b.Property == property && b.KontextId == 0))
                {
                    // Through the setter this checks every registered child of the group and area,
                    // while this entry's own field is left unchanged.
                    this.IsChecked = true;
                }
            }

            // gesamt starts false and turns null once any right read so far has a true value; it
            // becomes the Vollzugriff state when Ohne is false.
            bool? gesamt = false;

            // Rights are walked from the highest enum value down, so when Ohne is reached only
            // rights with larger values are in the list. Vollzugriff must be among them, or Find
            // returns null and the assignment throws.
            foreach (Berechtigungen berechtigungen in ((Berechtigungen[])Enum.GetValues(typeof(Berechtigungen))).Select(c => c).ToList().OrderByDescending(d => d).ToList())
            {
                bool tempValue = false;

                // A row for the right itself wins. An Ohne row applies only when no such row
                // exists.
                BerechtigungenTemp temp = allBerechtigungen.Where(b => b.SicherGruppeId == sicherGruppeId && b.Property == property && b.KontextId == 0 && (b.Berechtigung == Berechtigungen.Ohne || b.Berechtigung == berechtigungen))
                    .OrderBy(b => b.Berechtigung == Berechtigungen.Ohne).FirstOrDefault();
                // OrderBy is stable, so among several matching rows of the same kind the first in
                // list order is used; with no row the right stays false.
                if (temp != null)
                {
                    tempValue = temp.Value;
                }

                if (tempValue) gesamt = null;

                BerechtigungenValue.Add(new BerechtigungenItem(berechtigungen, tempValue));
                if (berechtigungen == Berechtigungen.Ohne)
                {
                    // A true Ohne row checks every entry added so far. Otherwise Vollzugriff gets
                    // false if no earlier right was true and null if any was. Example: one true
                    // right above Ohne leaves Vollzugriff partly checked.
                    if (tempValue)
                    {
                        foreach (BerechtigungenItem tempBerechtigung in this.BerechtigungenValue)
                        {
                            tempBerechtigung.isChecked = true;
                        }
                    }
                    else
                    {
                        BerechtigungenValue.Find(b => b.Item == Berechtigungen.Vollzugriff).isChecked = gesamt;
                    }
                }
            }
        }

        /// <summary>
        /// Builds a folder context keyed by FolderId. Rows with KontextId 0 apply to every folder
        /// as well as rows for this folder; for the same right, the row that comes first in the
        /// list wins.
        /// </summary>
        public KontextItem(int sicherGruppeId, Folder folder, List<BerechtigungenTemp> allBerechtigungen)
        {
            SicherGruppeId = sicherGruppeId;
            Property = SicherProperty.Folders;
            KontextId = folder.FolderId;
            this.Text = folder.Name;

            // IsChecked runs before registration here. With a nonzero id the setter stores the
            // field, notifies, refreshes the parent if one exists and rebuilds the shared rights
            // list.
            if (allBerechtigungen.Any(b => b.SicherGruppeId == sicherGruppeId && b.Property == SicherProperty.Folders &&
                                      (b.KontextId == folder.FolderId || b.KontextId == 0)))
            {
                this.IsChecked = true;
            }
            if (!AllKontext.Any(b => b.SicherGruppeId == sicherGruppeId && b.Property == Property && b.KontextId == KontextId)) AllKontext.Add(this);

            bool? gesamt = false;

            foreach (Berechtigungen berechtigungen in ((Berechtigungen[])Enum.GetValues(typeof(Berechtigungen))).Select(c => c).ToList().OrderByDescending(d => d).ToList())
            {
                bool tempValue = false;

                // A row for the right itself wins. An Ohne row applies only when no such row exists.
                BerechtigungenTemp temp = allBerechtigungen.Where(b => b.SicherGruppeId == sicherGruppeId && b.Property == SicherProperty.Folders && (b.KontextId == 0 || b.KontextId == folder.FolderId) && (b.Berechtigung == Berechtigungen.Ohne || b.Berechtigung == berechtigungen))
                    .OrderBy(b => b.Berechtigung == Berechtigungen.Ohne).FirstOrDefault();
                if (temp != null)
                {
                    tempValue = temp.Value;
                }

                if (tempValue) gesamt = null;

                BerechtigungenValue.Add(new BerechtigungenItem(berechtigungen, tempValue));
                if (berechtigungen == Berechtigungen.Ohne)
                {
                    if (tempValue)
                    {
                        foreach (BerechtigungenItem tempBerechtigung in this.BerechtigungenValue)
                        {
                            tempBerechtigung.isChecked = true;
                        }
                    }
                    else
                    {
                        BerechtigungenValue.Find(b => b.Item == Berechtigungen.Vollzugriff).isChecked = gesamt;
                    }
                }
            }
        }

        /// <summary>
        /// Takes the same steps as the folder constructor for the Propertys area, keyed by
        /// PropertyId.
        /// </summary>
        public KontextItem(int sicherGruppeId, Property property, List<BerechtigungenTemp> allBerechtigungen)
        {
            SicherGruppeId = sicherGruppeId;
            Property = SicherProperty.Propertys;
            KontextId = property.PropertyId;
            this.Text = property.Name;

            if (allBerechtigungen.Any(b => b.SicherGruppeId == sicherGruppeId && b.Property == SicherProperty.Propertys &&
                                      (b.KontextId == property.PropertyId || b.KontextId == 0)))
            {
                this.IsChecked = true;
            }

            if (!AllKontext.Any(b => b.SicherGruppeId == sicherGruppeId && b.Property == Property && b.KontextId == KontextId)) AllKontext.Add(this);

            bool? gesamt = false;

            foreach (Berechtigungen berechtigungen in ((Berechtigungen[])Enum.GetValues(typeof(Berechtigungen))).Select(c => c).ToList().OrderByDescending(d => d).ToList())
            {
                bool tempValue = false;
                // A row for the right itself wins. An Ohne row applies only when no such row exists.
                BerechtigungenTemp temp = allBerechtigungen.Where(b => b.SicherGruppeId == sicherGruppeId && b.Property == SicherProperty.Propertys && (b.KontextId == 0 || b.KontextId == property.PropertyId) && (b.Berechtigung == Berechtigungen.Ohne || b.Berechtigung == berechtigungen))
                    .OrderBy(b => b.Berechtigung == Berechtigungen.Ohne).FirstOrDefault();
                if (temp != null)
                {
                    tempValue = temp.Value;
                }

                if (tempValue) gesamt = null;

                BerechtigungenValue.Add(new BerechtigungenItem(berechtigungen, tempValue));
                if (berechtigungen == Berechtigungen.Ohne)
                {
                    if (tempValue)
                    {
                        foreach (BerechtigungenItem tempBerechtigung in this.BerechtigungenValue)
                        {
                            tempBerechtigung.isChecked = true;
                        }
                    }
                    else
                    {
                        BerechtigungenValue.Find(b => b.Item == Berechtigungen.Vollzugriff).isChecked = gesamt;
                    }
                }
            }
        }

        /// <summary>
        /// Takes the same steps as the folder constructor for the DokumentTyps area, keyed by
        /// PropertyWerteId.
        /// </summary>
        public KontextItem(int sicherGruppeId, PropertyWerte werte, List<BerechtigungenTemp> allBerechtigungen)
        {
            SicherGruppeId = sicherGruppeId;
            Property = SicherProperty.DokumentTyps;
            KontextId = werte.PropertyWerteId;
            this.Text = werte.Name;

            if (allBerechtigungen.Any(b => b.SicherGruppeId == sicherGruppeId && b.Property == SicherProperty.DokumentTyps &&
                                      (b.KontextId == werte.PropertyWerteId || b.KontextId == 0)))
            {
                this.IsChecked = true;
            }

            if (!AllKontext.Any(b => b.SicherGruppeId == sicherGruppeId && b.Property == Property && b.KontextId == KontextId)) AllKontext.Add(this);

            bool? gesamt = false;

            foreach (Berechtigungen berechtigungen in ((Berechtigungen[])Enum.GetValues(typeof(Berechtigungen))).Select(c => c).ToList().OrderByDescending(d => d).ToList())
            {
                bool tempValue = false;
                // A row for the right itself wins. An Ohne row applies only when no such row exists.
                BerechtigungenTemp temp = allBerechtigungen.Where(b => b.SicherGruppeId == sicherGruppeId && b.Property == SicherProperty.DokumentTyps && (b.KontextId == 0 || b.KontextId == werte.PropertyWerteId) && (b.Berechtigung == Berechtigungen.Ohne || b.Berechtigung == berechtigungen))
                    .OrderBy(b => b.Berechtigung == Berechtigungen.Ohne).FirstOrDefault();
                if (temp != null)
                {
                    tempValue = temp.Value;
                }

                if (tempValue) gesamt = null;

                BerechtigungenValue.Add(new BerechtigungenItem(berechtigungen, tempValue));
                if (berechtigungen == Berechtigungen.Ohne)
                {
                    if (tempValue)
                    {
                        foreach (BerechtigungenItem tempBerechtigung in this.BerechtigungenValue)
                        {
                            tempBerechtigung.isChecked = true;
                        }
                    }
                    else
                    {
                        BerechtigungenValue.Find(b => b.Item == Berechtigungen.Vollzugriff).isChecked = gesamt;
                    }
                }
            }
        }

        public void NotifyPropertyChanged(string property)
        {
            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs(property));
        }

        public int SicherGruppeId { get; set; }
        public SicherProperty Property { get; set; }
        public int KontextId { get; set; }
        public string Text { get; set; }
        public bool? IsChecked
        {
            get
            {
                //isChecked im Eltern Element wird berechnet
                if (KontextId == 0 && Property != SicherProperty.SicherProperty && Property != SicherProperty.ChangeHistory)
                {
                    // A parent is true when at least one child is checked and none is unchecked,
                    // and null when they are mixed. It is false otherwise, including when it has
                    // no children. Example: three children with two checked give null.
                    if (AllKontext.Any(b => b.KontextId != 0 && b.SicherGruppeId == SicherGruppeId && b.Property == Property && b.isChecked))
                    {
                        if (!AllKontext.Any(b => b.KontextId != 0 && b.SicherGruppeId == SicherGruppeId && b.Property == Property && !b.isChecked))
                        {
                            return true;
                        }
                        return null;
                    }
                    else
                    {
                        if (!AllKontext.Any(b => b.KontextId != 0 && b.SicherGruppeId == SicherGruppeId && b.Property == Property && b.isChecked))
                        {
                            return false;
                        }
                        return null;
                    }
                }
                else
                {
                    return isChecked;
                }
            }
            set
            {
                //isChecked für alle Kinder Elemente wird gesetzt wenn es das Eltern Element ist
                if (KontextId == 0 && value != null)
                {
                    // Each differing child goes through its own setter, so each one stores,
                    // notifies, refreshes the parent and rebuilds the rights list.
                    foreach (KontextItem item in AllKontext)
                    {
                        if (item.SicherGruppeId == SicherGruppeId && item.KontextId != 0 && item.Property == Property)
                        {
                            if (item.IsChecked != value)
                            {
                                item.IsChecked = value;
                                item.NotifyPropertyChanged("IsChecked");
                            }
                        }
                    }
                }
                else
                {
                    // This branch also runs for a parent with a null value, and then it changes
                    // nothing. A null on a child makes the bool cast throw
                    // InvalidOperationException.
                    bool cltest = isChecked;

                    if (cltest != value && KontextId != 0)
                    {
                        isChecked = (bool)value;
                        NotifyPropertyChanged("IsChecked");
                    }
                }

                //Eltern Element muss ebenfalls aktualisiert werden
                if (AllKontext.Any(b => b.KontextId == 0 && b.Property == Property))
                {
                    // The Any check above matches parents of any group, so the group filter here
                    // can still find none; the null check handles that case.
                    KontextItem temp = AllKontext.Find(b => b.SicherGruppeId == SicherGruppeId && b.KontextId == 0 && b.Property == Property);
                    if (temp != null)
                    {
                        temp.NotifyPropertyChanged("IsChecked");
                    }
                }
                // This runs after every set, including the calls made for each child.
                BerechtigungenItem.UpdateBerechtigungenList();
            }
        }
    }
}
