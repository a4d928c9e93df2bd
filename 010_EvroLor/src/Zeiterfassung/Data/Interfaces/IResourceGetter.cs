/*
 * Looks up a text by its string key through a single Get method.
 */
using System;

namespace Evrolor.Zeiterfassung.Data.Interfaces
{
    public interface IResourceGetter
    {
        string Get(String key);
    }
}
