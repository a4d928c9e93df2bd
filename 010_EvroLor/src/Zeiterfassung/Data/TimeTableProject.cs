/*
 * Serializable description of a project that time can be booked on: its id, name, category flags,
 * display colours and mail and Exchange switches. Many flags are nullable, unlike the non-nullable
 * ones on TimeTableType. The computed IsEmptyProject carries no DataMember, so it is left out of
 * the data contract and recalculated from ID.
 */
using System;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace Evrolor.Zeiterfassung.Data
{
	[Serializable]
	[DataContract]
	public class TimeTableProject
	{
		private int _id;
		private string _name;
		private bool? _isAbscence;
		private bool? _isOutOfOffice;
		private bool _isEnabled;
		private bool _isVisible;
		private bool? _isCustom;
		private bool? _syncExchange;
		private bool? _sendMail;
		private int? _foreColor;
		private int? _backColor;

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
		public bool? IsAbsence
		{
			get { return _isAbscence; }
			set { _isAbscence = value; }
		}

		[DataMember]
		public bool? IsOutOfOffice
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
		public bool? IsCustom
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


		public bool IsEmptyProject
		{
			// ID 0 marks "no project". UserStatus.IsProjectActive uses the same test.
			get { return ID == 0; }
		}


		public override string ToString()
		{
			// Returns the name, which may be null if it was never set.
			return _name;
		}
	}
}
