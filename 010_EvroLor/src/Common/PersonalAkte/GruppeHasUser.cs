using System;

namespace Evrolor.Common.PersonalAkte
{
    public class GruppeHasUser
    {
        public GruppeHasUser(int sicherGruppeId, UInt64 userId, string sqlGuid)
        {
            // Checks the stored guid against the passed ids. A mismatch returns
            // early and leaves both ids at 0.
            this.IsCorrupted = sqlGuid != GetGuid(sicherGruppeId, userId);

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
