namespace EvroLor.Utils
{
    public static class Sorting
    {
        /// <summary>
        /// Sort orders of user lists. AbsenceManager.GetUserList(Sorting.SortAttribute.Name_Prename)
        /// binds to GetUserList(appVisible As Integer = 1): the value 1 asks for the same users as the
        /// default (the list is sorted by surname, first name anyway).
        /// </summary>
        public enum SortAttribute
        {
            Name_Prename = 1
        }
    }
}
