/*
 * Holds three enums: the kind of an entry, its approval status and an account type.
 * UberstundenEintragArt runs from 0 to 15, with Description text keys on 0–8 only. The aliases
 * point at 1, 2 and 4.
 */
using EvroLor.Utils;
using System.ComponentModel;

namespace Evrolor.Zeiterfassung.Data.Overtime
{
    public enum UberstundenEintragArt
    {
        /// <summary>
        /// Alle = 0 is the default value of an unset field.
        /// </summary>
        [Description("UberstundenEintragArt.Alle")]
        Alle = 0,
        [Description("UberstundenEintragArt.Abfeiern")]
        Abfeiern = 1,
        [Description("UberstundenEintragArt.GutSchrift")]
        GutSchrift = 2,
        [Description("UberstundenEintragArt.Reduzierung")]
        Reduzierung = 3,
        [Description("UberstundenEintragArt.Auszahlen")]
        Auszahlen = 4,
        [Description("UberstundenEintragArt.ZuschlageTaxAuszahlung")]
        ZuschlageTaxAuszahlung =5,
        [Description("UberstundenEintragArt.ZuschlageTaxFreeAuszahlung")]
        ZuschlageTaxFreeAuszahlung = 6,
        [Description("UberstundenEintragArt.ZuschlageTaxConvert")]
        ZuschlageTaxConvert = 7,
        [Description("UberstundenEintragArt.ZuschlageTaxFreeConvert")]
        ZuschlageTaxFreeConvert =8,
        // Names the callers use; one named here after an existing member is another name for its value.
        Abgefeiert = Abfeiern,
        Entnahme = Abfeiern,
        Gezahlt = Auszahlen,
        /// <summary>
        /// Gutschrift differs from GutSchrift only in letter case. Both are 2, so parsing either
        /// name gives the same value.
        /// </summary>
        Gutschrift = GutSchrift,
        // Further names the callers use, each with a value of its own.
        Verfall = 9,
        Zuschlag = 10,
        ZuschlagGutschrift = 11,
        ZuschlagReduzierung = 12,
        Zuschlagverfall = 13,
        HOLIDAY_BONUS = 14,
        HOLIDAY_BONUS_FREE = 15,
    }

    public enum UeberstundenEintragStatus
    { 
        /// <summary>
        /// Sonstiges gets 0 implicitly, since it comes before Beantragt = 1.
        /// </summary>
        Sonstiges,
        Beantragt = 1,
        Genehmigt = 2,
        Abgelehnt = 3
    }

    /// <summary>
    /// Standard is 0 and no member has the value 1.
    /// </summary>
    public enum UeberstundenkontoTyp_DELETE
    {
        Standard = 0,        
        Arbeitszeit = 2,
        Urlaub = 3
    }


    
}
