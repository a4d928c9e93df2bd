/*
 * Holds two optional dates, one before and one after, that can be created empty or set together.
 */
using System;

namespace Evrolor.Common.Core
{
    public class DatumPaar
    {
        public DateTime? Vorher { get; set; }
        public DateTime? Nacher { get; set; }

        public DatumPaar()
        {
        }

        public DatumPaar(DateTime? vorher, DateTime? nacher)
        {
            Vorher = vorher;
            Nacher = nacher;
        }
    }
}
