/*
 * Builds a modal error dialog that shows an action message and, when an exception is given, its
 * details. Each constructor runs InitializeComponent, sets the fields, then calls
 * LoadExceptionData to put them into the controls. Each button click raises the matching event and
 * then closes the form. ErrorManager uses ErrorEventHandler to pass those clicks on.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using EvroLor.ErrorManagement.Properties;

namespace EvroLor.ErrorManagement
{
    /// <summary>
    /// Takes no parameters, so subscribers learn only which button was pressed, not the error.
    /// </summary>
    public delegate void ErrorEventHandler();

    public partial class FormError : OfficeForm
    {
        public event ErrorEventHandler ContinueClicked;
        public event ErrorEventHandler CloseClicked;
        public event ErrorEventHandler SendClicked;

        private string              _action;
        private Exception           _exception;
        /// <summary>
        /// True while txtDetails is visible. Each constructor starts it false, and btnDetails_Click
        /// flips it.
        /// </summary>
        private bool                _expanded;

        public FormError()
        {
            InitializeComponent();

            // Uses placeholder text and an empty Exception, so the form shows all four buttons.
            _action = "Example message.";
            _exception = new Exception();

            LoadExceptionData();

            _expanded = false;
            txtDetails.Visible = false;
        }

        public FormError(string action)
        {
            InitializeComponent();

            _action = action;
            // A null exception selects the reduced layout in LoadExceptionData, with a single OK
            // button.
            _exception = null;

            LoadExceptionData();

            _expanded = false;
            txtDetails.Visible = false;
        }

        public FormError(string action, Exception e)
        {
            InitializeComponent();

            _action = action;
            _exception = e;

            // This call must follow InitializeComponent, because it writes into the controls that
            // InitializeComponent creates.
            LoadExceptionData();

            _expanded = false;
            txtDetails.Visible = false;
        }

        private void LoadExceptionData()
        {
            lblMessage.Text = _action;

            if (_exception == null)
            {
                // With no exception only btnContinue stays visible, relabelled OK, so
                // ContinueClicked is the only event the user can raise.
                btnContinue.Text = Resources.WORD_OK;

                btnClose.Visible = false;
                btnSend.Visible = false;
                btnDetails.Visible = false;
            }
            else
            {
                // The details are the message, a blank line, then one line per Data entry. Each
                // key gets a colon and is padded to 30 characters, so "File" becomes "File:" plus
                // 25 spaces before the value.
                txtDetails.Text = _exception.Message + Environment.NewLine;
                txtDetails.Text += Environment.NewLine;

                foreach (System.Collections.DictionaryEntry item in _exception.Data)
                    txtDetails.Text += (item.Key.ToString() + ":").PadRight(30) + item.Value + Environment.NewLine;
            }
        }

        private void btnContinue_Click(object sender, EventArgs e)
        {
            if (ContinueClicked != null)
                ContinueClicked();

            // Handlers run first, while the dialog is still open. ShowDialog returns only after
            // this Close.
            this.Close();
        }

        private void btnClose_Click(object sender, EventArgs e)
        {
            if (this.CloseClicked != null)
                this.CloseClicked();

            this.Close();
        }

        private void btnSend_Click(object sender, EventArgs e)
        {
            if (this.SendClicked != null)
                this.SendClicked();
            
            this.Close();
        }

        private void btnDetails_Click(object sender, EventArgs e)
        {
            if (_expanded)
            {
                btnDetails.Image = global::EvroLor.ErrorManagement.Properties.Resources.ArrowDown;
                txtDetails.Visible = false;
                _expanded = false;
            }
            else
            {
                btnDetails.Image = global::EvroLor.ErrorManagement.Properties.Resources.ArrowUp;
                txtDetails.Visible = true;
                _expanded = true;
            }
        }
    }
}
