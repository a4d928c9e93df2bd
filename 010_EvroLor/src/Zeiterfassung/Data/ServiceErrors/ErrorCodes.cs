namespace Evrolor.Zeiterfassung.Data.ServiceErrors
{
    /// <summary>
    /// Die hier definierten Fehlercodes werden für die Kommunikation zwischen den einzelnen Software-Komponenten von ZeitW verwendet. 
    /// Die HTTP-Fehlercodes sind wie folgt beschränkt (siehe http://de.wikipedia.org/wiki/HTTP-Statuscode):
    /// 200 Fehlerfrei
    /// 401 Unauthorized, d.h.hier kann auch signalisiert werden,
    ///   dass der jeweilige Client ein nicht verfügbares Feature bzw. einen zu alten Client verwendet
    /// 500 Generic Error, d.h. ein Server-Interner Fehheitler
    /// </summary>
    public enum ErrorCodes
    {
        #region AllgemeinerFehlercodes
        /// <summary>
        /// Es ist kein Fehler aufgetreten.
        /// </summary>
        Success = 0,
        /// <summary>
        /// Verbindung zum Server wurde nicht aufgebaut
        /// </summary>
        ServerUnreachable = 101,
        /// <summary>
        /// Der zugewiesene Server ist falsch konfiguriert,
        /// z.B. ist nicht der korrekte Port angegeben worden
        /// </summary>
        ServerConfigError = 102,
        /// <summary>
        /// Fehler auf dem Server ist aufgetreten.
        /// </summary>
        ServerError = 103,
        #endregion
        #region DatenbankbezogeneFehlercodes
        /// <summary>
        /// Der eingestellte Datenbankname ist nicht auf dem
        /// Server angelegt oder ist falsch geschrieben
        /// </summary>
        DatabaseUnreachable = 111,
        /// <summary>
        /// Genereller Datenbankzugriffsfehler.
        /// </summary>
        DatabaseError = 112,
        #endregion
        #region LizenzbezogeneFehlercodes
        /// <summary>
        /// Für den Versuch, eine Aktion auszuführen, benötigt der Client eine gültige Lizenz auf dem Server.
        /// </summary>
        LicenseNeeded = 121,

        /// <summary>
        /// Die Lizenz für den aktuellen Server ist ausgelaufen
        /// </summary>
        LicenseExpired = 122,
        #endregion
        #region AnmeldungsfehlercodesErrorCodes
        /// <summary>
        /// Das Benutzer-Konto wurde nicht gefunden.
        /// </summary>
        UnknownUser = 201,
        /// <summary>
        /// Das angegebene Passwort ist falsch.
        /// </summary>
        WrongPassword = 202,
        /// <summary>
        /// Die eingetragene (oder übermittelte) Kennung ist nicht in der Datenbank vorhanden
        /// </summary>
        UnknownNtsid = 203,
        /// <summary>
        /// Fehlercode, wenn die IsoCard falsch ist.
        /// </summary>
        wrongIsoCard = 204,
        #endregion
        #region Anmeldungsfehlercodes
        /// <summary>
        /// Der Vorgang erfordert einen gültigen Sitzungsschlüssel, es wurde aber keiner übermittelt
        /// </summary>
        LoginRequired = 211,
        /// <summary>
        /// Die angemeldete Person hat nicht genügend Rechte, die Aktion auszuführen.
        /// </summary>
        InsufficientRights = 212,
        #endregion
        #region SitzungsbezogeneFehlercodes
        /// <summary>
        /// Die Sitzung ist abgelaufen und der Sitzungsschlüssel verfällt
        /// </summary>
        SessionExpired = 221,
        #endregion
        #region BuchungsbezogeneFehlercodes
        /// <summary>
        /// Fehler für ungültige Zeitbuchung.
        /// </summary>
        InvalidTimeStampAction = 301,
        /// <summary>
        /// Zeitbuchung wurde nicht gefunden.
        /// </summary>
        TimeStampNotFound = 302,
        #endregion
        #region client-serverProtokollFehlercodes
        /// <summary>
        /// Erforderliche Parameter wurden vom Client nicht korrekt übermittelt
        /// oder der Character-Encode ist falsch
        /// </summary>
        InvalidRequestFormat = 401
        #endregion
    }
}
