using System;

namespace Evrolor.Common.PersonalAkte
{
    public class GruppeHasUser
    {
        public GruppeHasUser(int sicherGruppeId, UInt64 userId, string sqlGuid)
        {
            // Runs before the properties are set, so GetGuid sees 0 and 0. A mismatch returns
            // early and leaves both ids at 0.
            this.IsCorrupted = sqlGuid != this.GetGuid();

            if (this.IsCorrupted) return;
            this.SicherGruppeId = sicherGruppeId;
            this.UserId = userId;
        }
        public int SicherGruppeId { get; set; }
        public UInt64 UserId { get; set; }
        public bool IsCorrupted { get; set; }

        public string GetGuid()
        {
            return GetGuid(SicherGruppeId, UserId);
        }

        public static string GetGuid(int sicherGruppeId, UInt64 userId)
        {
            return "";
        }
    }
}
