/*
 * View model for one node of a WPF tree of organisational units and users with tri-state check
 * boxes. Each node is either an OrgUnit or a User (TypeNode, fixed by the constructor); children
 * live in vmOrgUnits and each child knows its Parent. In hierarchical mode, setting isChecked
 * pushes the value down through ClickToDo and recomputes parents as true, false or null (mixed).
 * The static AllOrgUnitVM list, filled by FillAllOrgUnitVMList or FillAllUnits, is shared by every
 * instance: checking a user checks every listed node with the same UserID. The static
 * AllEventsIsOff flag mutes the custom events during such cascades.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Windows;
using System.Windows.Controls.Primitives;
using System.Windows.Media;
using Evrolor.Zeiterfassung.Data;
using EvroLor.UserManagement;
using Gender = Evrolor.Zeiterfassung.Gender;
using EvroLor.Utils;
using EvroLor.Common.Core;
using System.Windows.Media.Animation;
using System.Windows.Controls;
using System.ComponentModel;

namespace EvroLor.Common
{
    /// <summary>
    /// Also implements IComparer, so any node instance can serve as the comparer when sorting
    /// sibling nodes by UnitName.
    /// </summary>
    public class OrgUnitVM : INotifyPropertyChanged, IComparer<OrgUnitVM>
    {
        /// <summary>
        /// Colours copied from the source unit's BackColor/ForeColor; User nodes leave them at
        /// their default value.
        /// </summary>
        private Color _background;
        private Color _foreColor;
        /// <summary>
        /// Set on every write to isChecked, even an unchanged one, and on each change of
        /// IsExpanded; GetTreeViewState reads it and then clears it.
        /// </summary>
        public bool IsStatusChanged { get; set; } = false;
        public string ItemToolTip { get; set; }
        public override string ToString()
        {
            return String.Format("UnitName:{0} userID:{1}", this._unitName, this._userID);
        }
        public Color Background { get { return _background; } set { _background = value; } }
        public Color ForeColor { get { return _foreColor; } set { _foreColor = value; } }
        #region INotifyPropertyChanged Members
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// The optional node becomes the event sender and defaults to this; the cascade passes the
        /// node it changed.
        /// </summary>
        private void NotifyPropertyChanged(String property, OrgUnitVM node = null)
        {
            if (node == null)
                node = this;

            if (PropertyChanged != null)
                PropertyChanged(node, new PropertyChangedEventArgs(property));

        }

        #endregion

        #region Persistence Members
        /// <summary>
        /// These three events are raised only through the Event* helpers below, which return early
        /// while AllEventsIsOff is set.
        /// </summary>
        public event System.Windows.Controls.SelectionChangedEventHandler IsCheckedChanged;
        public event System.Windows.Controls.SelectionChangedEventHandler HierarchicalCheckIsFinished;
        public event System.Windows.Controls.SelectionChangedEventHandler SelectedChanged;
        /// <summary>
        /// Set together with each call to EventCheckedUnitChanged for an OrgUnit whose check leaves
        /// a definite true/false value; this class never resets it.
        /// </summary>
        public bool FlexGridChangedInLastStep { get; set; }

        private Visibility _visibility;

        public Visibility Visibility
        {
            get { return _visibility; }
            set
            {
                _visibility = value;
                // The notification names the derived string property IsVisibility, not Visibility
                // itself.
                this.NotifyPropertyChanged("IsVisibility");
            }
        }

        public string IsVisibility
        {
            get
            {
                // Any value other than Collapsed, Hidden included, reports "Visible".
                if (_visibility == Visibility.Collapsed)
                    return "Collapsed";
                else
                    return "Visible";
            }
        }

        private OrgUnitVM _parent;
        public OrgUnitVM Parent
        {
            get { return _parent; }
        }

        private NodeType _type;
        public NodeType TypeNode
        {
            get { return this._type; }
        }

        private string _fullName;
        public string FullName
        {
            get { return this._fullName; }
        }

        private Gender _gender;
        public Gender Gender
        {
            get { return this._gender; }
        }


        /// <summary>
        /// UserID stays 0 on OrgUnit nodes and UnitID stays 0 on User nodes (group nodes use -2),
        /// which is why every search also tests TypeNode.
        /// </summary>
        private ulong _userID;
        public ulong UserID
        {
            get { return this._userID; }
        }

        private string _personnelNumber;
        public string PersonnelNumber
        {
            get { return _personnelNumber; }
        }

        private int _unitID;
        public int UnitID
        {
            get { return this._unitID; }
        }

        private string _unitName;
        public string UnitName
        {
            get { return this._unitName; }
            set
            {
                if (value != this._unitName)
                {
                    this._unitName = value;
                    NotifyPropertyChanged("UnitName");
                }
            }
        }

        private string _eMail;
        public string EMail
        {
            get { return this._eMail; }
        }
        #endregion Persistence Members

        //den neuen Wert merken
        private bool isSelected;

        private bool _isExpanded;

        public DateListCollection Datelists { get; set; } = new DateListCollection();
        /// <summary>
        /// Steers ClickToDo: Null propagates both down and up, UnterKlickNode only down,
        /// UeberKlickNode only up, KlickNode in neither direction.
        /// </summary>
        public ClickStatusEnum ClickStatus { get; set; } = ClickStatusEnum.Null;
        public bool IsEnabled
        {
            get; set;
        }

        /// <summary>
        /// Mode switch: Hierarchisch cascades checks and raises HierarchicalCheckIsFinished,
        /// Einzeln instead raises IsCheckedChanged for each changed node.
        /// </summary>
        private EnumAbtAuswahlHierarchisch abtAuswahlHierarchisch { get; set; }
        public EnumAbtAuswahlHierarchisch AbtAuswahlHierarchisch
        {
            get { return abtAuswahlHierarchisch; }
            set
            {
                if (this.abtAuswahlHierarchisch != value)
                {
                    this.abtAuswahlHierarchisch = value;
                    // Single mode has no mixed state, so a null check is reset to false through
                    // the isChecked setter, which notifies and sets IsStatusChanged.
                    if (this.isChecked == null && this.abtAuswahlHierarchisch == EnumAbtAuswahlHierarchisch.Einzeln)
                        this.isChecked = false;
                }
            }
        }
        public Brush ItemBackground { get; set; } = Brushes.Transparent;


        public bool IsSelected
        {
            get { return isSelected; }
            set
            {
                if (isSelected != value)
                {
                    isSelected = value;
                    NotifyPropertyChanged("IsSelected");
                    // SelectedChanged fires on selection only, not on deselection.
                    if (value == true)
                        EventSelectedChanged();
                }
            }
        }


        /// <summary>
        /// Tri-state value: true, false, or null meaning the enabled children disagree.
        /// </summary>
        private bool? _isChecked = false;
        public bool? isChecked
        {
            get
            {
                return this._isChecked;
            }
            set
            {
                this.IsStatusChanged = true;
                // User node: the value is applied to every node in AllOrgUnitVM with this UserID,
                // so all copies of one user under different units stay in step. If this node is
                // not in AllOrgUnitVM, not even this node itself changes.
                if (this.TypeNode == NodeType.User)
                {
                    var hasChanged = false;
                    // The flag is static and stays true through the loop and the refresh below.
                    // Every event call there, the cascade included, returns without raising; only
                    // PropertyChanged still fires. It is cleared before HierarchicalCheckIsFinished.
                    OrgUnitVM.AllEventsIsOff = true;
                    foreach (OrgUnitVM item in AllOrgUnitVM)
                    {
                        if (item.UserID == this.UserID)
                        {
                            if (item._isChecked != value)
                            {
                                // While the copy is marked KlickNode, ClickToDo neither pushes
                                // down nor up from it; its previous status is restored right
                                // after, and the parents are rebuilt below by IsCheckedRefresh.
                                var clickStatusAlt = item.ClickStatus;
                                item.ClickStatus = ClickStatusEnum.KlickNode;
                                item._isChecked = value;
                                item.NotifyPropertyChanged("isChecked", item);
                                hasChanged = true;
                                if (this.abtAuswahlHierarchisch == EnumAbtAuswahlHierarchisch.Hierarchisch)
                                    ClickToDo(item, value);
                                item.ClickStatus = clickStatusAlt;
                                EventCheckedUnitChanged(item);
                            }
                        }
                    }
                    if (hasChanged == true && this.abtAuswahlHierarchisch == EnumAbtAuswahlHierarchisch.Hierarchisch)
                    {
                        // Only the tree that contains this node is recomputed, starting from its
                        // root.
                        GetRootOrgUnitVM(this).IsCheckedRefresh();
                        OrgUnitVM.AllEventsIsOff = false;
                        EventHierarchicalCheckIsFinished();
                    }



                    // Cleared again on every path, including single mode and the case where no
                    // copy changed.
                    OrgUnitVM.AllEventsIsOff = false;
                    return;
                }
                if (this.TypeNode == NodeType.OrgUnit)
                {
                    // Setting null (mixed): from false it only notifies; from true it also raises
                    // IsCheckedChanged and sets FlexGridChangedInLastStep. If the value is already
                    // null, nothing changes here.
                    if (value == null)
                    {
                        if (this._isChecked == false)
                        {
                            this._isChecked = value;
                            NotifyPropertyChanged("isChecked");
                        }
                        else if (this._isChecked == true)
                        {
                            this._isChecked = (value);
                            NotifyPropertyChanged("isChecked");
                            EventCheckedUnitChanged(this);
                            this.FlexGridChangedInLastStep = true;
                        }
                    }
                    else if (value != this._isChecked)
                    {
                        // Leaving the mixed state only notifies; a switch between true and false
                        // also raises IsCheckedChanged and sets the flag.
                        if (this.isChecked == null)
                        {
                            this._isChecked = value;
                            NotifyPropertyChanged("isChecked");
                        }
                        else
                        {
                            this._isChecked = value;
                            NotifyPropertyChanged("isChecked");
                            EventCheckedUnitChanged(this);
                            this.FlexGridChangedInLastStep = true;
                        }

                    }
                    // Runs even when the value did not change, so setting the same value again
                    // still propagates according to ClickStatus. In this branch only a node
                    // without a Parent raises HierarchicalCheckIsFinished.
                    if (this.abtAuswahlHierarchisch == EnumAbtAuswahlHierarchisch.Hierarchisch)
                    {
                        ClickToDo(this, value);
                        if (this.Parent == null)
                            EventHierarchicalCheckIsFinished();
                    }
                }
            }
        }

        /// <summary>
        /// Propagates a check from nodeVM. Downwards, each child whose value differs is set:
        /// OrgUnit children through their setter, so the step repeats further down; enabled User
        /// children directly, never to null and without updating their other copies. Upwards, the
        /// parent gets nodeVM's current isChecked (not value) if every enabled sibling holds that
        /// same non-null value, otherwise null.
        /// </summary>
        private void ClickToDo(OrgUnitVM nodeVM, bool? value)
        {
            //alle Kidis Prüfen und falls diese bereits korrekt gesetzt sind, Ignorieren
            if (nodeVM.ClickStatus == ClickStatusEnum.UnterKlickNode || nodeVM.ClickStatus == ClickStatusEnum.Null)
                foreach (OrgUnitVM child in nodeVM.vmOrgUnits)
                {
                    if (child.isChecked != value)
                        if (child.TypeNode == NodeType.OrgUnit)
                            child.isChecked = value;
                        else if (child.TypeNode == NodeType.User && child.IsEnabled && value != null)
                        {
                            child._isChecked = value;
                            child.NotifyPropertyChanged("isChecked");
                        }
                }
            //IF ANDER SEITIG (YES)
            if (nodeVM.ClickStatus == ClickStatusEnum.UeberKlickNode || nodeVM.ClickStatus == ClickStatusEnum.Null)
                if (nodeVM.Parent != null)
                {
                    var nodeValue = nodeVM.isChecked;
                    // Example: siblings A=true, B=true and C disabled and false, with nodeVM=A: C
                    // is skipped and no mismatch is found, so the parent becomes true. If B were
                    // false, the parent would become null. A null nodeValue always gives null
                    // unless every sibling is disabled.
                    bool foundNotEqual = false;
                    foreach (OrgUnitVM child in nodeVM.Parent.vmOrgUnits)
                    {
                        //alle Kidis Prüfen und falls diese bereits korrekt gesetzt sind, Ignorieren
                        if (!child.IsEnabled || (child.isChecked == nodeValue && child.isChecked != null))
                            continue;
                        else
                        {
                            //hat keine Gleichheit
                            foundNotEqual = true;
                            break;
                        }
                    }
                    if (foundNotEqual)
                        nodeVM.Parent.isChecked = null;
                    else
                        nodeVM.Parent.isChecked = nodeValue;
                }
        }
        public bool IsExpanded
        {
            get
            {
                return this._isExpanded;
            }
            set
            {
                if (value != this._isExpanded)
                {
                    this._isExpanded = value;
                    NotifyPropertyChanged("IsExpanded");
                    // Expanding or collapsing also marks the node for GetTreeViewState.
                    IsStatusChanged = true;
                }
            }
        }

        //Checkbox-Visible
        private bool checkBoxIsVisibility = true;
        public bool CheckBoxIsVisibility
        {
            get
            {
                return this.checkBoxIsVisibility;
            }
            set
            {
                if (this.checkBoxIsVisibility != value)
                {
                    this.checkBoxIsVisibility = value;
                    NotifyPropertyChanged("CheckBoxIsVisibility");
                }
            }
        }

        /// <summary>
        /// Children of this node. Only the group constructor and FillUsers add nodes here; the
        /// other constructors set Parent but leave adding the node to the caller.
        /// </summary>
        public ObservableCollection<OrgUnitVM> vmOrgUnits { get; set; } = new ObservableCollection<OrgUnitVM>();
        public bool? isChecked2 { get; set; } = false;

        /// <summary>
        /// Mutes IsCheckedChanged, HierarchicalCheckIsFinished and SelectedChanged for every
        /// instance; PropertyChanged is not affected.
        /// </summary>
        private static bool AllEventsIsOff = false;
        /// <summary>
        /// Registry used for syncing user copies and by GetAllChecked*; the Fill methods only
        /// append to it and nothing in this class clears it.
        /// </summary>
        public static List<OrgUnitVM> AllOrgUnitVM { get; set; } = new List<OrgUnitVM>();

        #region Construct
        /// <summary>
        /// The node does not add itself to parent.vmOrgUnits; colours are copied channel by channel
        /// from the source unit.
        /// </summary>
        public OrgUnitVM(EvroLor.UserManagement.OrganisationalUnit child, OrgUnitVM parent)
        {
            this._unitID = child.ID;
            this._unitName = child.Name;
            this._parent = parent;
            this._type = NodeType.OrgUnit;
            this.IsEnabled = true;
            this._visibility = Visibility.Visible;
            this._isChecked = false;
            Color c = Color.FromArgb(child.BackColor.A, child.BackColor.R, child.BackColor.G, child.BackColor.B);
            this._background = c;
            c = Color.FromArgb(child.ForeColor.A, child.ForeColor.R, child.ForeColor.G, child.ForeColor.B);
            this._foreColor = c;
        }
        /// <summary>
        /// UnitID and UnitName are left unset, so name searches skip user nodes because their
        /// UnitName is null.
        /// </summary>
        public OrgUnitVM(Mitarbeiter user, OrgUnitVM parent)
        {
            this._userID = user.ID;
            this._parent = parent;
            this._personnelNumber = user.PersonnelNumber;
            this._type = NodeType.User;
            this._fullName = user.FullNameView;
            this._eMail = user.Email;
            this._gender = user.Gender;
            this.IsEnabled = true;
            this._visibility = Visibility.Visible;
            this._isChecked = false;
        }
        // Aufbereitung von Stundenübersicht
        public OrgUnitVM(Evrolor.Common.Core.Gruppe gruppe, ObservableCollection<Evrolor.Common.Core.GruppenMitarbeiter> userList, OrgUnitVM parent, DateTime von, DateTime bis)
        {
            // Every group node gets the same UnitID of -2.
            this._unitID = -2;
            this._unitName = gruppe.Bezeichnung;
            this._parent = parent;
            this._type = NodeType.OrgUnit;
            this.IsEnabled = true;
            this._visibility = Visibility.Visible;
            this._isChecked = false;
            checkBoxIsVisibility = false;

            this._background = Colors.White;
            this._foreColor = Colors.Black;

            foreach (Evrolor.Common.Core.GruppenMitarbeiter user in userList)
            {
                // A member is included only if valid for the whole range: GueltigVon on or before
                // von, and GueltigBis either open (null) or on or after bis. A member who starts
                // after von or ends before bis is left out, even if valid for most of the range.
                if (user.GueltigVon <= von)
                {
                    if (user.GueltigBis == null || user.GueltigBis.Value >= bis)
                    {
                        OrgUnitVM unit = new OrgUnitVM(user, this);
                        this.vmOrgUnits.Add(unit);
                    }
                }
            }
            // Unlike the other constructors, this one adds itself to parent, so parent must not be
            // null.
            parent.vmOrgUnits.Add(this);
        }

        #endregion Construct


        #region Event Methodes

        /// <summary>
        /// Raised only with the mute off and in single (Einzeln) mode, checked on this node's own
        /// mode; the sender is the changed unit and the arguments are null.
        /// </summary>
        private void EventCheckedUnitChanged(OrgUnitVM unit)
        {
            if (OrgUnitVM.AllEventsIsOff)
                return;
            if (this.abtAuswahlHierarchisch != EnumAbtAuswahlHierarchisch.Einzeln)
                return;
            if (this.IsCheckedChanged != null)
                this.IsCheckedChanged(unit, null);
        }
        private void EventHierarchicalCheckIsFinished()
        {
            if (OrgUnitVM.AllEventsIsOff)
                return;
            // The mode test uses this node's own setting, not the setting of the node that started
            // the cascade.
            if (this.abtAuswahlHierarchisch != EnumAbtAuswahlHierarchisch.Hierarchisch)
                return;
            if (this.HierarchicalCheckIsFinished != null)
                this.HierarchicalCheckIsFinished(this, null);
        }
        private void EventSelectedChanged()
        {
            if (OrgUnitVM.AllEventsIsOff)
                return;
            if (this.SelectedChanged != null)
                this.SelectedChanged(this, null);
        }

        #endregion Event Methodes

        #region Methodes
        /// <summary>
        /// Depth-first, pre-order search of orgUnits' descendants (orgUnits itself excluded) for an
        /// OrgUnit node with that id; returns the first hit or null, and uses no instance state.
        /// </summary>
        public OrgUnitVM RekursivFindOrganisationalUnit(int id, OrgUnitVM orgUnits)
        {
            OrgUnitVM result = null;

            foreach (OrgUnitVM orgUnitVM in orgUnits.vmOrgUnits)
            {
                if (orgUnitVM.UnitID == id && orgUnitVM.TypeNode == NodeType.OrgUnit)
                {
                    result = orgUnitVM;
                    return result;
                }
                else if (orgUnitVM.vmOrgUnits.Count > 0)
                {
                    result = RekursivFindOrganisationalUnit(id, orgUnitVM);
                    if (result != null)
                        return result;
                }
            }

            return result;
        }

        /// <summary>
        /// Returns this as soon as its UnitID equals id, without checking TypeNode; for example,
        /// FindOrganisationalUnit(0) on a User node returns that user.
        /// </summary>
        public OrgUnitVM FindOrganisationalUnit(int id)
        {
            OrgUnitVM result = null;
            if (id != this.UnitID)
            {
                foreach (OrgUnitVM orgUnitVM in vmOrgUnits)
                {
                    if (orgUnitVM.UnitID == id && orgUnitVM.TypeNode == NodeType.OrgUnit)
                    {
                        result = orgUnitVM;
                        return result;
                    }
                    else if (orgUnitVM.vmOrgUnits.Count > 0)
                    {
                        result = RekursivFindOrganisationalUnit(id, orgUnitVM);
                        if (result != null)
                            return result;
                    }

                }
            }
            else
            {
                result = this;
            }
            return result;
        }
        /// <summary>
        /// Same pre-order search as RekursivFindOrganisationalUnit, but it matches User nodes by
        /// UserID.
        /// </summary>
        public OrgUnitVM RekursivUser(ulong id, OrgUnitVM orgUnits)
        {
            OrgUnitVM result = null;

            foreach (OrgUnitVM orgUnitVM in orgUnits.vmOrgUnits)
            {
                if (orgUnitVM.UserID == id && orgUnitVM.TypeNode == NodeType.User)
                {
                    result = orgUnitVM;

                    return result;
                }
                else if (orgUnitVM.vmOrgUnits.Count > 0)
                {
                    result = RekursivUser(id, orgUnitVM);
                    if (result != null)
                        return result;
                }
            }

            return result;
        }
        public bool IDExistsInTrees(int UnitId)
        {
            bool exists = false;
            OrgUnitVM founOrgUnitVM = FindOrganisationalUnit(UnitId);
            if (founOrgUnitVM != null)
            {
                exists = true;
            }
            return exists;
        }
        /// <summary>
        /// Returns this only if it is a User node with that id; otherwise it searches the
        /// descendants depth-first.
        /// </summary>
        public OrgUnitVM FindUser(ulong id)
        {
            OrgUnitVM result = null;
            if (id != this.UserID || this.TypeNode != NodeType.User)
            {
                foreach (OrgUnitVM orgUnitVM in vmOrgUnits)
                {
                    if (orgUnitVM.UserID == id && orgUnitVM.TypeNode == NodeType.User)
                    {
                        result = orgUnitVM;

                        return result;
                    }
                    else if (orgUnitVM.vmOrgUnits.Count > 0)
                    {
                        result = RekursivUser(id, orgUnitVM);
                        if (result != null)
                            return result;
                    }
                }
            }
            else
            {
                result = this;
            }

            return result;
        }
        /// <summary>
        /// Follows Parent links up to the node that has none; the recursion is as deep as the tree.
        /// </summary>
        public static OrgUnitVM GetRootOrgUnitVM(OrgUnitVM unit)
        {
            OrgUnitVM rootUnit = unit;
            if (unit.Parent != null)
                rootUnit = GetRootOrgUnitVM(unit.Parent);
            return rootUnit;
        }
        /// <summary>
        /// Collects every User node with that id in unit's subtree, unit included, in pre-order;
        /// unlike FindUser it does not stop at the first match.
        /// </summary>
        public static List<OrgUnitVM> FindUserUndAliases(ulong id, OrgUnitVM unit)
        {
            List<OrgUnitVM> alleUnits = new List<OrgUnitVM>();

            if (id == unit.UserID && unit.TypeNode == NodeType.User)
            {
                alleUnits.Add(unit); ;
            }
            foreach (OrgUnitVM orgUnitVM in unit.vmOrgUnits)
            {
                alleUnits.AddRange(FindUserUndAliases(id, orgUnitVM));
            }
            return alleUnits;
        }
        public OrgUnitVM RekursivFindOrganisationalUnitUser(ulong id, OrgUnitVM orgUnits)
        {
            OrgUnitVM result = null;

            foreach (OrgUnitVM orgUnitVM in orgUnits.vmOrgUnits)
            {
                if (orgUnitVM.UserID == id && orgUnitVM.TypeNode == NodeType.User)
                {
                    result = orgUnitVM;

                    return result;   
                }
                else if (orgUnitVM.vmOrgUnits.Count > 0)
                {
                    result = RekursivFindOrganisationalUnitUser(id, orgUnitVM);
                    if (result != null)
                        return result;
                }
            }

            return result;
        }
        /// <summary>
        /// An id of 0 returns this, whatever kind of node it is; any other id searches only the
        /// descendants, never this node.
        /// </summary>
        public OrgUnitVM FindOrganisationalUnitUser(ulong id)
        {
            OrgUnitVM result = null;
            if (id != 0)
            {
                foreach (OrgUnitVM orgUnitVM in vmOrgUnits)
                {
                    if (orgUnitVM.UserID == id && orgUnitVM.TypeNode == NodeType.User)
                    {
                        result = orgUnitVM;
                        return result;
                    }
                    else if (orgUnitVM.vmOrgUnits.Count > 0)
                    {
                        result = RekursivFindOrganisationalUnitUser(id, orgUnitVM);
                        if (result != null)
                            return result;
                    }
                }
            }
            else
            {
                result = this;
            }

            return result;
        }

        /// <summary>
        /// Appends the User nodes of the subtree to AllOrgUnitVM; FillAllUnits does the same for
        /// OrgUnit nodes, so calling both fills one list with both kinds.
        /// </summary>
        public static void FillAllOrgUnitVMList(OrgUnitVM unit)
        {
            if (unit.TypeNode == NodeType.User)
            {
                AllOrgUnitVM.Add(unit);
            }
            foreach (OrgUnitVM orgUnitVM in unit.vmOrgUnits)
            {
                FillAllOrgUnitVMList(orgUnitVM);
            }
        }

        public static void FillAllUnits(OrgUnitVM unit)
        {
            if (unit.TypeNode == NodeType.OrgUnit)
            {
                AllOrgUnitVM.Add(unit);
            }
            foreach (OrgUnitVM orgUnitVM in unit.vmOrgUnits)
            {
                FillAllUnits(orgUnitVM);
            }
        }

        /// <summary>
        /// Reads the static list rather than this node's subtree; a user present several times is
        /// reported once, and the Exists check makes the loop quadratic in the number of checked
        /// users.
        /// </summary>
        public List<ulong> GetAllCheckedUser()
        {
            List<ulong> temp = new List<ulong>();
            foreach (OrgUnitVM child in AllOrgUnitVM)
            {
                if (child.TypeNode == NodeType.User)
                    if (child.isChecked == true && !temp.Exists(data => data == child.UserID))
                        temp.Add(child.UserID);
            }
            return temp;
        }
        /// <summary>
        /// Same as GetAllCheckedUser but for OrgUnit nodes, reporting UnitID cast to ulong.
        /// </summary>
        public List<ulong> GetAllCheckedUnit()
        {
            List<ulong> temp = new List<ulong>();
            foreach (OrgUnitVM child in AllOrgUnitVM)
            {
                if (child.TypeNode == NodeType.OrgUnit)
                    if (child.isChecked == true && !temp.Exists(data => data == (ulong)child.UnitID))
                        temp.Add((ulong)child.UnitID);
            }
            return temp;
        }


        /// <summary>
        /// Returns unitVM itself if its UnitName contains name (ordinal, case-sensitive), otherwise
        /// the first descendant in pre-order whose name does, or null. User nodes have no UnitName,
        /// so they are never returned, but their children are still searched. An empty name matches
        /// the first non-null name.
        /// </summary>
        public static OrgUnitVM FindNameWithContainsName(string name, OrgUnitVM unitVM)
        {
            OrgUnitVM org = null;
            if (unitVM.UnitName == null || !unitVM.UnitName.Contains(name))
            {
                foreach (OrgUnitVM childUnitVM in unitVM.vmOrgUnits)
                {
                    if (childUnitVM.UnitName != null && childUnitVM.UnitName.Contains(name))
                    {
                        org = childUnitVM;
                        break;
                    }
                    if (childUnitVM.vmOrgUnits.Count > 0)
                    {
                        org = FindNameWithContainsName(name, childUnitVM);
                        if (org != null)
                            break;
                    }
                }

            }
            else
            {
                org = unitVM;
            }
            return org;
        }

        /// <summary>
        /// With isFullOrgUnitPath, joins the names from the root down with " / "; root A, child B
        /// and node C give "A / B / C". Otherwise it returns just this node's name.
        /// </summary>
        public string GetOrganisationName(bool isFullOrgUnitPath = false)
        {
            string path = string.Empty;
            if (isFullOrgUnitPath)
            {
                if (_parent != null)
                {
                    path = _parent.GetOrganisationName(isFullOrgUnitPath) + " / " + _unitName;
                }
                else
                {
                    path = _unitName;
                }
            }
            else
                path = _unitName;

            return path;
        }
        /// <summary>
        /// Adds a User child for each employee that passes three filters: AppVisible unless
        /// showDeactivated; active time recording if nurZeUser; inactive time recording if
        /// nurOhneZeUser. Employees without Einstellungen pass both of the last two, so setting
        /// both flags keeps only them.
        /// </summary>
        public void FillUsers(List<Mitarbeiter> list, bool showDeactivated, bool nurZeUser, bool nurOhneZeUser)
        {
            foreach (Mitarbeiter item in list)
            {
                if (showDeactivated == true || item.AbsUser.AppVisible == true)
                {
                    if (nurZeUser == false || item.Einstellungen == null || item.Einstellungen.ZeiterfassungAktiv == true)
                    {
                        if (nurOhneZeUser == false || item.Einstellungen == null || item.Einstellungen.ZeiterfassungAktiv == false)
                        {
                            OrgUnitVM user = new OrgUnitVM(item, this);
                            vmOrgUnits.Add(user);
                        }
                    }
                }
            }
        }

        #region Hilfsfunktionen
        /// <summary>
        /// Collects settings for this node and for every OrgUnit descendant changed since the last
        /// call, then clears IsStatusChanged, so a second call returns only later changes. A mixed
        /// (null) check is saved as false; User children are not visited.
        /// </summary>
        public List<Evrolor.Common.TreeViewSettings> GetTreeViewState()
        {


            List<Evrolor.Common.TreeViewSettings> temp = new List<Evrolor.Common.TreeViewSettings>();

            if (this.IsStatusChanged)
            {

                Evrolor.Common.TreeViewSettings settings = new Evrolor.Common.TreeViewSettings();
                settings.UnitId = UnitID;
                if (isChecked.HasValue == true)
                    settings.IsChecked = isChecked.Value;
                else
                    settings.IsChecked = false;
                settings.IsExpanded = IsExpanded;
                temp.Add(settings);
                this.IsStatusChanged = false;
            }
            foreach (var unit in vmOrgUnits)
            {
                if (unit.TypeNode == NodeType.OrgUnit)
                    temp.AddRange(unit.GetTreeViewState());
            }
            return temp;
        }

        /// <summary>
        /// Bottom-up recompute: enabled children are refreshed first, then Parent gets this node's
        /// value if every enabled sibling matches it, otherwise null. Example: enabled children
        /// true, true, false give null; a disabled child is ignored. Each assignment goes through
        /// the isChecked setter, so in hierarchical mode ClickToDo also runs.
        /// </summary>
        public void IsCheckedRefresh()
        {
            foreach (var child in vmOrgUnits)
            {
                if (child.IsEnabled)
                    child.IsCheckedRefresh();
            }
            if (this.Parent != null)
            {
                var isSelectedParent = true;
                foreach (var child in this.Parent.vmOrgUnits)
                {
                    if (child.isChecked != this.isChecked && child.IsEnabled)
                        isSelectedParent = false;
                }
                if (isSelectedParent)
                {
                    if (this.Parent.isChecked != this.isChecked)
                        this.Parent.isChecked = this.isChecked;
                }
                else
                {
                    if (this.Parent.isChecked != null)
                        this.Parent.isChecked = null;
                }
            }
        }
        #endregion Hilfsfunktionen
        #endregion Methodes
        #region Interface

        /// <summary>
        /// Any pair that involves a User node counts as equal (0); two OrgUnit nodes compare by
        /// UnitName with culture-sensitive string.CompareTo.
        /// </summary>
        public int Compare(OrgUnitVM x, OrgUnitVM y)
        {
            if (x.TypeNode != NodeType.OrgUnit || y.TypeNode != NodeType.OrgUnit)
            {
                return 0;
            }
            return x.UnitName.CompareTo(y.UnitName);
        }
        #endregion Interface
    }
}
