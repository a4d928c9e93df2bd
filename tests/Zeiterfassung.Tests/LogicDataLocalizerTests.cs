/*
 * Checks which resource keys DataLocalizer reads and how it joins their texts for user phrases,
 * stamp labels, comment frames, day-issue mails and the net-time message. Localizer builds an
 * instance through a non-public constructor and assigns a getter, and the default getter maps each
 * key to a short, distinct format. Because of that, every expected string shows which key was
 * chosen and where each argument went.
 */
using System;
using System.Collections.Generic;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.Interfaces;
using Evrolor.Zeiterfassung.Logic;
using Xunit;
using Gender = Evrolor.Zeiterfassung.Gender;

namespace Zeiterfassung.Tests
{
    /// <summary>
    /// The texts of the sync service's mails and the desktop prompts (DataLocalizer): which resource
    /// key each piece takes and how the pieces are put together. Each test uses its own localizer
    /// (not the shared instance the sync service tests set up) with a small key-to-text getter.
    /// </summary>
    public class LogicDataLocalizerTests
    {
        /// <summary>
        /// Throws KeyNotFoundException for any key it does not hold. A passing test therefore shows
        /// that no unlisted key was read, unless the localizer catches the throw, as the net-time
        /// fallback test expects.
        /// </summary>
        private sealed class Texts : IResourceGetter
        {
            private readonly Dictionary<string, string> _texts;
            public Texts(Dictionary<string, string> texts) { _texts = texts; }
            public string Get(string key)
            {
                string text;
                if (_texts.TryGetValue(key, out text))
                    return text;
                throw new KeyNotFoundException(key);
            }
        }

        private static DataLocalizer Localizer(IResourceGetter getter)
        {
            // Passing true to CreateInstance also reaches a non-public parameterless constructor.
            // ResourceGetter is assigned afterwards, and it may be null, as the last net-time
            // assertion uses.
            var localizer = (DataLocalizer)Activator.CreateInstance(typeof(DataLocalizer), true);
            localizer.ResourceGetter = getter;
            return localizer;
        }

        private static DataLocalizer Localizer()
        {
            // The gendered and plain variants of a template differ in their text ("by him", "by
            // her", "by"). This lets an assertion tell which suffix GenderizeTemplateKey added.
            return Localizer(new Texts(new Dictionary<string, string>
            {
                { "Template_User_Name", "{0} {1}" },
                { "Template_ByUserStamp", "by {0}" },
                { "Template_ByUserStamp_m", "by him, {0}" },
                { "Template_ByUserStamp_f", "by her, {0}" },
                { "Template_AtUser_f", "at her, {0}" },
                { "Template_Date_Time_Custom", "{0}@{1}" },
                { "BtnComing", "Coming" },
                { "BtnGoing", "Going" },
                { "TxtBegin", "begin" },
                { "TxtEnd", "end" },
                { "TxtInProject", "in project" },
                { "Template_Frame_Entry_Comment", "[{0}]" },
                { "Template_Frame_Correction_Comment", "<{0}>" },
                { "Enum_Zeiterfassung.Data.TimeTableDayIssue.MaximumWorkTimeExceeded", "too long" },
                { "Template_Mail_DayIssueNotification", "{0} / {1} / {2}" },
                { "MsgNettoZeitIstDefiniertMitVonBis", "net {0} - {1}" },
            }));
        }

        /// <summary>
        /// Project is never null here; with the default ID 0, the label tests expect no project
        /// phrase.
        /// </summary>
        private static TimeTableEntry Stamp(int typeId, string typeName, bool isStart, int projectId = 0, string projectName = null)
        {
            return new TimeTableEntry
            {
                Type = new TimeTableType { ID = typeId, Name = typeName },
                IsStart = isStart,
                Project = new TimeTableProject { ID = projectId, Name = projectName }
            };
        }

        /// <summary>
        /// With Template_User_Name "{0} {1}" the expected "Erika Muster" shows the first name going
        /// into {0} and the last name into {1}.
        /// </summary>
        private static User Erika(Gender gender) => new User(5, "Muster", "Erika") { Gender = gender };

        [Fact]
        public void GenderPicksTheKeySuffix()
        {
            // Gender.None keeps the key as given, Male appends "_m" and Female appends "_f". No
            // getter is involved, since the method is static.
            Assert.Equal("Template_OfUser", DataLocalizer.GenderizeTemplateKey("Template_OfUser", Gender.None));
            Assert.Equal("Template_OfUser_m", DataLocalizer.GenderizeTemplateKey("Template_OfUser", Gender.Male));
            Assert.Equal("Template_OfUser_f", DataLocalizer.GenderizeTemplateKey("Template_OfUser", Gender.Female));
        }

        [Fact]
        public void UserPhrasesUseTheGenderedTemplateAroundTheName()
        {
            var localizer = Localizer();
            Assert.Equal("Erika Muster", localizer.LocalizeUser(Erika(Gender.Female)));
            Assert.Equal("by her, Erika Muster", localizer.LocalizeByUserStamp(Erika(Gender.Female)));
            Assert.Equal("by him, Erika Muster", localizer.LocalizeByUserStamp(Erika(Gender.Male)));
            // Gender.None falls back to the plain Template_ByUserStamp key.
            Assert.Equal("by Erika Muster", localizer.LocalizeByUserStamp(Erika(Gender.None)));
            // Only the "_f" variant of Template_AtUser is listed, so the same call for another
            // gender would throw KeyNotFoundException.
            Assert.Equal("at her, Erika Muster", localizer.LocalizeAtUser(Erika(Gender.Female)));
        }

