/*
 * Stores a TimeTableMessage through MessageDB and returns that call's nullable long result.
 */
namespace Evrolor.Zeiterfassung.Logic.Service
{
    using Evrolor.Zeiterfassung.Data;
    using Evrolor.Zeiterfassung.Database;

    public class MessageService
    {
        public static long? InsertMessage(TimeTableMessage message)
        {
            return MessageDB.InsertMessage(message);
        }
    }
}
