/*
 * Defines three data-contract types: two credential shapes, one by Name and one by numeric ID,
 * each with a password, and LoginInfo, which records method, user, timeout, source device and
 * address, versions and SessionID. SourceApplicationInfo returns an explicitly set text or, when
 * that is blank, composes one from SoftwareTyp and the two version strings. Members without
 * DataMember, namely PassTemp, TimeStamp, fromOffLine and isoCardId, are left out of data-contract
 * serialization.
 */
using EvroLor.Utils;
using Evrolor.Zeiterfassung.Data;
using System;
using System.Net;
using System.Runtime.Serialization;

namespace Evrolor.Zeiterfassung.Data
{
    [Serializable]
    [DataContract]
    public class ManualLoginCredentials
    {
        [DataMember]
        public String Name { get; set; }

        [DataMember]
        public String Password { get; set; }
    }

    [Serializable]
    [DataContract]
    public class DirectLoginCredentials
    {
        [DataMember]
        public UInt64 ID { get; set; }

        [DataMember]
        public String Password { get; set; }

    }

    [Serializable]
    [DataContract]
    public class LoginInfo
    {
        [DataMember]
        public LoginMethod Method { get; set; }

        /// <summary>
        /// These initializers run only for objects created with new. DataContractSerializer skips
        /// them, so a member missing from the received data stays null, or false for
        /// MasterApplication.
        /// </summary>
        [DataMember]
        public String SourceDeviceName { get; set; } = "";

        [DataMember]
        public User LoggedUser { get; set; }

        [DataMember]
        public DateTime Timeout { get; set; }

        [DataMember]
        public String SourceIpaddress { get; set; } = "";

        [DataMember]
        public String ClientVersion { get; set; } = "";

        [DataMember]
        public String ServerVersion { get; set; } = "";

        [DataMember]
        public String SessionID { get; set; }

        /// <summary>
        /// SourceIPAddress wraps this value in a new IPAddress on each read; that constructor
        /// throws for values outside 0 to 0xFFFFFFFF.
        /// </summary>
        [DataMember]
        public long SourceIPData { get; set; }

        public IPAddress SourceIPAddress
        {
            get
            {
                return new IPAddress(SourceIPData);
            }
        }

        [DataMember]
        public bool MasterApplication { get; set; } = true;

        [DataMember]
        private String sourceApplicationInfo = "";

        [DataMember]
        public String SourceApplicationInfo
        {
            get {

                // A blank stored text falls back to a composed one. With SoftwareTyp NOT_SET it is
                // just "(Web v", ServerVersion and ")"; otherwise the SoftwareTyp name, " v" and
                // ClientVersion come before that part.
                if (String.IsNullOrWhiteSpace(sourceApplicationInfo))
                {
                    if (this.SoftwareTyp == AppSoftwareTyp.NOT_SET)
                    {
                        return ""
                               + "(Web v" + this.ServerVersion + ")";

                    }
                    else
                    {
                        return "" + this.SoftwareTyp.ToString() + " v" + this.ClientVersion + " (Web v" + this.ServerVersion + ")";
                    }
                   
                }
                else
                {
                    return sourceApplicationInfo;
                }
            
            }
            set { sourceApplicationInfo = value; }
        }

        [DataMember]
        public AppSoftwareTyp SoftwareTyp { get; set; }

        [DataMember]
        public AppGeretTyp SourceGeretTyp { get; set; }


        public string PassTemp { get; set; }
        public DateTimeOffset? TimeStamp { get; set; }
        public bool fromOffLine { get; set; }
        public long isoCardId { get; set; }
    }
}
