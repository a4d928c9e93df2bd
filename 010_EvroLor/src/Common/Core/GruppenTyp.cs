namespace Evrolor.Common.Core
{
    /// <summary>
    /// The kind of a group; a new group is an employee group.
    /// </summary>
    public enum GruppenTyp
    {
        Mitarbeitergruppe = 0
    }
}
