namespace Evrolor.Common
{
    public enum MultiDictionaryPropertys
    {
        Key,
        Value1,
        Value2,
    }

    public enum KeyKeyDictionaryPropertys
    {
        Key1Key2,
        Key2Key1,
        Value
    }

    public enum ArbeitZeitTyp
    {
        /// <summary>
        /// NotArbeit is the first member, so it is the default value.
        /// </summary>
        NotArbeit,                  //Nicht Gearbeitet.
        ArbeitNormal,               //Normal Gearbeitet.
        ArbeitMehrZeit_Offnen,      //Mehr Zeit gearbeitet und noch nicht genehmigt.
        ArbeitMehrZeit_Genehmigt,   //Mehr Zeit gearbeitet und genehmigt.
        // Further names the callers use, each with a value of its own.
        keine,
        Green,
        Red,
        Blue,
        BlueMemo,
        DayHasNoArbeitszeit,
        DayInMaxArbeitzeit,
        KommenIstNichtZulässig,
        GehenIstNichtZulässig,
    };

    public enum AbschlissenTyp
    {
        /// <summary>
        /// First member, so 0 and the default value mean there is no close entry.
        /// </summary>
        Null,//Kein Abgeschlossen Eintrag.
        Offen,//Überstunden werden Berechnet
        Geschlossen,//Überstunden berechnung wurde Abgeschlossen
        GeschlossenProTag
    };
}
