using System;
using System.Globalization;
using System.IO;
using System.Linq;
using EvroLor.Utils.Data.BL;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Data.Import;

namespace Evrolor.Zeiterfassung.Logic.Service
{
    /// <summary>
    /// Imports the stamps that a terminal or another system leaves in the import folder (ImportDir
    /// of the sync service's settings); the sync service's long-term job runs it.
    ///
    /// File format: every file "*.csv" in the folder holds one stamp per line,
    ///
    ///     userId;yyyy-MM-ddTHH:mm:ss;KIND
    ///
    /// userId is the user's ID, the time is local time, and KIND is one of
    ///     KOMMEN       start of the working day (check-in)
    ///     GEHEN        end of the working day (check-out)
    ///     PAUSE_START  start of a break
    ///     PAUSE_ENDE   end of a break
    /// for example "17;2024-03-05T07:58:00;KOMMEN". Empty lines are skipped; a line that cannot be
    /// read or names an unknown user is logged and skipped.
    ///
    /// Each stamp is booked as a stamp recorded offline (SetManualTimeStamp with an offline session
    /// of its user, the stamp's own time as the action time), with the file name as the action
    /// comment; a booking that fails is logged. A file read to its end is renamed to
    /// "name.csv.yyyyMMddHHmmss.done", so the next run does not read it again.
    /// </summary>
    public class ImportService
    {
        private const string DATEI_MUSTER = "*.csv";
        private const string ZEIT_FORMAT = "yyyy-MM-ddTHH:mm:ss";

        public ImportService()
        {
        }

        /// <summary>
        /// Books the stamp files of importDir and returns the booked stamps with their users. A
        /// missing or unset folder imports nothing.
        /// </summary>
        public ImportSyncInfo ImportBySync(string importDir)
        {
            ImportSyncInfo info = new ImportSyncInfo();
            if (String.IsNullOrWhiteSpace(importDir) || !Directory.Exists(importDir))
            {
                AppLogManager.Info("ImportBySync: Importverzeichnis nicht vorhanden: " + importDir);
                return info;
            }

            foreach (string datei in Directory.GetFiles(importDir, DATEI_MUSTER).OrderBy(d => d))
            {
                string[] zeilen = File.ReadAllLines(datei);
                for (int i = 0; i < zeilen.Length; i++)
                {
                    if (String.IsNullOrWhiteSpace(zeilen[i]))
                    {
                        continue;
                    }
                    try
                    {
                        TimeTableEntryRequest stempel = LeseZeile(zeilen[i]);
                        User user = SingletonBusinessFacade.Instance.GetUserByID(stempel.UserID);
                        // An unknown ID gives the placeholder user with ID 0.
                        if (user == null || user.ID != stempel.UserID)
                        {
                            throw new FormatException("unbekannter Benutzer " + stempel.UserID);
                        }
                        LoginInfo session = new LoginInfo { LoggedUser = user, fromOffLine = true };
                        if (SingletonBusinessFacade.Instance.SetManualTimeStamp(session, stempel, Path.GetFileName(datei)).HasValue)
                        {
                            info.zeitstempel[stempel.TimeStamp] = stempel.UserID;
                        }
                        else
                        {
                            AppLogManager.Important("ImportBySync: " + Path.GetFileName(datei) + " Zeile " + (i + 1) + " nicht gebucht");
                        }
                    }
                    catch (Exception ex)
                    {
                        AppLogManager.Error(ex, "ImportBySync: " + Path.GetFileName(datei) + " Zeile " + (i + 1) + ": " + zeilen[i]);
                    }
                }
                File.Move(datei, datei + "." + DateTime.Now.ToString("yyyyMMddHHmmss") + ".done");
            }
            return info;
        }

        /// <summary>
        /// One line of a stamp file as a request: KOMMEN/GEHEN are the start and end of the working
        /// time, PAUSE_START/PAUSE_ENDE those of a break.
        /// </summary>
        private static TimeTableEntryRequest LeseZeile(string zeile)
        {
            string[] felder = zeile.Split(';').Select(f => f.Trim()).ToArray();
            long userId;
            DateTime zeit;
            if (felder.Length != 3 || !long.TryParse(felder[0], out userId)
                || !DateTime.TryParseExact(felder[1], ZEIT_FORMAT, CultureInfo.InvariantCulture, DateTimeStyles.None, out zeit))
            {
                throw new FormatException("Zeile nicht lesbar");
            }

            TimeTableEntryRequest stempel = new TimeTableEntryRequest { UserID = userId, TimeStamp = new DateTimeOffset(zeit), IsPending = false, isFingerEntry = true };
            switch (felder[2].ToUpperInvariant())
            {
                case "KOMMEN": stempel.TypeID = (int)ZeitTyp.ZEITTYP.Arbeiten; stempel.IsStart = true; break;
                case "GEHEN": stempel.TypeID = (int)ZeitTyp.ZEITTYP.Arbeiten; stempel.IsStart = false; break;
                case "PAUSE_START": stempel.TypeID = (int)ZeitTyp.ZEITTYP.Pause; stempel.IsStart = true; break;
                case "PAUSE_ENDE": stempel.TypeID = (int)ZeitTyp.ZEITTYP.Pause; stempel.IsStart = false; break;
                default: throw new FormatException("unbekannte Stempelart " + felder[2]);
            }
            return stempel;
        }
    }
}
