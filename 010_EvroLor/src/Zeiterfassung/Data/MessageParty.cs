using System;
using EvroLor.Utils.Data.BL;

namespace Evrolor.Zeiterfassung.Data
{
	/// <summary>
	/// Ein Teilnehmer an einer Nachricht
	/// </summary>
	public class MessageParty
	{
		/// <summary>
		/// Privater Constructor, nutze die statischen Methoden
		/// </summary>
		private MessageParty()
		{
		}

		/// <summary>
		/// Die Art des Teilnehmer
		/// </summary>
		public MessagePartyType Type { get; set; }
		/// <summary>
		/// Der User des Teilnehmer
		/// </summary>
		public long? UserID { get; set; }
		/// <summary>
		/// Die Org Unit des Teilnehmer
		/// </summary>
		public int? OrgUnitID { get; set; }
		/// <summary>
		/// ID in der DB, je nach Type
		/// </summary>
		public long? DBID
		{
			get
			{
				// For OrgUnit the int ID is widened to long, and null stays null. Every other type
				// returns UserID, which is null for System and Admins.
				return this.Type == MessagePartyType.OrgUnit ? ((this.OrgUnitID == null) ? (long?)null : (long)(int)this.OrgUnitID) : this.UserID;
			}
		}

		/// <summary>
		/// Liefert einen Teilnehmer für einen einzelnen Benutzer
		/// </summary>
		/// <param name="userID"></param>
		/// <returns></returns>
		public static MessageParty ForSingleUser(long userID)
		{
			return new MessageParty() { Type = MessagePartyType.User, UserID = userID };
		}

		/// <summary>
		/// Liefert einen Teilnehmer für eine einzelne Org Unit
		/// </summary>
		/// <param name="unitID"></param>
		/// <returns></returns>
		public static MessageParty ForOrgUnit(int unitID)
		{
			return new MessageParty() { Type = MessagePartyType.OrgUnit, OrgUnitID = unitID };
		}

		/// <summary>
		/// Liefert einen Teilnehmer für die TimeTable versandten Nachrichten
		/// </summary>
		/// <returns></returns>
		public static MessageParty ForSystem()
		{
			return new MessageParty() { Type = MessagePartyType.System };
		}

		/// <summary>
		/// Liefert einen Teilnehmer für alle Admins (z.B. erhalten TT Error Mails)
		/// </summary>
		/// <returns></returns>
		public static MessageParty ForAdmins()
		{
			return new MessageParty() { Type = MessagePartyType.Admins };
		}

		/// <summary>
		/// Liefert einen Teilnehmer für alle Leader dieses Users (alle Vorgesetzten, Organisationsstruktur)
		/// </summary>
		/// <param name="userID"></param>
		/// <returns></returns>
		public static MessageParty ForAllLeadersOfUser(long userID)
		{
			return new MessageParty() { Type = MessagePartyType.AllLeadersForUser, UserID = userID };
		}

		/// <summary>
		/// Liefert einen Teilnehmer für den Vorgesetzten dieses Users (ein Vorgesetzter, Organisationsstruktur)
		/// </summary>
		/// <param name="userID"></param>
		/// <returns></returns>
		public static MessageParty ForFirstLeaderOfUser(long userID)
		{
			return new MessageParty() { Type = MessagePartyType.FirstLeaderForUser, UserID = userID };
		}

		/// <summary>
		/// Liefert einen Teilnehmer anhand der Daten aus der DB
		/// </summary>
		/// <param name="dbType"></param>
		/// <param name="dbID"></param>
		/// <returns></returns>
		public static MessageParty ForDBData(int dbType, long? dbID)
		{
			// This is the inverse of Type plus DBID. For user and org-unit types dbID must not be
			// null, otherwise .Value throws.
			switch ((MessagePartyType)dbType)
			{
				case MessagePartyType.System: return ForSystem();
				case MessagePartyType.Admins: return ForAdmins();
				case MessagePartyType.User: return ForSingleUser(dbID.Value);
				// The ID is narrowed to int; values outside the int range are not preserved.
				case MessagePartyType.OrgUnit: return ForOrgUnit((int)dbID.Value);
				case MessagePartyType.AllLeadersForUser: return ForAllLeadersOfUser(dbID.Value);
				case MessagePartyType.FirstLeaderForUser: return ForFirstLeaderOfUser(dbID.Value);
				default:
					// Unknown type values are logged and then rejected instead of returning a
					// default party.
					AppLogManager.Error("DBType is not recognized");
					throw new ArgumentException("DBType is not recognized");
			}
		}
	}
}
