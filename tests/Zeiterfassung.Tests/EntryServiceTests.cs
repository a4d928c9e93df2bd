/*
 * Creates whole-day calendar entries for a new employee through the AbsenceManager as
 * administrator and converts each with EntryService.GetUeberstundenEntry. An entry of class
 * ZE_MOD_ABSENCE_DAYS becomes an 8-hour, all-day withdrawal from the worked-overtime account with
 * its own id. An OVERTIME_TAKEN entry gives id 0 and no hours.
 */
using System;
using System.Linq;
using EvroLor.AbsenceManagement;
using EvroLor.Utils;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.Overtime;
using Evrolor.Zeiterfassung.Logic;
using UMLib;
using Xunit;

namespace Zeiterfassung.Tests
{
    /// <summary>EntryService (006) through the facade, on entries the administrator makes for an employee.</summary>
    [Collection("Facade")]
    public class EntryServiceTests
    {
        private readonly FacadeFixture _fixture;

        public EntryServiceTests(FacadeFixture fixture)
        {
            _fixture = fixture;
        }

        [Fact]
        public void ADayOffInLieuGivesTheWithdrawalOfItsWorkingTimeAndAnotherEntryNone()
        {
            AbsenceUser employee = _fixture.NewEmployee("Ausgleich", "Anna");
            SingletonBusinessFacade facade = _fixture.Facade;
            _fixture.LoginAdmin();
            AbsenceManager um4 = facade.UM4Manager;
            // Next week's Monday. (DayOfWeek + 6) % 7 counts the days since Monday: on a Wednesday
            // (3) it is 2, so 7 − 2 = 5 days ahead. On a Monday it is 0, so the result is a full
            // week ahead.
            DateTime monday = DateTime.Today.AddDays(7 - ((int)DateTime.Today.DayOfWeek + 6) % 7);

            UeberstundenAntrag inLieu = EntryService.GetUeberstundenEntry(Entry(um4, employee, "ZE_MOD_ABSENCE_DAYS", monday, out ulong inLieuId), true, um4, facade);
            Assert.Equal(inLieuId, inLieu.CalendarEntryId);
            Assert.Equal(employee.ID, inLieu.MitarbeiterId);
            Assert.Equal(monday, inLieu.Datum);
            Assert.Equal(TimeSpan.FromHours(8), inLieu.Stunden);
            Assert.Equal(EventTimeTypes.AllDay, inLieu.Tageszeit);
            Assert.Equal(UberstundenEintragArt.Entnahme, inLieu.EntnahmeArt);
            Assert.Equal(UeberstundenkontoTyp.FR_GELEISTETE_UEBERSTUNDEN, inLieu.KontoTyp);

            // Another class, on Tuesday: the result carries no entry id and zero hours.
            UeberstundenAntrag other = EntryService.GetUeberstundenEntry(Entry(um4, employee, "OVERTIME_TAKEN", monday.AddDays(1), out _), true, um4, facade);
            Assert.Equal(0UL, other.CalendarEntryId);
            Assert.Equal(TimeSpan.Zero, other.Stunden);
        }

        /// <summary>A whole-day entry of the class's type, created by the administrator and read back.</summary>
        private static CalendarEntry Entry(AbsenceManager um4, AbsenceUser employee, string calClass, DateTime day, out ulong id)
        {
            var entry = new CalendarEntry
            {
                User = um4.GetUser(employee.ID),
                Type = um4.GetCalendarEntryTypes().First(t => t.CalClass == calClass),
                EntryDayTime = new CalendarEntryDayTime("ALL_DAY", ""),
                EntryStart = day,
                EntryEnd = day,
            };
            // The entry is requested with its type's default status.
            entry.BeatragtStatus = entry.Type.DefaultStatus.ChangeID;
            string message = "";
            // A failed create returns 0 and sets message, which the assertion then shows.
            id = um4.SetCalendarEntry(entry, "CREATE", false, ref message, false);
            Assert.True(id > 0, message);
            // The entry is returned as the manager reloads it by id.
            return um4.GetCalendarEntryByID(id);
        }
    }
}