        [Fact]
        public void CheckInStampsAreComingOrGoingOtherTypesNameTheirBeginOrEndAndProject()
        {
            var localizer = Localizer();
            // For the check-in type the label is BtnComing or BtnGoing, chosen by IsStart, in
            // quotes; the type name "Kommen/Gehen" is not used.
            Assert.Equal("\"Coming\"", localizer.BuildStampLabel(Stamp(TimeTableType.CHECKIN_CHECKOUT_TYPE_VALUE, "Kommen/Gehen", true)));
            Assert.Equal("\"Going\"", localizer.BuildStampLabel(Stamp(TimeTableType.CHECKIN_CHECKOUT_TYPE_VALUE, "Kommen/Gehen", false)));
            Assert.Equal("\"Pause\" (end)", localizer.BuildStampLabel(Stamp(TimeTableType.PAUSE_TYPE_VALUE, "Pause", false)));
            // Type 7 starting in project 3 traces as the quoted name, TxtBegin in parentheses,
            // then TxtInProject and the quoted project name.
            Assert.Equal("\"Service\" (begin) in project \"Umbau\"", localizer.BuildStampLabel(Stamp(7, "Service", true, 3, "Umbau")));
        }

        [Fact]
        public void BlankCommentsLeaveTheirFrameOut()
        {
            var localizer = Localizer();
            var stamp = Stamp(0, "Kommen/Gehen", true);

            // A comment of only spaces counts as blank, so the result is empty rather than "[
            // ]".
            stamp.Comment = "   ";
            Assert.Equal(string.Empty, localizer.LocalizeEntryCommentForMail(stamp));
            stamp.Comment = "vergessen";
            Assert.Equal("[vergessen]", localizer.LocalizeEntryCommentForMail(stamp));

            Assert.Equal(string.Empty, localizer.LocalizeCorrectionCommentForMail(new TimeTableAction { Comment = null }));
            Assert.Equal("<Arzt>", localizer.LocalizeCorrectionCommentForMail(new TimeTableAction { Comment = "Arzt" }));
        }

        [Fact]
        public void DayIssueMailNamesTheIssueTheUserAndTheDayAndRefusesOtherMessages()
        {
            var localizer = Localizer();
            // Only the date of the 14:30 +01:00 value reaches the mail, in the culture's short
            // date format.
            var day = new DateTimeOffset(2024, 3, 5, 14, 30, 0, TimeSpan.FromHours(1));
            var message = new TimeTableMessage { LinkedObject = MessageLinkedObject.ForIssueWithDay(TimeTableDayIssue.MaximumWorkTimeExceeded, day) };

            // Template_Mail_DayIssueNotification gets the issue's enum text, the female
            // LocalizeAtUser phrase and the short date, in that order.
            Assert.Equal("too long / at her, Erika Muster / " + new DateTime(2024, 3, 5).ToShortDateString(),
                localizer.LocalizeDayIssueRelatedMail(message, Erika(Gender.Female)));

            var other = new TimeTableMessage { LinkedObject = MessageLinkedObject.ForAction(4) };
            // A message linked to an action instead of a day issue is rejected with
            // ArgumentException.
            Assert.Throws<ArgumentException>(() => localizer.LocalizeDayIssueRelatedMail(other, Erika(Gender.Female)));
        }

        [Fact]
        public void NetTimeMessageUsesItsTemplateOrFallsBackToTheFixedText()
        {
            var von = new DateTimeOffset(2024, 3, 5, 7, 0, 0, TimeSpan.Zero);
            var bis = new DateTimeOffset(2024, 3, 5, 16, 0, 0, TimeSpan.Zero);
            // V mirrors Template_Date_Time_Custom "{0}@{1}" and uses the offset's own clock time
            // (d.DateTime), without conversion.
            string V(DateTimeOffset d) => d.DateTime.ToShortDateString() + "@" + d.DateTime.ToShortTimeString();
            string U(DateTimeOffset d) => d.DateTime.ToShortDateString() + " " + d.DateTime.ToShortTimeString() + " Uhr";

            Assert.Equal("net " + V(von) + " - " + V(bis), Localizer().LocalizeNettoZeitMessage(von, bis));

            // Every Get throws with the empty dictionary, and the localizer is expected to answer
            // with its fixed German sentence instead.
            string fallback = Localizer(new Texts(new Dictionary<string, string>())).LocalizeNettoZeitMessage(von, bis);
            Assert.Contains(U(von), fallback);
            Assert.Contains(U(bis), fallback);
            Assert.StartsWith("Abgelehnt!", fallback);

            // A null getter gives the same fixed sentence, checked here word for word.
            Assert.Equal("Abgelehnt! NettoZeit ist definiert(von " + U(von) + " bis " + U(bis) + ").", Localizer(null).LocalizeNettoZeitMessage(von, bis));
        }
    }
}
