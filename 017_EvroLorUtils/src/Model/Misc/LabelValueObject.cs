using System;

namespace EvroLor.Utils
{
    /// <summary>A value with the text a list shows for it (e.g. a combo box item).</summary>
    [Serializable]
    public class LabelValueObject
    {
        public LabelValueObject(string label, object value)
        {
            Label = label;
            Value = value;
        }

        public string Label { get; set; }
        public object Value { get; set; }

        public override string ToString()
        {
            return Label;
        }
    }
}
