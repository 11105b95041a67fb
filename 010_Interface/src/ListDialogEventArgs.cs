using System;
using System.Collections.Generic;

namespace Interface
{
    /// <summary>
    /// The handler reads Title, DefaultItem and ListItems (keyed by Guid). It reports back through
    /// Cancelled and SelectedItemGuid, which start as false and Guid.Empty.
    /// </summary>
    public class ListDialogEventArgs : EventArgs
    {
        /// <summary>
        /// The title of the dialog
        /// </summary>
        public string Title { get; set; }

        /// <summary>
        /// The defaultId we want highlighted
        /// </summary>
        public Guid DefaultItem { get; set; }

        /// <summary>
        /// The list of items and their Ids
        /// </summary>
        public Dictionary<Guid, string> ListItems { get; set; }

        /// <summary>
        /// Whether the dialog was cancelled or not
        /// </summary>
        public bool Cancelled { get; set; }

        /// <summary>
        /// The guid of the selected item on return from the dialog
        /// </summary>
        public Guid SelectedItemGuid { get; set; }

        public ListDialogEventArgs(string title, Guid defaultItem, Dictionary<Guid, string> listItems)
        {
            Title = title;
            DefaultItem = defaultItem;
            ListItems = listItems;
        }

    }
}
