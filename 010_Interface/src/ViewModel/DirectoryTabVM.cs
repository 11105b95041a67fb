/*
 * Drives the directory tab: a list of DirectoryEntryVM objects shown through a view sorted by
 * CallerName, a NewEntry object for the edit form, and commands to add, call and delete entries.
 * Adding and deleting go through MainVM.mainModel, and the local list changes only when that call
 * succeeds. Remove drops an entry by ID when it was deleted by another client. LiteMode caps the
 * list at five entries and blocks adding past that, and SwitchModes moves between that state and a
 * full reload. Whether private entries are offered depends on the Brabevex system type being Vx.
 * The constructor taking an AppVM must be used, since the commands and callbacks read the
 * collections and MainVM it sets.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Collections.ObjectModel;
using Core;
using System.Windows.Data;
using System.ComponentModel;

namespace Interface.ViewModel
{
    public class DirectoryTabVM : ViewModelBase
    {
        #region Properties

        /// <summary>
        /// Gives access to mainModel, used for the cloud calls, the Brabevex system type and the
        /// studio and show names.
        /// </summary>
        public static readonly DependencyProperty MainVMProperty =
            DependencyProperty.Register("MainVM", typeof(AppVM), typeof(DirectoryTabVM)
                    );

        public AppVM MainVM
        {
            get { return (AppVM)GetValue(MainVMProperty); }
            set { SetValue(MainVMProperty, value); }
        }

        /// <summary>
        /// Bound to the add form. The add command reads its CallerName and Number to decide whether
        /// saving is allowed, and it is replaced by a fresh instance after a successful save or a
        /// Reset.
        /// </summary>
        public static readonly DependencyProperty NewEntryProperty =
                DependencyProperty.Register("NewEntry", typeof(DirectoryEntryVM), typeof(DirectoryTabVM)
                    );

        public DirectoryEntryVM NewEntry
        {
            get { return (DirectoryEntryVM)GetValue(NewEntryProperty); }
            set { SetValue(NewEntryProperty, value); }
        }


        public static readonly DependencyProperty AddEntryCommandProperty =
            DependencyProperty.Register("AddEntryCommand", typeof(MvvmCommand), typeof(DirectoryTabVM)
                    );

        public MvvmCommand AddEntryCommand
        {
            get { return (MvvmCommand)GetValue(AddEntryCommandProperty); }
            set { SetValue(AddEntryCommandProperty, value); }
        }

        /// <summary>
        /// Sorted by CallerName ascending; SelectedIndex is an index into this view, not into
        /// DirectoryList.
        /// </summary>
        public static readonly DependencyProperty DirectoryListViewProperty =
                DependencyProperty.Register("DirectoryListView", typeof(ListCollectionView), typeof(DirectoryTabVM) );

        public ListCollectionView DirectoryListView
        {
            get { return (ListCollectionView)GetValue(DirectoryListViewProperty); }
            set { SetValue(DirectoryListViewProperty, value); }
        }

        public static readonly DependencyProperty DirectoryListProperty =
                DependencyProperty.Register("DirectoryList", typeof(ObservableCollection<DirectoryEntryVM>), typeof(DirectoryTabVM)
                    );

        public ObservableCollection<DirectoryEntryVM> DirectoryList
        {
            get { return (ObservableCollection<DirectoryEntryVM>)GetValue(DirectoryListProperty); }
            set { SetValue(DirectoryListProperty, value); }
        }


        /// <summary>
        /// The callback marks the newly selected entry Selected and clears the flag on the entry at
        /// the previous index. DeleteCommand reads that flag. A change to -1 runs none of this, so
        /// the last selected entry keeps Selected true; moving from 3 to 1 sets item 1 and clears
        /// item 3.
        /// </summary>
        public static readonly DependencyProperty SelectedIndexProperty =
                DependencyProperty.Register("SelectedIndex", typeof(int), typeof(DirectoryTabVM),
                    new PropertyMetadata(-1, (s, e) =>
                        {
                            if ((int)e.NewValue > -1)
                            {
                                DirectoryTabVM vm = (DirectoryTabVM)s;
                                if (vm != null)
                                {
                                    Object item = vm.DirectoryListView.GetItemAt((int)e.NewValue);
                                    if (item is DirectoryEntryVM)
                                        ((DirectoryEntryVM) item).Selected = true;

                                    if ((int)e.OldValue > -1)
                                    {
                                        Object olditem = vm.DirectoryListView.GetItemAt((int)e.OldValue);
                                        if (olditem is DirectoryEntryVM)
                                            ((DirectoryEntryVM)olditem).Selected = false;
                                    }                                    
                                }
                            }
                        })
                    );

        public int SelectedIndex
        {
            get { return (int)GetValue(SelectedIndexProperty); }
            set { SetValue(SelectedIndexProperty, value); }
        }

        /// <summary>
        /// Defaults to false here and becomes true only through Reset, until Add delivers entries.
        /// </summary>
        public static readonly DependencyProperty WaitingForDirectoriesProperty =
                DependencyProperty.Register("WaitingForDirectories", typeof(bool), typeof(DirectoryTabVM),
                                new PropertyMetadata(false)
                    );

        public bool WaitingForDirectories
        {
            get { return (bool)GetValue(WaitingForDirectoriesProperty); }
            set { SetValue(WaitingForDirectoriesProperty, value); }
        }

        // Call Command
        public static readonly DependencyProperty CallCommandProperty =
            DependencyProperty.Register("CallCommand", typeof(MvvmCommand), typeof(DirectoryTabVM)
                    );

        public MvvmCommand CallCommand
        {
            get { return (MvvmCommand)GetValue(CallCommandProperty); }
            set { SetValue(CallCommandProperty, value); }
        }

        // Delete Command
        public static readonly DependencyProperty DeleteCommandProperty =
            DependencyProperty.Register("DeleteCommand", typeof(MvvmCommand), typeof(DirectoryTabVM)
                    );

        public MvvmCommand DeleteCommand
        {
            get { return (MvvmCommand)GetValue(DeleteCommandProperty); }
            set { SetValue(DeleteCommandProperty, value); }
        }

        // Lite Mode
        public static readonly DependencyProperty LiteModeProperty =
            DependencyProperty.Register("LiteMode", typeof(bool), typeof(DirectoryTabVM),
                                new PropertyMetadata(false)
                    );

        /// <summary>
        /// When true, adding is limited to five entries, and switching into it trims the list to
        /// five.
        /// </summary>
        public bool LiteMode
        {
            get { return (bool)GetValue(LiteModeProperty); }
            set { SetValue(LiteModeProperty, value); }
        }


        // Private Directories.
        public static readonly DependencyProperty ShowGlobalPrivateProperty =
            DependencyProperty.Register("ShowGlobalPrivate", typeof(bool), typeof(DirectoryTabVM),
                                new PropertyMetadata(true)
                    );
       
        /// <summary>
        /// True only for the Vx system type, as set in the constructor.
        /// </summary>
        public bool ShowGlobalPrivate
        {
            get { return (bool)GetValue(ShowGlobalPrivateProperty); }
            set { SetValue(ShowGlobalPrivateProperty, value); }
        }

         #endregion
       
        public DirectoryTabVM() { }


        #region constructor
        /// <summary>
        /// MainVM is assigned first because the system type check reads it. NewEntry and the
        /// collections must exist before SetupCommands, whose can-execute checks read them.
        /// </summary>
        public DirectoryTabVM(AppVM mainVM)
        {
            MainVM = mainVM;
            // Create the new directory entry object for the UI edit control
            NewEntry = new DirectoryEntryVM(new DirectoryEntryModel());

            DirectoryList = new ObservableCollection<DirectoryEntryVM>();
            DirectoryListView =  new ListCollectionView(DirectoryList);
            DirectoryListView.SortDescriptions.Add(new SortDescription("CallerName", ListSortDirection.Ascending));

            // On non-Vx systems the private option is hidden and NewEntry is forced to public, so
            // SaveToCloud will not stamp studio and show names onto it.
            if (mainVM.mainModel.BrabevexModel.SystemType == Core.Brabevex.BrabevexSystemType.Vx)
            {
                ShowGlobalPrivate = true;
            }
            else
            {
                ShowGlobalPrivate = false;
                NewEntry.IsPrivate = false;
            }

            SetupCommands();
        }

        #endregion

        #region command

        /// <summary>
        /// Each can-execute check also copies its result to IsButtonEnabled when the parameter is
        /// itself an MvvmCommand, and returns the same value.
        /// </summary>
        private void SetupCommands()
        {
            // adding a new directory entry
            AddEntryCommand = new MvvmCommand(parameter =>
            {
                 SaveToCloud();             

            }, (parameter) =>
            {
                // Adding requires a non-empty name and number. In lite mode the list must also
                // hold fewer than five entries: 4 entries allows it, 5 does not.
                bool result = false;

                if (NewEntry.CallerName.Length > 0 && NewEntry.Number.Length > 0)
                {
                    if (!LiteMode || DirectoryList.Count < 5)
                         result = true;
                }

                MvvmCommand command = parameter as MvvmCommand;
                if (command != null)
                {
                    command.IsButtonEnabled = result;
                }

                return result;
            });

            // handling the call command from the directory entry
            CallCommand = new MvvmCommand(parameter =>
            {
                // Dials the entry's number through MainVM on a free line; any other parameter type
                // does nothing.
                if (parameter is DirectoryEntryVM)
                    MainVM.DialFromFreeLine(((DirectoryEntryVM)parameter).Number);

            }, (parameter) =>
            {
                    bool result = false;

                    // Enabled only for a directory entry that has a non-empty number.
                    if (parameter is DirectoryEntryVM && ((DirectoryEntryVM)parameter).Number.Length > 0 )
                        result = true;

                    MvvmCommand command = parameter as MvvmCommand;
                    if (command != null)
                    {
                        command.IsButtonEnabled = result;
                    }

                    return result;
            });

            // handling the delete command from teh directory entry.
            DeleteCommand = new MvvmCommand(parameter =>
            {
                // Starts the cloud delete; the entry leaves the list only if the cloud call
                // succeeds.
                if (parameter is DirectoryEntryVM)
                {
                    DirectoryEntryVM entry = (DirectoryEntryVM) parameter;
                    DeleteFromCloud(entry);
                }

            }, (parameter) =>
            {
                bool result = false;

                // Only an entry flagged Selected by the SelectedIndex callback can be deleted.
                if (parameter is DirectoryEntryVM)
                    result = ((DirectoryEntryVM)parameter).Selected;

                MvvmCommand command = parameter as MvvmCommand;
                if (command != null)
                {
                    command.IsButtonEnabled = result;
                }

                return result;
            });           
        }
        #endregion

        /// <summary>
        /// Entries with no DirectoryEntryID are skipped, since they were never stored in the cloud.
        /// A false result leaves the entry in the list.
        /// </summary>
        private async void DeleteFromCloud(DirectoryEntryVM entry)
        {
            // Send to Cloud
            if (entry.Model.DirectoryEntryID != null)
            {
                bool result = await MainVM.mainModel.DeleteDirectoryEntry(entry.Model);

                if (result)
                    DirectoryList.Remove(entry);

            }
        }
        /// <summary>
        /// Copies the form fields into NewEntry's model, and for private entries stamps the current
        /// studio and show names onto it. Only when the cloud returns a new ID is that ID stored, a
        /// new DirectoryEntryVM over the same model added to the list, and the form replaced. A
        /// null result leaves the form filled so the user can retry.
        /// </summary>
        private async void SaveToCloud()
        {
            // Send to Cloud
            NewEntry.Model.Name = NewEntry.CallerName;
            NewEntry.Model.Number = NewEntry.Number;
            NewEntry.Model.Location = NewEntry.Location;

            if (NewEntry.IsPrivate)
            {
                NewEntry.Model.StudioName = MainVM.mainModel.BrabevexModel.StudioName;
                NewEntry.Model.ShowName = MainVM.mainModel.BrabevexModel.ShowName;
            }

            int? result = await MainVM.mainModel.AddDirectoryEntry(NewEntry.Model);

            // update the UI

            if (result != null)
            {
                NewEntry.Model.DirectoryEntryID = result;
                DirectoryList.Add(new DirectoryEntryVM(NewEntry.Model));
                NewEntry = new DirectoryEntryVM();

            }
        }

        /// <summary>
        /// Appends every entry as given, with no duplicate check. The five-entry limit is enforced
        /// only by the add command and ActivateLiteMode.
        /// </summary>
        public void Add(List<DirectoryEntryModel> directories)
        {
            WaitingForDirectories = false;
            directories.ForEach(entry =>
            {
                DirectoryList.Add(new DirectoryEntryVM(entry));
            });
        }

        #region reset content of the message area
        /// <summary>
        /// Returns the tab to its initial waiting state: empty list, no selection, and a blank form
        /// whose private flag follows the Vx system type.
        /// </summary>
        internal void Reset()
        {
            DirectoryList.Clear();
            WaitingForDirectories = true;
            SelectedIndex = -1;
            NewEntry = new DirectoryEntryVM();
            NewEntry.IsPrivate = MainVM.mainModel.BrabevexModel.SystemType == Core.Brabevex.BrabevexSystemType.Vx;
        }

        #endregion

        #region removing a single directory message from the UI (triggered by a response from the cloud)
        /// <summary>
        /// SingleOrDefault throws if two listed entries share the ID. Entries whose ID is null
        /// never match. The log line is written only when the entry was found and removed.
        /// </summary>
        internal void Remove(int directoryID)
        {
           

            var result = DirectoryList.SingleOrDefault(d => d.Model.DirectoryEntryID == directoryID);

            if (result != null)
            {
                if (DirectoryList.Remove(result))
                VelroTo.Common.Log.General.WriteVerbose($"Directory {result.Model.Name} for number {result.Model.Number} with ID {result.Model.DirectoryEntryID} has been removed as it was deleted by another client");
            }
 
        }

        #endregion

        #region mode for full license or lite mode with five entries only
        /// <summary>
        /// LiteMode is set before the list changes. A full license clears the list and requests the
        /// entries again from the cloud; otherwise the list is trimmed to five.
        /// </summary>
        public async void SwitchModes(bool fullLicense)
        {
            LiteMode = !fullLicense;

            if (fullLicense)
            {
                Reset();
                await MainVM.mainModel.CloudCommunication.ListDirectoryEntries();
            }
            else
            {
                ActivateLiteMode();
            }
        }

        /// <summary>
        /// Keeps the first five positions of DirectoryList, which follow insertion order rather
        /// than the sorted view. With 8 entries, indexes 7, 6 and 5 are removed from the end so the
        /// lower indexes do not shift.
        /// </summary>
        private void ActivateLiteMode()
        {
            for (int i = DirectoryList.Count - 1; i >= 5; i--)
                DirectoryList.RemoveAt(i);
        }

        #endregion
    }
}
