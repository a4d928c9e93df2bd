using Evrolor.Common;
using Evrolor.Zeiterfassung.Database;
using Evrolor.Zeiterfassung.Data;
using System;
using System.ComponentModel;
using System.Windows.Media;

namespace Evrolor.Zeiterfassung.Logic
{
    public class EntryListItemObject : INotifyPropertyChanged
    {
        private bool _isStartSet;
        private bool _isStart;
        public string actionToolTip;
        private string listOfActionsToolTip;
        public bool IsCheckedForError; // Wird verwendet um die kommenden Buchungen Zeiterfassung auf Fehler zu prüfen und  'Listenelemente'' zu kontrollieren

        public EntryListItemObject()
        {

        }

        /// <summary>
        /// TimeTableEntry
        /// </summary>
        public TimeTableEntry Entry { get; set; }

        /// <summary>
        /// Zero makes both IsStart and IsStop report false, whatever Entry or an explicit IsStart
        /// says.
        /// </summary>
        public long TimeStampID { get; set; }
        /// <summary>
        /// EntryID
        /// </summary>
        public long? EntryID { get => Entry?.ID; }

        /// <summary>
        /// ActionIdEx
        /// </summary>
        public long ActionIdEx { get; set; }

        /// <summary>
        /// EntryIdEx
        /// </summary>
        public long EntryIdEx { get; set; }

        /// <summary>
        /// IsCheck
        /// </summary>
        public bool IsCheck { get => Entry?.IsCheckInOut ?? false; }

        /// <summary>
        /// Is Work start or when start is deactivated: Is set if (start or stop) input matches to calculated type.
        /// For example IsCheckInOut: Work is also set if form input is Work Stop and calculated value was also Work Stop.
        /// But not if the button Work Start was pressed, because then an await owork is presumibly started.
        /// </summary>
        public bool IsAtNormalWork { get => Entry != null && Entry.IsCheckInOut == Entry.IsStart; }

        /// <summary>
        /// If the mitarbeiter is doing nohtign usefull then he or she is not working.
        /// </summary>
        public bool IsNotAtNormalWork { get => !IsAtNormalWork; }

        /// <summary>
        /// IsStart.
        /// </summary>
        public bool IsStart
        {
            get
            {
                // A row without a booked time stamp counts as neither start nor stop.
                if (TimeStampID == 0) return false;
                // A value assigned through the setter takes precedence over Entry.IsStart from
                // then on.
                if (_isStartSet) return _isStart;
                // Without an entry and without an assigned value the row is not a start.
                return Entry?.IsStart ?? false;
            }

            set
            {
                // There is no way to clear this flag, so Entry.IsStart is never consulted again
                // for this row.
                _isStartSet = true;
                _isStart = value;
            }
        }

        /// <summary>
        /// Istop
        /// </summary>
        public bool IsStop
        {
            get
            {
                // Mirrors IsStart but is not simply its negation: with a zero time stamp, or no
                // entry and no assigned value, both are false.
                if (TimeStampID == 0) return false;
                if (_isStartSet) return !_isStart;
                return Entry != null && !Entry.IsStart;
            }
        }

        /// <summary>
        /// Time
        /// </summary>
        public DateTimeOffset Time { get; set; }

        /// <summary>
        /// Time.DateTime is the clock time in the stamp's own offset, so rows with different
        /// offsets sort by their local wall time, not by instant.
        /// </summary>
        public DateTime sortDate => Time.DateTime.Date;
        public TimeSpan sortTime => Time.DateTime.TimeOfDay;

        /// <summary>
        /// "g" gives the short date plus short time in the current culture.
        /// </summary>
        public string FormattedTime => Time.ToString("g");

        /// <summary>
        /// Date
        /// </summary>
        public string Date => Time.DateTime.ToShortDateString();

        /// <summary>
        /// TimeOfDay
        /// </summary>
        public string TimeOfDay => Time.DateTime.ToShortTimeString();

        /// <summary>
        /// Type
        /// </summary>
        public int? TypeID => Entry?.Type.ID;

