namespace EvroLor.Utils.Property
{
    /// <summary>
    /// A property of a personnel file shown with an employee, as the employee rows of the grid
    /// carry them (FlexGrid_LeftHeader.ListProperty). No caller reads a member of it.
    /// </summary>
    public class Property
    {
    }
}
