using System;
using System.Runtime.Serialization;
using Evrolor.Zeiterfassung.Data.Interfaces;
using Evrolor.Common;

namespace Evrolor.Zeiterfassung.Data
{
	/// <summary>
	/// Beschreibt alle Aktionen, die dieses Objekt betreffen
	/// </summary>
	[Serializable]
	[DataContract]
	public class TimeTableAction : IAction, IHyperlinkObject
	{
		/// <summary>
		/// Der DB-ID dieser Aktion
		/// </summary>
		[DataMember]
		public long ID { get; set; }
		/// <summary>
		/// Der Action Type dieser Aktion
		/// </summary>
		[DataMember]
		public TimeTableActionTypes ActionType { get; set; }
		/// <summary>
		/// Der Action State dieser Aktion. Über diesen können mehrstufige Genehmigungsaktionen durchgeführt werden.
		/// </summary>
		[DataMember]
		public TimeTableActionStates ActionState { get; set; }
		/// <summary>
		/// Der User, der diese Aktion in Gang gebracht hat (und in der Regel ein Thema betroffen ist)
		/// </summary>
		[DataMember]
		public long ActionInitiatedUserID { get; set; }
		/// <summary>
		/// Zeitpunkt, wann diese Aktion in Gang gebracht wurde
		/// </summary>
		[DataMember]
		public DateTimeOffset ActionInitiatedTimeStamp { get; set; }
		/// <summary>
		/// Der User, der tätig wurde
		/// </summary>
		[DataMember]
		public long ActionDecidedUserID { get; set; }
		/// <summary>
		/// Zeitpunkt, wo diese Aktion beschieden bzw. für erledigt erklärt wurde
		/// </summary>
		[DataMember]
		public DateTimeOffset? ActionDecidedDateTime { get; set; }
		/// <summary>
		/// Der User, der für die Anzeige am relevantesten ist
		/// </summary>
		public long DisplayUserID
		{ get
			{
				// Any state other than Pending, including the approval steps ApprovedAL and
				// ApprovedHR, shows the deciding user rather than the initiator.
				if (ActionState != TimeTableActionStates.Pending)
				{
					return ActionDecidedUserID;
				}
				else
				{
					return ActionInitiatedUserID;
				}
			}
		}
		/// <summary>
		/// Das DateTime, das für die Anzeige am relevantesten ist
		/// </summary>
		public DateTimeOffset? DisplayDateTime
		{
			get
			{
				// Same rule as DisplayUserID; a non-pending action with no ActionDecidedDateTime
				// set yields null here.
				if (ActionState != TimeTableActionStates.Pending)
				{
					return ActionDecidedDateTime;
				}
				else
				{
					return ActionInitiatedTimeStamp;
				}
			}
		}
		/// <summary>
		/// Für eine einzelne Zeitbuchung: Die ID des Zeiteintrages
		/// </summary>
		[DataMember]
		public long TimeTableEntryID { get; set; }
		/// <summary>
		/// Für eine einzelne Zeitbuchung: Der User, wo diese Zeitbuchung passiert sein soll (und sollte mit dem UserID des Entries übereinstimmen)
		/// </summary>
		[DataMember]
		public long TargetUserID { get; set; }
		/// <summary>
		/// Für eine einzelne Zeitbuchung: Alter Wert
		/// </summary>
		[DataMember]
		public DateTimeOffset? OldEntryValue { get; set; }
		/// <summary>
		/// Für eine einzelne Zeitbuchung: Neuer Wert
		/// </summary>
		[DataMember]
		public DateTimeOffset? NewEntryValue { get; set; }
		/// <summary>
		/// Der Kommentar für die Änderung
		/// </summary>
		[DataMember]
		public string Comment { get; set; } = string.Empty;
		/// <summary>
		/// Die IP Adresse (als Binary), von wo aus diese Aktion gestartet wurde
		/// </summary>
		[DataMember]
		public long SourceIPData { get; set; }
		/// <summary>
		/// Version des Clients (WinApp) von dem Aktion ausgeführt wurde
		/// </summary>
		[DataMember]
		public string ClientVersion { get; set; } = "";
		/// <summary>
		/// Version des Servers von dem Aktion ausgeführt wurde
		/// </summary>
		[DataMember]
		public string ServerVersion { get; set; } = "";
		/// <summary>
		/// The backing field itself is the data member, so a stored value survives serialization
		/// and takes precedence over the composed text below.
		/// </summary>
		[DataMember]
		private string sourceApplicationInfo = "";
		/// <summary>
		/// Die Version des Programmes, von wo aus diese Aktion gestartet wurde
		/// </summary>
		public string SourceApplicationInfo {
			get {
				// Only when nothing was stored is the text built from SoftwareTyp, ClientVersion
				// and ServerVersion, e.g. a ClientVersion of "2.1" and a ServerVersion of "5.0"
				// give the SoftwareTyp name, then " v2.1 (Web v5.0)".
				if (string.IsNullOrWhiteSpace(sourceApplicationInfo)) {
					if (SoftwareTyp != EvroLor.Utils.AppSoftwareTyp.Zeiterfassung) {
						if (string.IsNullOrEmpty(ServerVersion)) return SoftwareTyp.ToString() + " v" + ClientVersion;
						else return SoftwareTyp.ToString() + " v" + ClientVersion + " (Web v" + ServerVersion + ")";
					} else {
						// For AppSoftwareTyp.Zeiterfassung no client part is shown, so the result
						// is empty unless a ServerVersion exists.
						if (string.IsNullOrEmpty(ServerVersion)) return "";
						else return "(Web v" + ServerVersion + ")";
					}
				} else {
					return sourceApplicationInfo;
				}
			} set { sourceApplicationInfo = value; } }
		/// <summary>
		/// Der Type der Software-Anwendung, die für diese Aktion verantwortlich ist
		/// </summary>
		[DataMember]
		public EvroLor.Utils.AppSoftwareTyp SoftwareTyp { get; set; }
		/// <summary>
		/// Der Name der Device, von wo aus dieser Aktion gestartet wurde
		/// </summary>
		[DataMember]
		public string SourceDeviceName { get; set; }
		/// <summary>
		/// Die IP Adresse, von wo aus diese Aktion gestartet wurde
		/// </summary>
		[DataMember]
		public string SourceIpaddress { get; set; }
		/// <summary>
		/// Der Geräte-Type, von wo aus diese Aktion gestartet wurde
		/// </summary>
		[DataMember]
		public EvroLor.Utils.AppGeretTyp SourceGeretTyp { get; set; }

		/// <summary>
		/// Gets the base URI for the hyperlink object without any query
		/// </summary>
		/// <returns></returns>
		public Uri GetBaseUri() {
			// Links use the scheme "aze" with host "local" and port -1, which leaves the port out
			// of the URI.
			var subUrl = "object/entryaction/" + ID.SerializeForUrl("g");
			var uriBuilder = new UriBuilder("aze", "local", -1, subUrl, "");
			return uriBuilder.Uri;
		}
	}
}
