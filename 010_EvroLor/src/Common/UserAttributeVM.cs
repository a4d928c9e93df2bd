/*
 * Wraps a UserAttribute for editing in a view. The base constructor takes ID, name, label and
 * value, and the remaining attribute data is copied over. HasPredifined records whether the
 * attribute offers predefined values, and cboVisible maps Visible to the strings in cboYesNo.
 */
using System.Collections.Generic;
using EvroLor.UserManagement;





namespace Evrolor.Common
{
    public class UserAttributeVM : UserAttribute
    {
        public Predifined HasPredifined { get; set; }
        /// <summary>
        /// Both accessors need cboYesNo, which only the two-argument constructor fills. Any string
        /// other than cboYesNo[0] sets Visible false.
        /// </summary>
        public string cboVisible
        {
            get
            {  
                return Visible ? cboYesNo[0] : cboYesNo[1];
            }
            set
            {
                Visible = (value == cboYesNo[0]) ? true : false; 
            }
        }
        public List<UserAttributePredefinedValueVM> PossibleValuesVM { get; set; }
        public List<string> cboYesNo { get; set; }

        /// <summary>
        /// Copies each predefined value into a UserAttributePredefinedValueVM, so
        /// att.PossibleValues must not be null. An empty list gives NoPredifined and an empty
        /// PossibleValuesVM.
        /// </summary>
        public UserAttributeVM(UserAttribute att) : base(att.ID, att.Name, att.Label, att.Value)
        {
            PossibleValuesVM = new List<UserAttributePredefinedValueVM>();
            if (att.PossibleValues.Count > 0)
            {
                HasPredifined = Predifined.YesPredifined;
                foreach (var possvalue in att.PossibleValues)
                {
                    var b = new UserAttributePredefinedValueVM();
                    b.ID = possvalue.ID;
                    b.Value = possvalue.Value;
                    b.TranslatedValue = possvalue.TranslatedValue;
                    PossibleValuesVM.Add(b);
                }
            }
            else
                HasPredifined = Predifined.NoPredifined;
            Visible = att.Visible;
            Locked = att.Locked;
            DataType = att.DataType;
            PossibleValues = att.PossibleValues;
        }

        /// <summary>
        /// Like the first constructor, but it fills cboYesNo with "Yes" and "No" and leaves
        /// PossibleValuesVM null.
        /// </summary>
        public UserAttributeVM(UserAttribute att, bool isModeForeSet) : base(att.ID, att.Name, att.Label, att.Value)
        {
            if (att.PossibleValues.Count > 0)
            {
                HasPredifined = Predifined.YesPredifined;
            }
            else
                HasPredifined = Predifined.NoPredifined;
            Visible = att.Visible;
            Locked = att.Locked;
            DataType = att.DataType;
            PossibleValues = att.PossibleValues;

            cboYesNo = new List<string>();
            cboYesNo.Add("Yes");
            cboYesNo.Add("No");
        }
    }

    public class UserAttributePredefinedValueVM
    {
        public int ID { get; set; }
        public string Value { get; set; }
        public string TranslatedValue { get; set; }

        public UserAttributePredefinedValueVM()
        { 
        }
    }
}
