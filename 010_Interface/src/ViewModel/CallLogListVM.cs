/*
 * Holds the call log entries shown in the UI as CallLogVM objects in a private
 * ObservableCollection. The UI reads them through a ListCollectionView that sorts newest first by
 * StartTime and filters by SearchText. Add appends new entries and keeps at most 500, Update swaps
 * in fresh view models for records already present, and Reset empties the list and marks it as
 * waiting. SwitchModes either reloads everything through MainVM's cloud communication or prunes to
 * the last six hours. The property callbacks read CallLogsView and MainVM, so they depend on the
 * constructor that takes an AppVM.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Collections.ObjectModel;
using System.ComponentModel;
using Core;
using Core.Model;
using System.Windows.Data;

namespace Interface.ViewModel
{
    public class CallLogListVM : ViewModelBase
    {
        #region Properties
        /// <summary>
        /// The sorted and filtered view the UI binds to; its indexes follow the sort and filter, so
        /// they are not positions in CallLogs.
        /// </summary>
        public static readonly DependencyProperty CallLogsViewProperty =
                DependencyProperty.Register("CallLogsView", typeof(ListCollectionView), typeof(CallLogListVM)
                    );

        public ListCollectionView CallLogsView
        {
            get { return (ListCollectionView)GetValue(CallLogsViewProperty); }
            set { SetValue(CallLogsViewProperty, value); }
        }


        /// <summary>
        /// Backing store for every add, replace and remove; the view wraps this instance, so
        /// reassigning it would leave CallLogsView showing the old collection.
        /// </summary>
        private static readonly DependencyProperty CallLogsProperty =
                DependencyProperty.Register("CallLogs", typeof(ObservableCollection<CallLogVM>), typeof(CallLogListVM)
                    );

        private ObservableCollection<CallLogVM> CallLogs
        {
            get { return (ObservableCollection<CallLogVM>)GetValue(CallLogsProperty); }
            set
            {
                SetValue(CallLogsProperty, value);
            }
        }

        /// <summary>
        /// Starts true so the UI shows a waiting state until the first Add or Update sets it false;
        /// Reset sets it back to true.
        /// </summary>
        public static readonly DependencyProperty WaitingForLogsProperty =
                DependencyProperty.Register("WaitingForLogs", typeof(bool), typeof(CallLogListVM),
                                new PropertyMetadata(true)
                    );

        public bool WaitingForLogs
        {
            get { return (bool)GetValue(WaitingForLogsProperty); }
            set { SetValue(WaitingForLogsProperty, value); }
        }


        /// <summary>
        /// The callback ignores -1 (no selection). It resolves the index against the view, not
        /// CallLogs, so index 0 is the newest visible log even when the search filter hides others.
        /// It passes that item to MainVM.CallLogSelectedIndexChanged.
        /// </summary>
        public static readonly DependencyProperty SelectedIndexProperty =
                DependencyProperty.Register("SelectedIndex", typeof(int), typeof(CallLogListVM),
                    new PropertyMetadata(-1, (s, e) =>
                        {
                            if ((int)e.NewValue > -1)
                            {
                                CallLogListVM listVM = (CallLogListVM)s;
                                if (listVM != null)
                                {
                                    Object item = listVM.CallLogsView.GetItemAt((int)e.NewValue);
                                    if (item is CallLogVM)
                                        listVM.MainVM.CallLogSelectedIndexChanged((CallLogVM)item);
                                }
                            }
                        })
                    );

        public int SelectedIndex
        {
            get { return (int)GetValue(SelectedIndexProperty); }
            set { SetValue(SelectedIndexProperty, value); }
        }

        public static readonly DependencyProperty SelectedChangedCommandProperty =
                DependencyProperty.Register("SelectedChangedCommand", typeof(MvvmCommand), typeof(CallLogListVM));

        public MvvmCommand SelectedChangedCommand
        {
            get { return (MvvmCommand)GetValue(SelectedChangedCommandProperty); }
            set { SetValue(SelectedChangedCommandProperty, value); }
        }

        /// <summary>
        /// Non-empty text installs SearchFilter and empty or null text removes the filter. Each
        /// assignment makes the view re-evaluate its items against the current SearchText, so
        /// typing "ab" then "abc" narrows the list every time.
        /// </summary>
        public static readonly DependencyProperty SearchTextProperty =
                DependencyProperty.Register("SearchText", typeof(string), typeof(CallLogListVM),
                    new PropertyMetadata("",
                    (s, e) =>
                    {
                        CallLogListVM vm = (CallLogListVM)s;
                        if (vm != null)
                        {
                            string val = (e.NewValue != null) ? e.NewValue.ToString() : "";
                            if (vm.CallLogsView.CanFilter)
                            {
                                if (val.Length > 0)
                                    vm.CallLogsView.Filter = new Predicate<Object>(vm.SearchFilter);
                                else
                                    vm.CallLogsView.Filter = null;
                            }
                        }
                    })
                    );

        public string SearchText
        {
            get { return (string)GetValue(SearchTextProperty); }
            set { SetValue(SearchTextProperty, value); }
        }

        /// <summary>
        /// Name, Comment and Location are compared after lowercasing both sides, so "BOB" matches a
        /// Name of "Bobby". Number is compared as given. Non-CallLogVM items are rejected, and
        /// empty text accepts everything.
        /// </summary>
        private bool SearchFilter(object obj)
        {

            if (SearchText.Length > 0)
            {
                CallLogVM log = obj as CallLogVM;
                if (log != null)
                {
                    string search = SearchText.ToLower();

                    return log.Model.Name.ToLower().Contains(search) || log.Model.Comment.ToLower().Contains(search) || log.Model.Number.Contains(search) || log.Model.Location.ToLower().Contains(search);
                }

                return false;

            }
            else
            {
                return true;
            }
            
        }

        #endregion

        #region constructor

        /// <summary>
        /// Passed to every CallLogVM this list creates, which uses it to format StartTimeString.
        /// </summary>
        public bool _twentyFourHourMode;
        public AppVM mainVM;

        public CallLogListVM() { }

        /// <summary>
        /// CallLogs must exist before the view is built around it. Sorting by the "StartTime"
        /// property name relies on CallLogVM exposing a property with exactly that name.
        /// </summary>
        public CallLogListVM(AppVM appVM, bool twentyFourHourMode)
        {
            MainVM = appVM;
            _twentyFourHourMode = twentyFourHourMode;
            CallLogs = new ObservableCollection<CallLogVM>();
            CallLogsView = new ListCollectionView(CallLogs);
            CallLogsView.SortDescriptions.Add(new SortDescription("StartTime", ListSortDirection.Descending));

            SelectedChangedCommand = new MvvmCommand(parameter =>
            {
            }, null);
        }
        #endregion

        #region public actions

        /// <summary>
        /// Each incoming model is matched to an existing entry by PhoneCallRecordID and replaced by
        /// a new CallLogVM at the same index, so its position in CallLogs is kept. Models with no
        /// match are skipped, because IndexOf(null) gives -1. With duplicate IDs only the first
        /// match is replaced.
        /// </summary>
        public void Update(List<CallLogModel> logs)
        {
            WaitingForLogs = false;

            foreach (CallLogModel logModel in logs)
            {
                // find by Call ID and update
                CallLogVM callLogVM = CallLogs.Where(ll => ll.Model.PhoneCallRecordID == logModel.PhoneCallRecordID).FirstOrDefault();

                // there is an issue with indexOf invalid with this collection, so just create a new one!
                int index = CallLogs.IndexOf(callLogVM);
                if (index > -1)
                    CallLogs[index] = new CallLogVM(logModel, _twentyFourHourMode);
            }

        }

        /// <summary>
        /// Appends every model, then trims from the front of CallLogs, which is insertion order and
        /// not StartTime order. With 498 entries and 5 new ones, the first 3 ever added are
        /// removed, leaving 500.
        /// </summary>
        public void Add(List<CallLogModel> logs)
        {
            WaitingForLogs = false;
            logs.ForEach(log =>
                    {
                        CallLogs.Add(new CallLogVM(log, _twentyFourHourMode));
                    });
            while (CallLogs.Count > 500)
                CallLogs.RemoveAt(0);
        }

        /// <summary>
        /// Empties the list and raises the waiting flag, so the UI shows the waiting state until
        /// logs arrive again.
        /// </summary>
        public void Reset()
        {
            CallLogs.Clear();
            WaitingForLogs = true;
        }
       
        public bool LiteMode
        {
            get { return (bool)GetValue(LiteModeProperty); }
            set { SetValue(LiteModeProperty, value); }
        }

        public static readonly DependencyProperty MainVMProperty =
                DependencyProperty.Register("MainVM", typeof(AppVM), typeof(CallLogListVM)
                    );

        public AppVM MainVM
        {
            get { return (AppVM)GetValue(MainVMProperty); }
            set { SetValue(MainVMProperty, value); }
        }


        public static readonly DependencyProperty LiteModeProperty =
                DependencyProperty.Register("LiteMode", typeof(bool), typeof(CallLogListVM),
                                new PropertyMetadata(true)
                    );

        /// <summary>
        /// LiteMode is set first, so bindings switch before the list changes. With a full license,
        /// the list is cleared and a new listing is requested from the cloud. The list stays empty
        /// and waiting until Add or Update is called.
        /// </summary>
        public async void SwitchModes(bool fullLicense)
        {
            LiteMode = !fullLicense;

            if (fullLicense)
            {
                Reset();
                await MainVM.mainModel.CloudCommunication.ListCallLogs();
            }
            else
            {
                ActivateLiteMode();
            }
            

        }

        /// <summary>
        /// Walks from the end so removing an item does not shift the indexes still to be visited.
        /// At 18:00, a log from 11:30 (6.5 hours old) is removed, while one from exactly 12:00 (6.0
        /// hours) is kept, because the test is strictly greater than 6.
        /// </summary>
        private void ActivateLiteMode()
        {
            // remove all messages over six hours old.
            DateTime now = DateTime.Now;
            int count = 0;

            for (int i = CallLogs.Count - 1; i >= 0; i--)
            {
                CallLogVM callLog = CallLogs[i];

                if ( now.Subtract(callLog.StartTime).TotalHours > 6)
                    if (CallLogs.Remove(callLog))
                        count++;
            }
        }


        #endregion


    }
}
