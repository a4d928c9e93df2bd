/*
 * Snapshot of a user's time-tracking state for transfer. It holds the last check-in/out entry, the
 * last stamp, the running project and pause interruption. The derived properties answer whether
 * the user is at work, out of office or on a project.
 */
using System;
using System.Runtime.Serialization;

namespace Evrolor.Zeiterfassung.Data
{
	[Serializable]
	[DataContract]
	[KnownType(typeof(DateTimeOffset))]
	public class UserStatus
	{
		[DataMember]
		public LoginInfo LoginStatus { get; set; }

		private TimeTableEntry lastCheck;
		[DataMember]
		public TimeTableEntry LastCheck
		{
			get { return lastCheck; }
			set
			{
				lastCheck = value;
			}
		}
		[DataMember]
		public TimeTableEntry LastStamp { get; set; }

		/// <summary>
		/// A type is returned only when the last stamp is a start of a type other than
		/// check-in/check-out. Otherwise the result is null.
		/// </summary>
		public TimeTableType InType
		{
			get
			{
				if (LastStamp != null && LastStamp.Type.ID != TimeTableType.CHECKIN_CHECKOUT_TYPE_VALUE &&
					LastStamp.IsStart)
				{
					return LastStamp.Type;
				}
				return null;
			}
		}

		[DataMember]
		public TimeTableProject RunningProject { get; set; }
		/// <summary>
		/// This property has no DataMember, so it is not carried by the data contract.
		/// </summary>
		public long CurrentKundeID { get; set; }
		[DataMember]
		public bool IsPauseInterrupted { get; set; }
		[DataMember]
		public TimeTableType InterruptedType { get; set; }


		public bool AtWork
		{
			get { return LastCheck != null && LastCheck.IsStart; }
		}

		public bool OutOfOffice
		{
			// Not being at work counts as out of office, and so does being at work inside a type
			// flagged IsOutOfOffice.
			get { return !AtWork || (InType != null && InType.IsOutOfOffice); }
		}

		public bool IsProjectActive
		{
			get { return RunningProject != null && RunningProject.ID != 0; }
		}

	}
}
