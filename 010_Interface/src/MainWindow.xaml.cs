/*
 * Builds the main view model, binds it to this window, and tears it down on restart, close request
 * or window closing. LoadApp creates an AppVM and subscribes to its restart and close events. It
 * then selects the studio and the show on the unit, runs recording clean-up, and only then sets
 * DataContext, which Program checks before showing the window. A restart event disposes the
 * current view model and loads a new one; a close event disposes it and exits the process.
 */
using System;
using System.Windows;
using System.Windows.Threading;
using VelroTo.Common;
using Core.Model;
using Core.Tools;
using Interface.ViewModel;

namespace Interface
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow
    {
        /// <summary>
        /// Replaced on every LoadApp; DisposeApp detaches this window's handlers from it, so a
        /// disposed model cannot trigger a restart or an exit.
        /// </summary>
        private AppVM _mainVM;

        public MainWindow()
        {
            try
            {
                InitializeComponent();
                // Any exception left unhandled on the UI thread is logged and shown, then ends the
                // process with exit code 0.
                Application.Current.Dispatcher.UnhandledException += Dispatcher_UnhandledException;
                LoadApp();
            }
            catch (Exception ex)
            {
                Log.General.WriteError("FATAL - Main window crash {0}", ex);
                MessageBox.Show("Application must close. Please check log.", "Fatal error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        public void LoadApp()
        {
            try
            {
                _mainVM = new AppVM();
                _mainVM.RestartAppChanged += _mainVM_RestartAppChanged;
                _mainVM.CloseAppEvent += _mainVM_CloseAppEvent;

                new UpdaterComms();

                // The show is only changed after the studio change succeeded. A failure of either
                // closes the window and ends loading, so DataContext stays unset.
                if (!_mainVM.ChangeStudio())
                {
                    MessageBox.Show("Brabevex unit is not responding to studio selection. Please try restarting the Brabevex unit.");
                    Close();
                    return;
                }
                else if (!_mainVM.ChangeShow())
                {
                    MessageBox.Show("Brabevex unit is not responding to show selection. Please try restarting the Brabevex unit.");
                    Close();
                    return;
                }

                // Runs only after both selections succeed; setting DataContext last marks the load
                // as successful for Program.
                _mainVM.mainModel.RecordingCleanUp();
                DataContext = _mainVM;
            }
            catch (UserAbortedException abortEx)
            {
                // A user abort is logged with no message box, then the window is closed; a failure
                // while closing is only logged.
                Log.General.WriteLine("User aborted, closing application. {0}", abortEx.ToString());
                try
                {
                    Close();
                }
                catch (Exception closeEx)
                {
                    Log.General.WriteLine("Problem shutting down. {0}", closeEx.ToString());
                }
            }
            catch (Exception ex)
            {
                // An exception whose message is exactly "User quit" is treated as a quit: no
                // message box and no error log, but the window still closes.
                if (ex.Message.CompareTo("User quit") != 0)
                {
                    MessageBox.Show(ex.Message, "Application must close", MessageBoxButton.OK, MessageBoxImage.Error);
                    Log.General.WriteError("FATAL - {0} Stack: {1}", ex.Message, ex.StackTrace);
                }
                try
                {
                    Close();
                }
                catch (Exception closeEx)
                {
                    Log.General.WriteLine("Problem shutting down. {0}", closeEx.ToString());
                }
            }
        }

        private void _mainVM_CloseAppEvent(object sender, EventArgs e)
        {
            Log.General.WriteLine("Application closing by request");
            DisposeApp();
            // Disposal must come first because Exit ends the process and this method never returns
            // to its caller.
            Environment.Exit(0);
        }

        private void _mainVM_RestartAppChanged(object sender, EventArgs e)
        {
            Log.General.WriteLine("Restarting app");
            DisposeApp();
            // LoadApp builds a fresh AppVM and rebinds it; if studio or show selection fails
            // there, the window closes instead.
            LoadApp();
        }

        private void Dispatcher_UnhandledException(object sender, DispatcherUnhandledExceptionEventArgs e)
        {
            Log.General.WriteError("FATAL - Application must close. {0}", e.Exception);
            MessageBox.Show("Application must close. Please check log.", "Fatal error", MessageBoxButton.OK, MessageBoxImage.Error);
            Environment.Exit(0);
        }

        protected override void OnClosed(EventArgs e)
        {
            DisposeApp();
        }

        /// <summary>
        /// Can run once per view model: on restart, on the close request and again from OnClosed.
        /// The Brabevex model is disposed before the view model that holds it.
        /// </summary>
        private void DisposeApp()
        {
            if (_mainVM != null)
            {
                if (_mainVM.mainModel != null && _mainVM.mainModel.BrabevexModel != null)
                {
                    _mainVM.mainModel.BrabevexModel.Dispose();
                }
                _mainVM.RestartAppChanged -= _mainVM_RestartAppChanged;
                _mainVM.CloseAppEvent -= _mainVM_CloseAppEvent;
                _mainVM.Dispose();
            }
        }

        private void MyMainWindow_ContentRendered(object sender, EventArgs e)
        {
            // ContentRendered comes after the first render, so the bound view exists when producer
            // mode is applied and the mode buttons are synced.
            _mainVM.UserMode = Mode.Producer;
            _mainVM.UserModeButtonCheck();
        }
    }
}
