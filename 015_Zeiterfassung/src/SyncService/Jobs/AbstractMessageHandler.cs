using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Mail;
using System.Text;
using System.Threading.Tasks;
using Evrolor.Zeiterfassung.Data;
using Evrolor.Zeiterfassung.Logic;
using Common.Logging;
using Quartz;

namespace Zeiterfassung.SyncService.Jobs
{
    /// <summary>
    /// Base of the sync service's jobs. Quartz 3 runs a job through the task-based IJob.Execute;
    /// the jobs override the void Execute they were written with. The ProcessMsg4* methods mail a
    /// message of the facade to its recipients and mark it sent. The scheduler's one worker thread
    /// runs one job at a time, and a job never runs twice at once.
    /// </summary>
    [DisallowConcurrentExecution]
    public abstract class AbstractMessageHandler : IJob
    {
        private static readonly ILog Log = LogManager.GetLogger(typeof(AbstractMessageHandler));

        Task IJob.Execute(IJobExecutionContext context)
        {
            Execute(context);
            return Task.CompletedTask;
        }

        public abstract void Execute(IJobExecutionContext context);

        /// <summary>
        /// Mails the message to every leader of the user (all units up the tree, by priority).
        /// </summary>
        protected void ProcessMsg4AllLeadersForUser(TimeTableMessage msg, User user)
        {
            SendMessage(msg, user, SingletonBusinessFacade.Instance.GetLeadersForUser(user));
        }

        /// <summary>
        /// Mails the message to the user's first leader, the one with the highest priority.
        /// </summary>
        protected void ProcessMsg4FirstLeaderForUser(TimeTableMessage msg, User user)
        {
            SendMessage(msg, user, SingletonBusinessFacade.Instance.GetLeadersForUser(user).Take(1));
        }

        /// <summary>
        /// Mails the message to the user.
        /// </summary>
        protected void ProcessMsg4User(TimeTableMessage msg, User user)
        {
            SendMessage(msg, user, new[] { user });
        }

        /// <summary>
        /// Sends one mail for the message and then sets its sent date. A failure throws to the
        /// job, which logs it; the message then stays pending and is tried again on the next run.
        /// </summary>
        private void SendMessage(TimeTableMessage msg, User user, IEnumerable<User> recipients)
        {
            Zeiterfassung.SyncServiceConfig.Settings settings = Zeiterfassung.SyncServiceConfig.Settings.Instance;

            using (MailMessage mail = BuildMail(msg, user, recipients, settings))
            using (SmtpClient client = new SmtpClient(settings.SmtpServer, settings.SmtpPort > 0 ? settings.SmtpPort : 25))
            {
                client.EnableSsl = settings.SmtpSSL;
                if (settings.SmtpLogin)
                    client.Credentials = new NetworkCredential(settings.SmtpUser, settings.SmtpPW);
                client.Send(mail);
                Log.Debug(" Nachricht " + msg.ID + " versendet an " + mail.To + (mail.CC.Count > 0 ? " (CC " + mail.CC + ")" : "") + ".");
            }

            SingletonBusinessFacade.Instance.SetMessageSentDate(msg.ID, DateTimeOffset.Now);
        }

        /// <summary>
        /// The sender is SmtpMail/SmtpName. With SmtpSendAsUser the mail comes from the user it is
        /// about (SmtpMail stays the envelope sender), with SmtpUserCC that user gets a copy.
        /// Recipients without a mail address are left out; if none is left, the mail goes to
        /// AdminMail.
        /// </summary>
        private static MailMessage BuildMail(TimeTableMessage msg, User user, IEnumerable<User> recipients, Zeiterfassung.SyncServiceConfig.Settings settings)
        {
            if (string.IsNullOrWhiteSpace(settings.SmtpServer))
                throw new InvalidOperationException("Kein SMTP-Server eingestellt.");
            if (string.IsNullOrWhiteSpace(settings.SmtpMail))
                throw new InvalidOperationException("Keine Absenderadresse (SmtpMail) eingestellt.");

            string subject;
            string text;
            BuildTexts(msg, user, out subject, out text);

            MailMessage mail = new MailMessage();
            MailAddress service = new MailAddress(settings.SmtpMail, settings.SmtpName);
            bool userHasMail = !string.IsNullOrWhiteSpace(user.Email);
            if (settings.SmtpSendAsUser && userHasMail)
            {
                mail.From = new MailAddress(user.Email, user.FullName);
                mail.Sender = service;
            }
            else
            {
                mail.From = service;
            }

            foreach (User recipient in recipients)
            {
                if (string.IsNullOrWhiteSpace(recipient.Email))
                    Log.Warn(" " + recipient.FullName + " (" + recipient.ID + ") hat keine E-Mail-Adresse; Nachricht " + msg.ID + " geht nicht an ihn/sie.");
                else if (!mail.To.Any(a => string.Equals(a.Address, recipient.Email, StringComparison.OrdinalIgnoreCase)))
                    mail.To.Add(new MailAddress(recipient.Email, recipient.FullName));
            }
            if (mail.To.Count == 0)
            {
                if (string.IsNullOrWhiteSpace(settings.AdminMail))
                    throw new InvalidOperationException("Kein Empfänger der Nachricht " + msg.ID + " hat eine E-Mail-Adresse, und keine Admin-Adresse ist eingestellt.");
                Log.Warn(" Kein Empfänger der Nachricht " + msg.ID + " hat eine E-Mail-Adresse; sie geht an " + settings.AdminMail + ".");
                mail.To.Add(settings.AdminMail);
            }
            if (settings.SmtpUserCC && userHasMail && !mail.To.Any(a => string.Equals(a.Address, user.Email, StringComparison.OrdinalIgnoreCase)))
                mail.CC.Add(new MailAddress(user.Email, user.FullName));

            mail.Subject = subject;
            mail.SubjectEncoding = Encoding.UTF8;
            mail.Body = string.Format(Text("Template_Mail_Body"), text);
            mail.BodyEncoding = Encoding.UTF8;
            mail.IsBodyHtml = true;
            return mail;
        }

        /// <summary>
        /// Subject and text by what the message is linked to: a day issue of the user or a stamp
        /// action (request, approval, rejection, information). The texts are the Template_* keys of
        /// the language file (Resources\*.xml).
        /// </summary>
        private static void BuildTexts(TimeTableMessage msg, User user, out string subject, out string text)
        {
            DataLocalizer localizer = DataLocalizer.Instance;
            switch (msg.LinkedObject.Type)
            {
                case MessageLinkedObjectType.DayIssue:
                    subject = string.Format(Text("Template_Mail_Subject_DayIssue"), localizer.LocalizeDayIssueType(msg.LinkedObject.DayIssue), localizer.LocalizeUser(user), msg.LinkedObject.LinkedDate.Value.Date.ToShortDateString());
                    text = localizer.LocalizeDayIssueRelatedMail(msg, user);
                    break;
                case MessageLinkedObjectType.StampAction:
                    subject = string.Format(Text("Template_Mail_Subject_EntryAction"), localizer.LocalizeUser(user));
                    text = localizer.LocalizeEntryRelatedMail(msg);
                    break;
                default:
                    throw new NotSupportedException("Für Nachrichten zu '" + msg.LinkedObject.Type + "' gibt es keinen Mailtext.");
            }
        }

        private static string Text(string key)
        {
            return DataLocalizer.Instance.ResourceGetter.Get(key);
        }
    }
}
