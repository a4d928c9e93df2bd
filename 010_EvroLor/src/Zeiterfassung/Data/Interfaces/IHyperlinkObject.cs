using System;

namespace Evrolor.Zeiterfassung.Data.Interfaces
{
    /// <summary>
    /// Duplicates the HyperlinkAction in Zeiterfassung.Core; keep numbers aligned if both are used
    /// for one link.
    /// </summary>
    public enum HyperlinkAction
    {
        show = 0,
        accept = 11,
        reject = 12,
        // Names the callers use; one named here after an existing member is another name for its value.
        View = show,
        Thumb_Down = reject,
        App = accept,
    }

    public interface IHyperlinkObject
    {
        Uri GetBaseUri();
    }
}
