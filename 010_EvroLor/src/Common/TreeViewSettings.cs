namespace Evrolor.Common
{
    /// <summary>
    /// Klasse zur Spuerhaltung der Status der Treeview.
    /// Da die TreeView ggf. geschlossen wird, koennen Status wie Selected oder Expanded
    /// in den Eigenschaften einer TreeViewItem nicht gespeichert und wiederhergestellt werden.
    /// </summary>
    public class TreeViewSettings
    {
        /// <summary>
        /// Tree Knoten ID, eindeutiges Attribut.
        /// </summary>
        public ulong treeId { get; set; }

        public int UnitId { get; set; }

        //Node expanded (aufgeklappt) or collapsed (zugeklappt).
        private bool isExpanded = true;
        /// <summary>
        /// Defaults to true, so a node without a stored setting is restored expanded rather than
        /// collapsed.
        /// </summary>
        public bool IsExpanded
        {
            get { return isExpanded; }
            set { isExpanded = value; }
        }

        private bool isChecked;
        public bool IsChecked
        {
            get { return isChecked; }
            set { isChecked = value; }
        }
    }
}
