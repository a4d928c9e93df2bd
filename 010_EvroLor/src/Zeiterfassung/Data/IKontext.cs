namespace Evrolor.Zeiterfassung.Data
{
    /// <summary>
    /// An object that settings and groups can be attached to: its id and kind of context.
    /// </summary>
    public interface IKontext
    {
        ulong KtxId { get; set; }
        KontextTyp KtxTyp { get; set; }
    }
}
