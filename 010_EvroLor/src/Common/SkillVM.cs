/*
 * Wraps a Skill as a node of a skill tree view; NodeType marks it as root, skill category or
 * single skill according to the constructor used. Child nodes sit in SkillsVM, which starts empty.
 * cboActive presents Active as one of the two strings in cboYesNo for a combo box. Only isChecked
 * raises PropertyChanged, so it is the one property whose changes are pushed to bindings.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Windows;
using EvroLor.Utils;


namespace Evrolor.Common
{
    public class SkillVM : Skill, INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;
        private void NotifyPropertyChanged(String property)
        {
            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs(property));
        }

        // für die CurrentSkillsTreeView wichtig
        public int CurrentAttendance { get; set; }

        public string NameProperty
        {
            get { return Name; }
            set { Name = value; }
        }

        /// <summary>
        /// Reads cboYesNo[0] ("Yes") when Active is true and cboYesNo[1] ("No") otherwise, so
        /// cboYesNo must be filled; the root constructor leaves it null. Writes change Active only
        /// on Skill nodes, where any string other than cboYesNo[0] sets it false. On root and
        /// category nodes a written value is ignored.
        /// </summary>
        public string cboActive 
        { 
            get 
            { 
                return Active ? cboYesNo[0] : cboYesNo[1];
            }
            set
            {
                if (NodeType == NodeTypeSkill.Skill)
                {
                    Active = (value == cboYesNo[0]) ? true : false;
                }
            }
        }

        public List<string> cboYesNo { get; set; }
        

        /// <summary>
        /// Created with the node, so children can be added without a null check.
        /// </summary>
        private ObservableCollection<SkillVM> _skills = new ObservableCollection<SkillVM>();
        public ObservableCollection<SkillVM> SkillsVM
        {
            get { return _skills; }
            set { _skills = value; }
        }

        private bool _isExpanded;
        public bool IsExpanded
        {
            get { return _isExpanded; }
            set { _isExpanded = value; }
        }

        private NodeTypeSkill _nodeType;
        public NodeTypeSkill NodeType
        {
            get { return _nodeType; }
            set { _nodeType = value; }
        }

        private Visibility _isVisibility;
        public Visibility IsVisibiliti
        {
            get { return _isVisibility; }
            set { _isVisibility = value; }
        }

        private bool _isChecked;
        public bool isChecked
        {
            get { return _isChecked; }
            set
            {
                _isChecked = value;
                NotifyPropertyChanged("isChecked");
            }
        }

        /// <summary>
        /// Root node: placeholder category "root" with ID -1, inactive, expanded and visible, with
        /// cboYesNo left null.
        /// </summary>
        public SkillVM()
        {
            _nodeType = NodeTypeSkill.Root;
            Category = new SkillCategory { Name = "root", ID = -1 };
            _isExpanded = true;
            Active = false; //nur Kategorie, muss aber angelegt werden

            // die Baumanzeige soll betreffend der Kategorien gesteuert werden
            IsVisibiliti = Visibility.Visible;
        }

        /// <summary>
        /// Skill node: copies the skill's data and starts with IsPercentChanged false. An inactive
        /// skill gets Visibility.Collapsed so it is hidden under its category.
        /// </summary>
        public SkillVM(Skill skill)
        {
            _nodeType = NodeTypeSkill.Skill;
            ID = skill.ID;
            Name = skill.Name;
            Percent = skill.Percent;
            IsPercentChanged = false;
            Category = skill.Category;
            Active = skill.Active;
            // damit die unter der Kategorie zugeordneten Skills korrekt ein- bzw. ausgeblendet werden
            if(Active == true)
            {
                IsVisibiliti = Visibility.Visible;
            }
            else
            {
                IsVisibiliti = Visibility.Collapsed;
            }
            Availability = skill.Availability;

            _isExpanded = true;

            cboYesNo = new List<string>();
            cboYesNo.Add("Yes");
            cboYesNo.Add("No");
        }

        /// <summary>
        /// Category node: always active, and it reuses the given category object as its Category.
        /// </summary>
        public SkillVM(SkillCategory skillCategory)
        {
            NodeType = NodeTypeSkill.SkillCategory;
            ID = skillCategory.ID;
            Name = skillCategory.Name;
            Active = true; //nur Kategorie, muss aber angelegt werden
            Category = skillCategory;
            _isExpanded = true;

            cboYesNo = new List<string>();
            cboYesNo.Add("Yes");
            cboYesNo.Add("No");
        }

        /// <summary>
        /// Adds to this node's children a category node for skills that have no category. Its ID is
        /// 0, which keeps it apart from the root's -1. It is built with the root constructor and
        /// then switched to a category node with its own cboYesNo.
        /// </summary>
        public void SetNoCategoryNode()
        {
            // bevor die Skills hinzugefuegt werden, deren Kategorie ohne Kategorie zu definieren
            // diese Kategorie faellt dann unter den letzten ROOT
            var noCategory = new SkillVM();
            noCategory.Category = new SkillCategory { Name = "nNoCategory1", ID = 0 };
            noCategory.NodeType = NodeTypeSkill.SkillCategory;
            noCategory.Active = true;
            noCategory.cboYesNo = new List<string> { "Yes", "No" };
            IsVisibiliti = Visibility.Visible;
            noCategory.IsExpanded = true;
            _skills.Add(noCategory);
        }

    }
}
