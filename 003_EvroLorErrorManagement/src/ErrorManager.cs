/*
 * Shows errors in the way set by a HandlingOption, which can be changed through Handling after
 * construction. For the MessageBox option, Handle opens a modal FormError and forwards its
 * Continue, Close and Send button events through this class's own events. Subscribers to
 * ContinueProcess, TerminateProcess and SendMailMessage react to the user's choice without
 * touching the form.
 */
using System;

namespace EvroLor.ErrorManagement
{
    public class ErrorManager
    {
        private HandlingOption _handling;

        public event ErrorEventHandler ContinueProcess;
        public event ErrorEventHandler TerminateProcess;
        public event ErrorEventHandler SendMailMessage;

        public ErrorManager(HandlingOption handling)
        {
            _handling = handling;
        }

        public void Handle(string action, Exception e)
        {
            switch(_handling)
            {
                case HandlingOption.MessageBox:
                    ShowMessageBox(action, e);
                    break;
            }
        }

        private void ShowMessageBox(string action, Exception e)
        {
            FormError f = new FormError(action, e);
            f.ContinueClicked += Continue;
            f.CloseClicked += Terminate;
            f.SendClicked += SendMail;

            // Blocks until the form closes. The forwarded events fire from button clicks before
            // the form closes, so subscribers run while the dialog is still open.
            f.ShowDialog();
        }

        private void Continue()
        {
            // An event with no subscribers is null, so the check avoids a NullReferenceException.
            if (ContinueProcess != null)
                ContinueProcess();
        }

        private void Terminate()
        {
            if (TerminateProcess != null)
                TerminateProcess();
        }

        private void SendMail()
        {
            if (SendMailMessage != null)
                SendMailMessage();
        }

        public HandlingOption Handling
        {
            get { return _handling; }
            set { _handling = value; }
        }
    }
}
