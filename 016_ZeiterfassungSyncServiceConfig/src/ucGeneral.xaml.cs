/*
 * A user control for the general service settings: a short interval, a second interval, a daily
 * time of hour and minute, and the language of the interface. The constructor puts default values
 * into the boxes. UserControl_Loaded replaces them with the stored settings and fills the language
 * list from the XML files in the Resources folder beside the program. OnSave_Click writes each
 * value back and skips any value that does not parse. Each numeric box is filtered to digits and
 * range-checked on every change and padded to two digits when it loses focus; its up and down
 * buttons wrap around at the ends of the range.
 */
namespace Zeiterfassung.SyncServiceConfig
{
using System;
using System.Windows;
using System.Windows.Controls;

using System.IO;
using System.Xml;
using System.Text.RegularExpressions;

using System.Windows.Data;
using System.Data.SqlClient;
using System.Globalization;
    /// <summary>
    /// Interaktionslogik für ucGeneral.xaml
    /// </summary>
    public partial class ucGeneral : System.Windows.Controls.UserControl
    {
        /// <summary>
        /// Found in the constructor or in UserControl_Loaded; LoadResources needs it for the text
        /// of the first language entry.
        /// </summary>
        private MainWindow mainWindow;
        public ucGeneral()
        {
            InitializeComponent();
            
            mainWindow = Application.Current.MainWindow as MainWindow;
                foreach (Window w in Application.Current.Windows)
                    if (mainWindow == null && w.GetType() == typeof(MainWindow))
                    {
                        mainWindow = (MainWindow)w;
                        break;
                    }
          
            // These defaults stay visible whenever the matching setting is not positive or not
            // set.
            numIntervall.Text = "05";
            numHour.Text = "03";
            numMinute.Text = "15";
            numIntervallWawi.Text = "60";
            
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // Nothing allowed in Designmode
            if (System.ComponentModel.DesignerProperties.GetIsInDesignMode(this))
                return;
            
            if (mainWindow == null)
            {
                mainWindow = Application.Current.MainWindow as MainWindow;
                foreach (Window w in Application.Current.Windows)
                    if (mainWindow == null && w.GetType() == typeof(MainWindow))
                    {
                        mainWindow = (MainWindow)w;
                        break;
                    }
            }
            // "D2" pads to at least two digits, e.g. 5 shows as "05", while 120 stays "120".
            if (Settings.Instance.ShortInterval > 0)
                numIntervall.Text = Settings.Instance.ShortInterval.ToString("D2");
            if (Settings.Instance.LongInterval != null)
            {
                numHour.Text = Settings.Instance.LongInterval.Hour.ToString("D2");
                numMinute.Text = Settings.Instance.LongInterval.Minute.ToString("D2");
            }

            if (Settings.Instance.WawiSyncInterval > 0)
                numIntervallWawi.Text = Settings.Instance.WawiSyncInterval.ToString("D2");

            // Runs last, after mainWindow has been resolved, because it reads a resource string
            // from it.
            LoadResources();
        }

        /// <summary>
        /// Each value is saved on its own; a box that fails to convert, e.g. an empty one, keeps
        /// its old setting while the others are still written.
        /// </summary>
        public void OnSave_Click()
        {
            if (comboResource.SelectedItem != null)
            {
                // The system-language entry carries LCID 0, so choosing it stores 0.
                int lcid = ((LanguageTag)((ComboBoxItem)comboResource.SelectedItem).Tag).LCID;
                Settings.Instance.LCID = lcid;
            }
            try
            {
                Settings.Instance.ShortInterval = Convert.ToInt32(numIntervall.Text);
            }
            catch (Exception) { }

            try
            {
                Settings.Instance.WawiSyncInterval = Convert.ToInt32(numIntervallWawi.Text);
            }
            catch (Exception) { }
            try
            {
                // Hour and minute are saved only together; if either fails to parse, the stored
                // time stays unchanged.
                int hour = Convert.ToInt32(numHour.Text);
                int minute = Convert.ToInt32(numMinute.Text);
                Settings.Instance.LongInterval = new TimeOfDay() { Hour = hour, Minute = minute };
            }
            catch (Exception){}
           
        }

