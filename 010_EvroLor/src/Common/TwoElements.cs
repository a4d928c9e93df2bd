/*
 * Pairs a line and a column index; Equals treats two instances as equal when both numbers match.
 */
using System;

namespace Evrolor.Common
{
    public class TwoElements : IEquatable<TwoElements>
    {
        public TwoElements(int l, int c)
        {
            Line = l;
            Columnn = c;
        }
        public int Line { get; set; }
        public int Columnn { get; set; }

        public bool Equals(TwoElements other)
        {
            return this.Line == other.Line && this.Columnn == other.Columnn;
        }
    }
}
