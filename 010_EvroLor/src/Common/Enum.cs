/*
 * Declares enums for rewrite scope, predefined flags, predefined user attributes with display
 * descriptions, left header kinds and tree node kinds, split over two namespaces.
 */
using System.ComponentModel;

namespace Evrolor.Common
{
    public enum RewriteSelection
    {
        None,

        Future,

        FromDate,

        All
    }

    public enum Predifined
    {
        NoPredifined,

        YesPredifined
    }

    public enum PredefinedUserAttribute
    {
        [Description("Email")]
        EmailAttribute,

        [Description("Personal number")]
        PersonalNumberAttribute,

        [Description("Gender")]
        GenderAttribute,

        [Description("Position")]
        Position
    }

    public enum LeftHeaderTyp
    {
        /// <summary>
        /// Values start at 1, so default(LeftHeaderTyp), which is 0, matches no named member.
        /// </summary>
        ABTEILUNG = 1,
        MITARBEITER = 2,
        DATELIST = 3
    }
}

namespace EvroLor.Common
{
    public enum NodeType
    {
        OrgUnit,
        User,
        /// <summary>
        /// Another name for OrgUnit.
        /// </summary>
        Unit = OrgUnit
    }
}