        /// <summary>
        /// Rebuilds the list with a system-language entry first, then one entry per XML file. The
        /// file whose LCID matches the stored one is selected, with an offset of one for that first
        /// entry.
        /// </summary>
        private void LoadResources()
        {
            int iSelected = 0;
            comboResource.Items.Clear();
            ComboBoxItem item = new ComboBoxItem();
            item.Content = mainWindow.GetResourceString("TxtUseSystemLanguage");
            LanguageTag tag = new LanguageTag();
            tag.LCID = 0;
            tag.sPath = string.Empty;
            item.Tag = tag;
            comboResource.Items.Add(item);
            // This selection raises comboResource_SelectionChanged with an empty path, which
            // File.Exists rejects, so no file is loaded.
            comboResource.SelectedItem = item;
            int lcid = System.Globalization.CultureInfo.CurrentUICulture.LCID;
            if (Settings.Instance.LCID != 0)
                lcid = Settings.Instance.LCID;
            string resDir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, @"Resources");
            DirectoryInfo dir = new DirectoryInfo(resDir);
            // Without a Resources folder the list holds only the system-language entry.
            if (!dir.Exists)
                return;
            int i = 0;
            foreach (FileInfo f in dir.GetFiles("*.xml"))
            {
                string lpath = Path.Combine(resDir, f.Name);
                XmlDocument doc = new XmlDocument();
                // With a null resolver, external DTDs and entities referenced by the file are not
                // fetched while it loads.
                doc.XmlResolver = null;
                doc.Load(lpath);

                // The XPath reads the root element's LCID attribute; base 10 turns e.g. "1031"
                // into 1031.
                var xmlNode = doc.DocumentElement.SelectSingleNode("@LCID");
                int resource_lcid = Convert.ToInt32(xmlNode.Value, 10);
                // The entry shows the culture's display name rather than the file name.
                string resource_name = new CultureInfo(resource_lcid).DisplayName;

                ComboBoxItem resourceItem = new ComboBoxItem();
                resourceItem.Content = resource_name;
                LanguageTag l_tag = new LanguageTag();
                l_tag.LCID = resource_lcid;
                l_tag.sPath = lpath;
                resourceItem.Tag = l_tag;
                comboResource.Items.Add(resourceItem);
                // i counts files in enumeration order, e.g. a match on the third file gives
                // iSelected 2 and SelectedIndex 3; if no file matches, iSelected stays 0 and the
                // first file's entry is selected.
                if (resource_lcid == lcid)
                    iSelected = i;
                i++;
            }
            // Setting the index raises comboResource_SelectionChanged, which loads the chosen
            // file.
            if (Settings.Instance.LCID != 0)
                comboResource.SelectedIndex = iSelected + 1;
        }

        private void SelectLanguage(string filepath)
        {
            XmlDataProvider lp = this.FindResource("ResourceLanguage") as XmlDataProvider;
            // Needs an absolute path, which LoadResources builds from the program's base
            // directory.
            lp.Source = new Uri(filepath, UriKind.Absolute);
        }


