using System;
using System.Runtime.Serialization;
using Evrolor.Common.Core.Zeiterfassung.Interfaces;
using Evrolor.Common.Core.Zeiterfassung.Validation;
using Evrolor.Common;
using Evrolor.Common.Validation;
using System.Xml.Serialization;
using Evrolor.Zeiterfassung.Data;


namespace Evrolor.Common.Core.Zeiterfassung
{
    [Serializable]
    [DataContract]
    [KnownType(typeof(DateTimeOffset))]
    public class TimeTableEntry : IHyperlinkObject
    {
        [DataMember]
        public long ID 
        {
            get;
            set; 
        }
        [DataMember]
        public long UserID 
        { 
            get; 
            set; 
        }
        [DataMember]
        public TimeTableType Type 
        { 
            get; 
            set; 
        }
        [DataMember]
        public DateTimeOffset TimeStamp 
        { 
            get; 
            set; 
        }
        /// <summary>
        /// The getter truncates TimeStamp to whole milliseconds and adds the offset from
        /// GetSortingDeltaInTicks. The setter passes the value through
        /// DateTimeUtil.RoundToMilliseconds into TimeStamp. Reading requires Type to be set.
        /// </summary>
        [XmlIgnore]
        public DateTimeOffset DBTimeStamp
        {
            get
            {
                return DateTimeUtil.TruncateToMilliseconds(this.TimeStamp).AddTicks(GetSortingDeltaInTicks());
            }
            set
            {
                this.TimeStamp = DateTimeUtil.RoundToMilliseconds(value);
            }
        }

        /// <summary>
        /// There are 10000 ticks per millisecond. Check-in start gets -2000 ticks, check-out end
        /// +2000, other start +1000 and other end -1000. So within one millisecond the order is
        /// check-in, other end, other start, check-out; the divisor is never zero.
        /// </summary>
        private long GetSortingDeltaInTicks()
        {
            int divisor;
            if (IsCheckInOut)
            {
                divisor = (IsStart ? -1 : 1) * 5;
            }
            else
            {
                divisor = (IsStart ? 1 : -1) * 10;
            }

            return 10000L / divisor;
        }

        [DataMember]
        public bool IsStart
        {
            get;
            set;
        }

        [DataMember]
        public TimeTableProject Project
        {
            get;
            set;
        }

        [DataMember]
        public int ProcessID
        {
            get;
            set;
        }

        [DataMember]
        public bool IsProcessed 
        { 
            get; 
            set; 
        }
        [DataMember]
        public bool IsSynchronized
        {
            get;
            set;
        }
        [DataMember]
        public bool IsDeleted
        {
            get;
            set;
        }
        [DataMember]
        public bool IsPending
        {
            get;
            set;
        }
        [DataMember]
        public long ManuallySetByID 
        {
            get; 
            set;
        }
        [DataMember]
        public DateTimeOffset ManuallySetDate 
        {
            get; 
            set; 
        }
        [DataMember]
        public string Comment 
        { 
            get; 
            set; 
        }

        [DataMember]
        public long KundeID
        {
            get;
            set;
        }

        [DataMember]
        public bool AutoWorktime
        {
            get; 
            set; 
        }

        /// <summary>
        /// The initializer gives new instances true. DataContractSerializer creates objects without
        /// running constructors or initializers, so a deserialized entry takes IsValid from the
        /// data.
        /// </summary>
        [DataMember]
        public bool IsValid { get; set; } = true;



        public bool IsCheckInOut 
        {
            get
            {
                return Type.IsCheckInOut;
            }
        }

        public bool IsPause 
        {
            get
            {
                return Type.IsPause;
            }
        }

        /// <summary>
        /// Gives the type name, then "(start)" or "(end)", then "at" and TimeStamp in the "u"
        /// format, yyyy-MM-dd HH:mm:ssZ, converted to UTC.
        /// </summary>
        public override string ToString()
        {
            return this.Type.ToString() + " (" + (IsStart ? "start" : "end") + ") at " + this.TimeStamp.ToString("u");
        }

        public Uri GetBaseUri()
        {
            string relUri = "object/entry/"
                + SerializationUtil.SerializeForUrl(this.ID, "g");

            return new UriBuilder("aze", "local", -1, relUri, string.Empty).Uri;
        }
    }
}
