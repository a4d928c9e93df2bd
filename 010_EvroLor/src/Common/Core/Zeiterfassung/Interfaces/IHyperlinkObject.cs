/*
 * Declares link actions with fixed codes 0, 11 and 12, and an interface that exposes a base Uri.
 */
using System;

namespace Evrolor.Common.Core.Zeiterfassung.Interfaces
{
    public enum HyperlinkAction
    {
        show = 0,
        accept = 11,
        reject = 12
    }

    public interface IHyperlinkObject
    {
        Uri GetBaseUri();
    }
}
