using System;
using System.Runtime.Serialization;

namespace Evrolor.Zeiterfassung.Data
{
	/// <summary>
	/// Eine Nachricht zwischen Usern, die ggf. auch Erinnerungsfunktionalität enthält
	/// </summary>
	[DataContract]
	public class TimeTableMessage
	{
		/// <summary>
		/// Die ID dieser Nachricht in der DB
		/// </summary>
		[DataMember]
		public long ID { get; set; }
		/// <summary>
		/// Der Nachrichtentyp dieser Nachricht
		/// </summary>
		[DataMember]
		public MessageType Type { get; set; }

		/// <summary>
		/// Der Empfänger dieser Nachricht
		/// </summary>
		[DataMember]
		public MessageParty RecipientParty { get; set; }

		/// <summary>
		/// Der Sender dieser Nachricht
		/// </summary>
		[DataMember]
		public MessageParty SenderParty { get; set; }
		/// <summary>
		/// Der Text dieser Nachricht
		/// </summary>
		[DataMember]
		[Obsolete]
		public string MessageText { get; set; }
		/// <summary>
		/// Der Betreff dieser Nachricht
		/// </summary>
		[DataMember]
		[Obsolete]
		public string MessageSubject { get; set; }
		/// <summary>
		/// Das angehängte Object dieser Nachricht
		/// </summary>
		[DataMember]
		public MessageLinkedObject LinkedObject { get; set; }
		/// <summary>
		/// Die priorität dieser Nachricht
		/// </summary>
		[DataMember]
		public MessageUrgencyLevel UrgencyLevel { get; set; }
		/// <summary>
		/// Datum, wann diese Nachricht erstellt wurde
		/// </summary>
		[DataMember]
		public DateTimeOffset CreationDate { get; set; }
		/// <summary>
		/// true, wenn diese Nachricht versandt wurde
		/// </summary>
		[DataMember]
		public bool IsSent { get => SentDate != null; private set { } }
		/// <summary>
		/// Datum, wenn diese Nachricht versandt wurde
		/// </summary>
		[DataMember]
		public DateTimeOffset? SentDate { get; set; }
		/// <summary>
		/// true, wenn diese Nachricht gelesen wurde
		/// </summary>
		[DataMember]
		public bool IsRead { get => ReadDate != null; private set { } }
		/// <summary>
		/// Datum, wenn diese Nachricht gelesen wurde
		/// </summary>
		[DataMember]
		public DateTimeOffset? ReadDate { get; set; }
		/// <summary>
		/// true, wenn diese Nachricht bearbeitet wurde
		/// </summary>
		[DataMember]
		public bool IsActedOn { get => ActedOnDate != null; private set { } }
		/// <summary>
		/// Datum, wenn diese Nachricht bearbeitet wurde
		/// </summary>
		[DataMember]
		public DateTimeOffset? ActedOnDate { get; set; }
		/// <summary>
		/// true, wenn diese Nachricht "überholt" wurde
		/// </summary>
		[DataMember]
		public bool IsObsolete { get => ObsoletionDate != null; private set { } }
		/// <summary>
		/// Datum, wenn diese Nachricht "überholt" wurde
		/// </summary>
		[DataMember]
		public DateTimeOffset? ObsoletionDate { get; set; }
	}
}
