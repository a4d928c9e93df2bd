/*
 * Internal contract for a recorded action: its ID, the user and offset timestamp that started it,
 * the source application, device name, IP address and device type, and a comment.
 */
using EvroLor.Utils;
using System;

namespace Evrolor.Zeiterfassung.Data
{
    internal interface IAction
    {
        long ID { set; get; }
        long ActionInitiatedUserID { set; get; }
        DateTimeOffset ActionInitiatedTimeStamp { set; get; }
        String SourceApplicationInfo { set; get; }
        String SourceDeviceName { set; get; }
        String SourceIpaddress { set; get; }
        AppGeretTyp SourceGeretTyp { set; get; }
        String Comment { set; get; }
    }
}
