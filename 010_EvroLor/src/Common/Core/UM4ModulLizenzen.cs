/*
 * Modules are numbered 1 to 8 explicitly, each paired with a Description text framed by equals
 * signs. Since 0 is not a member, default(UM4ModulLizenzen) matches no module, and Enum.IsDefined
 * returns false for it.
 */
namespace Evrolor.Common.Core
{
    public enum UM4ModulLizenzen
    {
        [System.ComponentModel.Description("=UrlaubsManager4=")]
        UrlaubsManager4Lizenz = 1,

        [System.ComponentModel.Description("=Personnel=")]
        UM4PersonnelLizenz = 2,

        [System.ComponentModel.Description("=WebModule=")]
        UM4WebModuleLizenz = 3,

        [System.ComponentModel.Description("=Reminder=")]
        UM4ReminderLizenz = 4,

        [System.ComponentModel.Description("=Qualifications=")]
        UM4QualificationsLizenz = 5,

        [System.ComponentModel.Description("=Zeiterf=")]
        UM4ZeiterfLizenz = 6,

        [System.ComponentModel.Description("=ZeitProjects=")]
        UM4ZeitProjectsLizenz = 7,

        [System.ComponentModel.Description("=ZeitTypes=")]
        UM4ZeitTypesLizenz = 8
    }
}