        /// <summary>
        /// The time type as int value.
        /// </summary>
        public int TypeIDValue => Entry == null ? 0 : Entry.Type.ID;

        /// <summary>
        /// TypeName as calendar or zeittyp
        /// </summary>
        public string TypeName { get; set; }

        /// <summary>
        /// Type Color of CalendarType or ZEitTYoe with bisness formal
        /// </summary>
        public Color TypeColor { get; set; }
        /// <summary>
        /// The text the user can change at the action(button) click
        /// </summary>
        public string EntryComment => Entry?.Comment;

        /// <summary>
        /// CorrectionComment
        /// </summary>
        public string CorrectionComment { get; set; }

        /// <summary>
        /// CorrectionInfo
        /// </summary>
        public string CorrectionInfo { get; set; }

        /// <summary>
        /// CorrectionDate
        /// </summary>
        public DateTimeOffset? CorrectionDate { get; set; }

        /// <summary>
        /// CorrectionBy
        /// </summary>
        public string CorrectionBy { get; set; }

        /// <summary>
        /// Action (the information to make him choose the start or stop button)
        /// </summary>
        public TimeTableAction Action { get; set; }

        /// <summary>
        /// ActionState
        /// </summary>
        public TimeTableActionStates? ActionState { get; set; }

        /// <summary>
        /// ActionColor
        /// </summary>
        public Color ActionColor { get; set; }

        /// <summary>
        /// ActionToolTip
        /// </summary>
        public string ActionToolTip { get => actionToolTip; set => actionToolTip = value; }

        /// <summary>
        /// ListOfActionsToolTip
        /// </summary>
        public string ListOfActionsToolTip { get => listOfActionsToolTip; set => listOfActionsToolTip = value; }

        /// <summary>
        /// ActionInfo
        /// </summary>
        public string ActionInfo { get; set; }

        /// <summary>
        /// Both error flags are plain settable values and do not follow Error; whoever fills the
        /// row keeps them consistent.
        /// </summary>
        public bool istHatError { get; set; }
        public bool HasErrors { get; set; }

        /// <summary>
        /// Error
        /// </summary>
        public TimeTableIssue Error { get; set; }

        /// <summary>
        /// ProjectID
        /// </summary>
        public int ProjectID => Entry == null ? 0 : Entry.Project.ID;

        /// <summary>
        /// ProjectName
        /// </summary>
        public string ProjectName => ProjectID == 0 ? null : Entry?.Project?.Name;

        /// <summary>
        /// CustomerID
        /// </summary>
        public int CustomerID { get; set; }

        /// <summary>
        /// KundenId
        /// </summary>
        public long KundenId => Entry == null ? 0 : Entry.KundeID;

        /// <summary>
        /// CustomerName
        /// </summary>
        public string CustomerName { get; set; }

        /// <summary>
        /// FullDate
        /// </summary>
        public string FullDate => Time.DateTime.ToLongDateString();

        /// <summary>
        /// GroupHeader
        /// </summary>
        public string GroupHeader { get; set; }

        /// <summary>
        /// EmployeeName
        /// </summary>
        public string EmployeeName { get; set; }

        /// <summary>
        /// UserID
        /// </summary>
        public long UserID { get; set; }

        /// <summary>
        /// OrgUnitName
        /// </summary>
        public string OrgUnitName { get; set; }

        /// <summary>
        /// OrgUnitID
        /// </summary>
        public long OrgUnitID { get; set; }

        /// <summary>
        /// IsMehrMaxArtbeitZeit
        /// </summary>
        public bool? IsMehrMaxArtbeitZeit { get; set; }

        public override string ToString()
        {
            // Example output: "UserID:5 Time:<Time as text> ", with a trailing space.
            return $"UserID:{UserID} Time:{Time} ";
        }

        #region PropertyChanged

        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        protected void OnPropertyChanged(string info)
        {
            PropertyChanged?.Invoke(this, new System.ComponentModel.PropertyChangedEventArgs(info));
        }



        #endregion PropertyChanged
    }
}
