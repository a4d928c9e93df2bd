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
    /// for example "17;2024-03-05T07:58:00;KOMMEN". Empty lines are skipped. A line that cannot be
    /// read, names an unknown user or holds a stamp already booked (same user, kind and second) is
    /// logged and skipped.
    ///
    /// Each stamp is booked as a stamp recorded offline (SetManualTimeStamp with an offline session
    /// of its user, the stamp's own time as the action time), with the file name as the action
    /// comment. A file read to its end is renamed to "name.csv.yyyyMMddHHmmss.done", so the next run
    /// does not book it again. A file with a line whose booking failed (e.g. the database refused it)
    /// keeps its name: the next run reads it again, books that line and skips the lines booked
    /// before as already booked.
    /// </summary>
    public class ImportService
    {
        private const string DATEI_MUSTER = "*.csv";
        private const string ZEIT_FORMAT = "yyyy-MM-ddTHH:mm:ss";

        /// <summary>
        /// Books the stamp files of importDir and returns the booked stamps with their users. A
        /// missing or unset folder imports nothing.
        /// </summary>
        public static ImportSyncInfo ImportBySync(string importDir)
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
                bool buchungFehlgeschlagen = false;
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
                        // A stamp of the same kind in the same second is already booked, e.g. from a
                        // file delivered twice.
                        if (ZeitstempelService.GetTimeStampsInTimeRange(user, stempel.TimeStamp.AddSeconds(-1), stempel.TimeStamp.AddSeconds(1))
                            .Any(e => e.Type.ID == stempel.TypeID && e.IsStart == stempel.IsStart))
                        {
                            AppLogManager.Info("ImportBySync: " + Path.GetFileName(datei) + " Zeile " + (i + 1) + " bereits gebucht");
                            continue;
                        }
                        LoginInfo session = new LoginInfo { LoggedUser = user, fromOffLine = true };
                        if (SingletonBusinessFacade.Instance.SetManualTimeStamp(session, stempel, Path.GetFileName(datei)).HasValue)
                        {
                            info.zeitstempel[stempel.TimeStamp] = stempel.UserID;
                        }
                        else
                        {
                            AppLogManager.Important("ImportBySync: " + Path.GetFileName(datei) + " Zeile " + (i + 1) + " nicht gebucht");
                            buchungFehlgeschlagen = true;
                        }
                    }
                    catch (FormatException ex)
                    {
                        AppLogManager.Error(ex, "ImportBySync: " + Path.GetFileName(datei) + " Zeile " + (i + 1) + ": " + zeilen[i]);
                    }
                    catch (Exception ex)
                    {
                        AppLogManager.Error(ex, "ImportBySync: " + Path.GetFileName(datei) + " Zeile " + (i + 1) + ": " + zeilen[i]);
                        buchungFehlgeschlagen = true;
                    }
                }
                if (buchungFehlgeschlagen)
                {
                    AppLogManager.Important("ImportBySync: " + Path.GetFileName(datei) + " bleibt für den nächsten Lauf liegen (nicht alle Zeilen gebucht)");
                    continue;
                }
                File.Move(datei, datei + "." + DateTime.Now.ToString("yyyyMMddHHmmss") + ".done");
            }
            return info;
        }

        /// <summary>
        /// One line of a stamp file as a request: KOMMEN/GEHEN are the start and end of the working
        /// time (type 0), PAUSE_START/PAUSE_ENDE those of a break (type 1).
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
                case "KOMMEN": stempel.TypeID = 0; stempel.IsStart = true; break;
                case "GEHEN": stempel.TypeID = 0; stempel.IsStart = false; break;
                case "PAUSE_START": stempel.TypeID = 1; stempel.IsStart = true; break;
                case "PAUSE_ENDE": stempel.TypeID = 1; stempel.IsStart = false; break;
                default: throw new FormatException("unbekannte Stempelart " + felder[2]);
            }
            return stempel;
        }
    }
}
