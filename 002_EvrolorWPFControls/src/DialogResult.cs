/*
 * Flags enum of dialog outcomes, with Ok and Cancel on separate bits.
 */
using System;

namespace CustomWPFColorPicker
{
    [Flags]
    public enum DialogResult
    {
        Ok=1,//0b01
        Cancel=2//0b10
    }
}
