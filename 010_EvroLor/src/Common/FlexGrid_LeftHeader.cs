/*
 * Describes one row header of the flex grid, which is a department, an employee or a date list,
 * depending on the constructor used and the node type. ContextId holds the ID of the unit, the
 * user or the date list. UnitParentId holds the parent or owning org unit, and for date lists the
 * unit whose employees the list covers. Background and ForeColor default to light blue and black
 * unless a constructor sets them. No starts at -1 until a caller assigns the row number.
 */
using Evrolor.Zeiterfassung.Data;
using EvroLor.Common;
using EvroLor.Utils;
using EvroLor.Utils.Property;
using System.Collections.Generic;
using System.Windows.Media;

namespace Evrolor.Common
{
    public class FlexGrid_LeftHeader
    {
        public LeftHeaderTyp RowTyp { private set; get; }
        public int No { get; set; } = -1;              // Zeilennummer 
        public int Column { get; set; }                // Spaltenindex in der flexgrid
        public long ContextId { get; set; }
        public int? UnitParentId { get; set; }
        public string Name { get; set; }
        public bool IsSelected { get; set; }
        public string PersonalNumber { get; set; } = "";
        public bool IsShowPerSnumber { get; set; }
        public Color Background { get; set; } = Colors.LightBlue;
        public Color ForeColor { get; set; } = Colors.Black;
        public Datelist DList { get; set; }
        public bool IsAlias { get; set; } = false;
        public bool IsAusgeblendet { get; set; }
        public List<EvroLor.Utils.Property.Property> ListProperty { get; set; }
        public bool LoggedUserIsLeaderOrAssistent { get; set; }

        /// <summary>
        /// If the node type is neither Unit nor User, RowTyp keeps its default value and no other
        /// field is set.
        /// </summary>
        public FlexGrid_LeftHeader(OrgUnitVM node, bool isFullOrgUnitPath = false)
        {
            if (node.TypeNode == NodeType.Unit) // Abteilungen
            {
                RowTyp = LeftHeaderTyp.ABTEILUNG;
                // Der Kontextname für Aktionen ist der Name der Einheit:
                Name = node.GetOrganisationName(isFullOrgUnitPath);
                // Der kontextuale Bezeichner ist die ID der abgerufenen Abteilung:
                ContextId = (long)node.UnitID;
                // A unit with no parent, such as the root, gets a null UnitParentId.
                if (node.Parent != null)
                    UnitParentId = (int)node.Parent.UnitID;
                else
                    UnitParentId = null;
                Background = System.Windows.Media.Colors.White;
                ForeColor = System.Windows.Media.Colors.Black;
            }
            else if (node.TypeNode == NodeType.User) // Mitarbeiter
            {
                RowTyp = LeftHeaderTyp.MITARBEITER;
                Name = node.FullName;
                ContextId = (long)node.UserID;
                // This branch reads Parent without a null check, so a user node needs a parent
                // unit. The branch sets no colors, so the defaults of light blue and black stay in
                // place.
                UnitParentId = (int)node.Parent.UnitID;
            }
        }    

        /// <summary>
        /// An employee header built from a Mitarbeiter keeps the default colors and also carries
        /// the personnel number, the alias flag and the property list.
        /// </summary>
        public FlexGrid_LeftHeader(Mitarbeiter mitarbeiter)
        {
            RowTyp = LeftHeaderTyp.MITARBEITER;
            Name = mitarbeiter.FullNameView;
            ContextId = (long)mitarbeiter.ID;
            UnitParentId = mitarbeiter.OrgUnit.ID;
            PersonalNumber = mitarbeiter.PersonnelNumber;
            IsAlias = mitarbeiter.IsAlias;
            ListProperty = mitarbeiter.ListProperty;
        }

        public FlexGrid_LeftHeader(Datelist datelist, int orgUnitId)
        {
            RowTyp = LeftHeaderTyp.DATELIST;
            Name = datelist.DateListName;
            ContextId = datelist.DateListID;

            // UnitParentId = orgUnikId für die Ermittlung der Mitarbeiter der jeweiligen Liste
            UnitParentId = orgUnitId;

            // The date list stores its colors as packed ARGB integers. Each integer is unpacked
            // through System.Drawing.Color and rebuilt as a WPF Color channel by channel.
            System.Drawing.Color temp = System.Drawing.Color.FromArgb(datelist.BackColor);
            Color mediaColor = Color.FromArgb(temp.A, temp.R, temp.G, temp.B);
            Background = mediaColor;

            temp = System.Drawing.Color.FromArgb(datelist.ForeColor);
            mediaColor = Color.FromArgb(temp.A, temp.R, temp.G, temp.B);
            ForeColor = mediaColor;
        }

        public bool IsAbteilung() { return RowTyp == LeftHeaderTyp.ABTEILUNG ? true : false; }

        public bool IsMitarbeiter() { return RowTyp == LeftHeaderTyp.MITARBEITER ? true : false; }

        public bool IsDateList() { return RowTyp == LeftHeaderTyp.DATELIST ? true : false; }

        public override string ToString()
        {
            // Produces output such as "(ContextId: 42), ContextName:Sales, No: -1, RowTyp:
            // ABTEILUNG" while No is still unassigned.
            return $"(ContextId: {ContextId.ToString()}), ContextName:{Name}, No: {No.ToString()}, RowTyp: {RowTyp.ToString()}";
        }
    }
}
