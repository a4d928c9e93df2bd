/*
 * Checks common-library helpers with fixed inputs: three-part version comparison, decimal
 * formatting and a dictionary that keeps one entry per key.
 */
using System;
using System.Globalization;
using System.Linq;
using Evrolor.Common;
using Xunit;

namespace Zeiterfassung.Tests
{
    public class EvrolorCommonRulesTests
    {
        [Fact]
        public void VersionIsLargerComparesThreeParts()
        {
            // Only three-part strings compare: a two-part string or a null version yields null,
            // and the revision of the compared version is ignored.
            Assert.True(VersionUtil.IsVersionLarger("4.2.10", new Version(4, 2, 9)));
            Assert.False(VersionUtil.IsVersionLarger("4.2.9", new Version(4, 2, 9, 7)));
            Assert.False(VersionUtil.IsVersionLarger("4.1.20", new Version(4, 2, 0)));
            Assert.Null(VersionUtil.IsVersionLarger("4.2", new Version(4, 2, 0)));
            Assert.Null(VersionUtil.IsVersionLarger("4.2.9", null));
            Assert.Equal("4.2.9", VersionUtil.GetVersionMajorMinorBuild(new Version(4, 2, 9, 7)));
        }

        [Fact]
        public void DoubleFormattingRoundsToTheGivenPlaces()
        {
            // The expected text uses a dot for thousands and a comma for decimals, with two places
            // by default; the third argument rounds 2.3456 to 2,346.
            Assert.Equal("1.234,50", DoubleUtil.getDoubleFormatted(1234.5m, 1031));
            Assert.Equal("2,346", DoubleUtil.getDoubleFormatted(2.3456m, 1031, 3));
        }

        [Fact]
        public void MultiDictionaryKeepsOneEntryPerKey()
        {
            var dictionary = new MultiDictionary();
            Assert.True(dictionary.Add(new KeyValueValue(7, 1, 2)));
            // A duplicate key is refused and the first values stay, so TryGet finds Value1 as 1.
            Assert.False(dictionary.Add(new KeyValueValue(7, 3, 4)));
            Assert.True(dictionary.Contains(7));
            KeyValueValue found = null;
            Assert.True(dictionary.TryGet(7, ref found));
            Assert.Equal(1, found.Value1);
            Assert.True(dictionary.Remove(7));
            Assert.False(dictionary.Contains(7));
            Assert.False(dictionary.Remove(7));
        }
    }
}
