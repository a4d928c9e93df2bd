using System;
using System.Runtime.Serialization;

namespace Evrolor.Zeiterfassung.Data
{
	/// <summary>
	/// Ein einzelner Feiertag
	/// </summary>
	[Serializable]
	[DataContract]
	public class TimeTableHoliday
	{
		/// <summary>
		/// Der Name des Feiertages
		/// </summary>
		[DataMember]
		public string Name { get; set; }
		/// <summary>
		/// Der Faktor der für die Arbeitszeit des betreffenden Tages anzuwenden ist
		/// </summary>
		[DataMember]
		public double Multiplier { get; set; }
		/// <summary>
		/// true, wenn dies ein Arbeitstag ist
		/// </summary>
		public bool IsWorkDay
		{
			get { return this.Multiplier > 0; }
		}
	}
}