        /// <summary>
        /// Loads the chosen language file only if it exists; any exception from the casts or the
        /// provider is discarded.
        /// </summary>
        private void comboResource_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (comboResource.SelectedItem == null)
                return;
            try
            {
                string lpath = ((LanguageTag)((ComboBoxItem)comboResource.SelectedItem).Tag).sPath;
                if (File.Exists(lpath))
                    SelectLanguage(lpath);
            }
            catch (Exception) { }
        }

        /// <summary>
        /// CheckHourTextBox writes Text back and raises this event again, but the nested pass finds
        /// only digits and yields the same text, so it stops there.
        /// </summary>
        private void numHour_TextChanged(object sender, TextChangedEventArgs e)
        {
            TextBox tb = ((TextBox)sender);
            CheckHourTextBox(tb);
        }

        private void numHour_LostFocus(object sender, RoutedEventArgs e)
        {
            TextBox tb = ((TextBox)sender);
            FormatNumericTextBox(tb);
        }

        /// <summary>
        /// Wraps 23 to "00"; text that cannot be parsed counts as 0 and becomes "01".
        /// </summary>
        private void btnHourUp_Click(object sender, RoutedEventArgs e)
        {
            int hours = 0;
            try
            {
                hours = Convert.ToInt32(numHour.Text);
            }
            catch (Exception) { }

            hours++;
            if (hours >= 24)
                hours = 0;

            numHour.Text = hours.ToString("D2");
        }

        /// <summary>
        /// Wraps 0 to "23"; text that cannot be parsed counts as 0, drops to -1 and also becomes
        /// "23".
        /// </summary>
        private void btnHourDown_Click(object sender, RoutedEventArgs e)
        {
            int hours = 0;
            try
            {
                hours = Convert.ToInt32(numHour.Text);
            }
            catch (Exception) { }

            hours--;
            if (hours < 0)
                hours = 23;

            numHour.Text = hours.ToString("D2");
        }

        private void numMinute_TextChanged(object sender, TextChangedEventArgs e)
        {
            TextBox tb = ((TextBox)sender);
            CheckMinuteTextBox(tb);
        }

        private void numMinute_LostFocus(object sender, RoutedEventArgs e)
        {
            TextBox tb = ((TextBox)sender);
            FormatNumericTextBox(tb);
        }

        private void btnMinuteUp_Click(object sender, RoutedEventArgs e)
        {
            int minutes = 0;
            try
            {
                minutes = Convert.ToInt32(numMinute.Text);
            }
            catch (Exception) { }

            minutes++;
            if (minutes >= 60)
                minutes = 0;

            numMinute.Text = minutes.ToString("D2");
        }

        private void btnMinuteDown_Click(object sender, RoutedEventArgs e)
        {
            int minutes = 0;
            try
            {
                minutes = Convert.ToInt32(numMinute.Text);
            }
            catch (Exception) { }

            minutes--;
            if (minutes < 0)
                minutes = 59;

            numMinute.Text = minutes.ToString("D2");
        }
        
        /// <summary>
        /// Keeps only the digits; from two digits on, anything outside 0–23 becomes "00", e.g.
        /// "2a5" becomes "25" and then "00". A single digit passes unchecked, and a number too
        /// large for an int also ends as "00" through the catch.
        /// </summary>
        public void CheckHourTextBox(TextBox textBox)
        {
            var strBuf = string.Empty;
            
            for (int i=0; i<textBox.Text.Length;i++)
            {
                if(Regex.IsMatch(textBox.Text[i].ToString(),"^[0-9]+$")) 
                    strBuf += textBox.Text[i].ToString();
            }
            if (strBuf.Length >= 2)
            {
                try
                {
                    if (Convert.ToInt32(strBuf) >= 24 || Convert.ToInt32(strBuf) < 0)
                        strBuf = "00";
                }
                catch (Exception) { strBuf = "00"; }
            }

            textBox.Text = strBuf;
            // Rewriting Text moves the caret to the start, so it is put back at the end to let
            // typing go on.
            textBox.SelectionStart = textBox.Text.Length;
        }

        /// <summary>
        /// Works like CheckHourTextBox with the range 0–59, e.g. "75" becomes "00".
        /// </summary>
        public void CheckMinuteTextBox(TextBox textBox)
        {
            var strBuf = string.Empty;

            for (int i = 0; i < textBox.Text.Length; i++)
            {
                if (Regex.IsMatch(textBox.Text[i].ToString(), "^[0-9]+$"))
                    strBuf += textBox.Text[i].ToString();
            }
            if (strBuf.Length >= 2)
            {
                try
                {
                    if (Convert.ToInt32(strBuf) >= 60 || Convert.ToInt32(strBuf) < 0)
                        strBuf = "00";
                }
                catch (Exception) { strBuf = "00"; }
            }

            textBox.Text = strBuf;
            textBox.SelectionStart = textBox.Text.Length;
        }

        /// <summary>
        /// Pads the digits to two places on focus loss, e.g. "7" becomes "07" and empty text fails
        /// to convert and becomes "00"; longer numbers such as "123" keep all their digits.
        /// </summary>
        public void FormatNumericTextBox(TextBox textBox)
        {
            var strBuf = string.Empty;

            for (int i = 0; i < textBox.Text.Length; i++)
            {
                if (Regex.IsMatch(textBox.Text[i].ToString(), "^[0-9]+$"))
                    strBuf += textBox.Text[i].ToString();
            }

            try
            {
                textBox.Text = Convert.ToInt32(strBuf).ToString("D2");
            }
            catch(Exception)
            {
                textBox.Text = "00";
            }
        }

        /// <summary>
        /// Keeps the range 1–99 from two digits on, e.g. "00" becomes "01"; a single digit, 0
        /// included, passes unchanged here.
        /// </summary>
        public void CheckNumericTextBox(TextBox textBox)
        {
            var strBuf = string.Empty;

            for (int i = 0; i < textBox.Text.Length; i++)
            {
                if (Regex.IsMatch(textBox.Text[i].ToString(), "^[0-9]+$"))
                    strBuf += textBox.Text[i].ToString();
            }
            if (strBuf.Length >= 2)
            {
                try
                {
                    if (Convert.ToInt32(strBuf) >= 100 || Convert.ToInt32(strBuf) <= 0)
                        strBuf = "01";
                }
                catch (Exception) { strBuf = "01"; }
            }

            textBox.Text = strBuf;
            textBox.SelectionStart = textBox.Text.Length;
        }

        private void numIntervall_LostFocus(object sender, RoutedEventArgs e)
        {
            TextBox tb = ((TextBox)sender);
            FormatNumericTextBox(tb);
        }

        private void numIntervall_TextChanged(object sender, TextChangedEventArgs e)
        {
            TextBox tb = ((TextBox)sender);
            CheckNumericTextBox(tb);
        }

        /// <summary>
        /// Wraps 99 to "01"; text that cannot be parsed counts as 0 and becomes "01".
        /// </summary>
        private void btnIntervallUp_Click(object sender, RoutedEventArgs e)
        {
            int iVal = 0;
            try
            {
                iVal = Convert.ToInt32(numIntervall.Text);
            }
            catch (Exception) { }

            iVal++;
            if (iVal >= 100)
                iVal = 1;

            numIntervall.Text = iVal.ToString("D2");
        }

        /// <summary>
        /// Wraps 1 to "99"; text that cannot be parsed counts as 0, drops to -1 and also becomes
        /// "99".
        /// </summary>
        private void btnIntervallDown_Click(object sender, RoutedEventArgs e)
        {
            int iVal = 0;
            try
            {
                iVal = Convert.ToInt32(numIntervall.Text);
            }
            catch (Exception) { }

            iVal--;
            if (iVal < 1)
                iVal = 99;

            numIntervall.Text = iVal.ToString("D2");
        }

        /// <summary>
        /// Same wrapping as btnIntervallUp_Click, applied to numIntervallWawi, e.g. 99 becomes
        /// "01".
        /// </summary>
        private void btnIntervallUpWawi_Click(object sender, RoutedEventArgs e)
        {
            int iVal = 0;
            try
            {
                iVal = Convert.ToInt32(numIntervallWawi.Text);
            }
            catch (Exception) { }

            iVal++;
            if (iVal >= 100)
                iVal = 1;

            numIntervallWawi.Text = iVal.ToString("D2");
        }

        /// <summary>
        /// Same wrapping as btnIntervallDown_Click, applied to numIntervallWawi, e.g. 1 becomes
        /// "99".
        /// </summary>
        private void btnIntervallDownWawi_Click(object sender, RoutedEventArgs e)
        {
            int iVal = 0;
            try
            {
                iVal = Convert.ToInt32(numIntervallWawi.Text);
            }
            catch (Exception) { }

            iVal--;
            if (iVal < 1)
                iVal = 99;

            numIntervallWawi.Text = iVal.ToString("D2");
        }
    }



}
