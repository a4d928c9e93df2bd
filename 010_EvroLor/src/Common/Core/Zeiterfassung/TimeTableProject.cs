/*
 * Serializable settings of a time project: id, name, enabled and visible flags, optional absence,
 * out-of-office, custom, sync and mail flags, and optional colors. Each value is kept in a private
 * field behind a plain property.
 */
using System;
using System.Runtime.Serialization;


namespace Evrolor.Common.Core.Zeiterfassung
{
    [Serializable]
    [DataContract]
    public class TimeTableProject
    {
        private int _id;
        private string _name;
        /// <summary>
        /// The nullable flags hold null when no value was set, unlike the plain bool fields, which
        /// start false.
        /// </summary>
        private bool? _isAbscence;
        private bool? _isOutOfOffice;
        /// <summary>
        /// IsEnabled and IsVisible start false here, while TimeTableType starts the same flags
        /// true.
        /// </summary>
        private bool _isEnabled;
        private bool _isVisible;
        private bool? _isCustom;
        private bool? _syncExchange;
        private bool? _sendMail;
        private int? _foreColor;
        private int? _backColor;




        /// <summary>
        /// ID is the only value IsEmptyProject looks at.
        /// </summary>
        [DataMember]
        public int ID
        {
            get { return this._id; }
            set
            {
                this._id = value;
            }
        }
        [DataMember]
        public string Name
        {
            get { return this._name; }
            set
            {
                this._name = value;
            }
        }
        /// <summary>
        /// Backed by _isAbscence and serialized under the member name IsAbsence.
        /// </summary>
        [DataMember]
        public bool? IsAbsence
        {
            get { return this._isAbscence; }
            set
            {
                this._isAbscence = value;
            }
        }
        [DataMember]
        public bool? IsOutOfOffice
        {
            get { return this._isOutOfOffice; }
            set
            {
                this._isOutOfOffice = value;
            }
        }
        [DataMember]
        public bool IsEnabled
        {
            get { return this._isEnabled; }
            set
            {
                this._isEnabled = value;
            }
        }
        [DataMember]
        public bool IsVisible
        {
            get { return this._isVisible; }
            set
            {
                this._isVisible = value;
            }
        }
        [DataMember]
        public bool? IsCustom
        {
            get { return this._isCustom; }
            set
            {
                this._isCustom = value;
            }
        }
        [DataMember]
        public bool? SyncExchange
        {
            get { return this._syncExchange; }
            set
            {
                this._syncExchange = value;
            }
        }
        [DataMember]
        public bool? SendMail
        {
            get
            {
                return this._sendMail;
            }
            set
            {
                this._sendMail = value;
            }
        }

        [DataMember]
        public int? ForeColor
        {
            get
            {
                return this._foreColor;
            }
            set
            {
                this._foreColor = value;
            }
        }
        [DataMember]
        public int? BackColor
        {
            get
            {
                return this._backColor;
            }
            set
            {
                this._backColor = value;
            }
        }

        /// <summary>
        /// True only for ID 0, which is also the value a new instance starts with. It has no
        /// DataMember attribute, so it is computed on read rather than serialized.
        /// </summary>
        public Boolean IsEmptyProject
        {
            get { return this.ID == 0; }
        }

        /// <summary>
        /// Returns the name, which is null until Name is set.
        /// </summary>
        public override string ToString()
        {
            return this._name;
        }
    }
}
