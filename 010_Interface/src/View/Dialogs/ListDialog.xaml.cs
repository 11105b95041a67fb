/*
 * Modal list picker over a dictionary that maps string keys to display text. The constructor fills
 * the title, the list and the initial selection before loading the XAML, then wires OK and Cancel
 * commands that both close the window. Callers read SelectedListItem and Cancelled once ShowDialog
 * returns. After the first render, the selected entry gets keyboard focus.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using VelroTo.Common;

namespace Interface.View.Dialogs
{
    public partial class ListDialog : INotifyPropertyChanged
    {
        /// <summary>
        /// Only the Cancel command sets this; closing by OK or by the window's own close button
        /// leaves it false.
        /// </summary>
        public bool Cancelled { get; set; }

        private string _selectedListItem;
        private Dictionary<string, string> _listItems;

        #region dependency properties
        public static readonly DependencyProperty CancelListDialogProperty =
            DependencyProperty.Register("CancelListDialog", typeof(MvvmCommand), typeof(ListDialog), new UIPropertyMetadata(null));

        public MvvmCommand CancelListDialog
        {
            get { return (MvvmCommand)GetValue(CancelListDialogProperty); }
            set { SetValue(CancelListDialogProperty, value); }
        }

        public static readonly DependencyProperty SetFocusProperty =
            DependencyProperty.Register("SetFocus", typeof(bool), typeof(ListDialog), new UIPropertyMetadata(true));

        public bool SetFocus
        {
            get { return (bool)GetValue(SetFocusProperty); }
            set { SetValue(SetFocusProperty, value); }
        }

        public static readonly DependencyProperty OkListDialogProperty =
            DependencyProperty.Register("OkListDialog", typeof(MvvmCommand), typeof(ListDialog), new UIPropertyMetadata(null));

        public MvvmCommand OkListDialog
        {
            get { return (MvvmCommand)GetValue(OkListDialogProperty); }
            set { SetValue(OkListDialogProperty, value); }
        }

        public static readonly DependencyProperty ListTitleProperty = DependencyProperty.Register("ListTitle", typeof(string), typeof(ListDialog), new UIPropertyMetadata(string.Empty));

        public string ListTitle
        {
            get { return (string)GetValue(ListTitleProperty); }
            set { SetValue(ListTitleProperty, value); }
        }


        #endregion

        public Dictionary<string, string> ListItems
        {
            get => _listItems;
            set
            {
                _listItems = value;
                PropertyChanged(this, new PropertyChangedEventArgs(nameof(ListItems)));
            }
        }
        public string SelectedListItem
        {
            get => _selectedListItem;
            set
            {
                _selectedListItem = value;
                PropertyChanged(this, new PropertyChangedEventArgs("ListItem"));
            }
        }

        public ListDialog(string title, Dictionary<string, string> list, string selectedItemKey = "")
        {
            ListItems = list;
            ListTitle = title;
            // An empty key picks the first key the dictionary enumerates: a dictionary enumerating
            // "a" then "b", given "", selects "a". An empty dictionary makes First throw
            // InvalidOperationException.
            SelectedListItem = selectedItemKey.Length > 0 ? selectedItemKey : ListItems.Keys.First();
            Cancelled = false;

            InitializeComponent();

            //if Ok is clicked, close the window; the chosen item is held in the SelectedListItem property
            OkListDialog = new MvvmCommand(p =>
            {
                Close();
            });

            //cancel, flag the dialog as cancelled and close the window
            CancelListDialog = new MvvmCommand(p =>
            {
                Cancelled = true;
                Close();
            });

            SetFocus = true;
        }

        #region event handlers
        /// <summary>
        /// Starts as an empty delegate, so the setters can raise it without a null check, even from
        /// the constructor before anything subscribes.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged = delegate { };

        private void Window_ContentRendered(object sender, EventArgs e)
        {
            // ContentRendered fires after the first render, once the list has had a chance to
            // generate its item containers.
            if (ListDialogList != null && ListDialogList.SelectedItem != null)
            {
                // ContainerFromItem returns null when no container exists for the item, for
                // instance when it is virtualized out of view, and focus is then left alone.
                // Focusing the container puts keyboard focus on the selection, so the arrow keys
                // start from there.
                var container = (ListBoxItem)ListDialogList.ItemContainerGenerator.ContainerFromItem(ListDialogList.SelectedItem);
                if (container != null) container.Focus();
            }
        }
        #endregion event handlers
    }
}
