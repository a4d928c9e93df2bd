/*
 * Serializable time type such as work, pause or absence. Three reserved ids mark the built-in
 * kinds, and the remaining members are display and behaviour flags. New instances start enabled,
 * visible and custom. Equality through IEquatable looks at ID alone.
 */
using System;
using System.Runtime.Serialization;

namespace Evrolor.Zeiterfassung.Data
{
	[Serializable]
	[DataContract]
	public class TimeTableType : IEquatable<TimeTableType>
	{
		/// <summary>
		/// The reserved ids: 0 is check-in/check-out, 1 a manual pause and 2 an automatic pause.
		/// </summary>
		public const int CHECKIN_CHECKOUT_TYPE_VALUE = 0;
		public const int PAUSE_TYPE_VALUE = 1;
		public const int AUTOPAUSE_VALUE = 2;

		private int _id;
		private string _name;
		private bool _isAbscence;
		private bool _isOutOfOffice;
		private bool _isEnabled = true;
		private bool _isVisible = true;
		private bool _isCustom = true;
		private bool? _syncExchange;
		private bool? _sendMail;
		private int? _foreColor;
		private int? _backColor;

		public TimeTableType()
		{
		}

		[DataMember]
		public int ID
		{
			get { return _id; }
			set { _id = value; }
		}

		[DataMember]
		public string Name
		{
			get { return _name; }
			set { _name = value; }
		}

		[DataMember]
		public bool IsAbsence
		{
			get { return _isAbscence; }
			set { _isAbscence = value; }
		}

		[DataMember]
		public bool IsOutOfOffice
		{
			get { return _isOutOfOffice; }
			set { _isOutOfOffice = value; }
		}

		[DataMember]
		public bool IsEnabled
		{
			get { return _isEnabled; }
			set { _isEnabled = value; }
		}

		[DataMember]
		public bool IsVisible
		{
			get { return _isVisible; }
			set { _isVisible = value; }
		}

		[DataMember]
		public bool IsCustom
		{
			get { return _isCustom; }
			set { _isCustom = value; }
		}

		[DataMember]
		public bool? SyncExchange
		{
			get { return _syncExchange; }
			set { _syncExchange = value; }
		}

		[DataMember]
		public bool? SendMail
		{
			get { return _sendMail; }
			set { _sendMail = value; }
		}

		[DataMember]
		public int? ForeColor
		{
			get { return _foreColor; }
			set { _foreColor = value; }
		}

		[DataMember]
		public int? BackColor
		{
			get { return _backColor; }
			set { _backColor = value; }
		}

		/// <summary>
		/// True only when ID is 0.
		/// </summary>
		public bool IsCheckInOut
		{
			get { return ID == CHECKIN_CHECKOUT_TYPE_VALUE; }
		}

		/// <summary>
		/// Only ID 1 counts here. An automatic pause (2) does not, unlike Zeitbuchung.IsPause,
		/// which accepts both.
		/// </summary>
		public bool IsPause
		{
			get { return ID == PAUSE_TYPE_VALUE; }
		}

		public override string ToString()
		{
			return _name;
		}

		/// <summary>
		/// Compares ID alone, and a null argument throws NullReferenceException. Equals(object), ==
		/// and GetHashCode are not overridden, so they keep reference semantics.
		/// </summary>
		public bool Equals(TimeTableType other)
		{
			return ID == other.ID;
		}
	}
}
