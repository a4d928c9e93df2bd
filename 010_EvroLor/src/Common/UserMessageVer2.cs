/*
 * Extends UserMessage with a read-state flag and a display string. The constructor copies the
 * listed fields from an existing message.
 */
using System;

namespace Evrolor.Common
{
    public class UserMessageVer2 : EvroLor.Utils.UserMessage
    {

        public bool IsUnread
        {
            get
            {
                // MsgRead still at the default DateTime value means the message has never been
                // read.
                if (MsgRead == new DateTime(1, 1, 1))
                {
                    return true;
                }
                return false;
            }
        }

        /// <summary>
        /// Not filled by the constructor, so it stays null until set.
        /// </summary>
        public string StringMsgRead
        {
            get;
            set;
        }
        public UserMessageVer2(EvroLor.Utils.UserMessage message)
        {
            ID = message.ID;
            FromUser = message.FromUser;
            ToUser = message.ToUser;
            MsgDate = message.MsgDate;
            Subject = message.Subject;
            Body = message.Body;
            MsgRead = message.MsgRead;
            MsgSentMail = message.MsgSentMail;
            CalEntry = message.CalEntry;
            ShowActionLinks = message.ShowActionLinks;
        }

    }
}
