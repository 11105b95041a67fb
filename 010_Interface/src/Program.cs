/*
 * Entry point that runs the app without App.xaml. It creates a bare Application, hooks fatal-error
 * handlers, prepares the log folder and log, then takes a named global mutex so only one instance
 * runs. It loads the shared resource dictionary, constructs MainWindow, and shows it modally only
 * if loading gave it a DataContext. The mutex handle is disposed on every path out of Main.
 */
using System;
using System.IO;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Threading;
using System.Windows;
using System.Windows.Threading;
using VelroTo.Common;

namespace Interface
{
    public class Program
    {
        private static Application _application;

        [STAThread]
        private static void Main(string[] commandLineArguments)
        {
            Mutex mutex = null;
            try
            {
                _application = new Application();
                // Both handlers log, show the same message and call Environment.Exit(0), so
                // whichever runs first ends the process.
                _application.Dispatcher.UnhandledException += Dispatcher_UnhandledException;
                _application.DispatcherUnhandledException += _application_DispatcherUnhandledException;

                // Logs go under the machine-wide application data folder, which is created here if
                // missing.
                string logFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "VelroTo\\XScreen2");
                if (!Directory.Exists(logFolder))
                {
                    Directory.CreateDirectory(logFolder);
                }

                Log.CreateInstance(logFolder, "XScreen2 ", 7);
                Log.General.WriteLine("Main app started");

                mutex = new Mutex(false, "Global\\XScreen2");
                // The "Global\\" prefix makes the name shared across all sessions. With a zero
                // timeout the call returns at once, false when another process already holds the
                // mutex, and this instance then stops.
                if (!mutex.WaitOne(TimeSpan.Zero, true))
                {
                    Log.General.WriteError("XScreen is already running");
                    MessageBox.Show("XScreen is already running!", "XScreen 2");
                    return;
                }

                // This Application is not App, so App.xaml's resources are never read: the icons
                // and chat styles the converters look up are loaded here.
                _application.Resources = (ResourceDictionary)Application.LoadComponent(new Uri("/Interface;component/Resources.xaml", UriKind.Relative));

                MainWindow mainWindow = new MainWindow();
                // A null DataContext means MainWindow.LoadApp failed and has already reported it.
                // Otherwise ShowDialog runs the message loop until the window closes, since
                // Application.Run is never called.
                if (mainWindow.DataContext != null)
                {
                    mainWindow.ShowDialog();
                }
                else
                {
                    Log.General.WriteError("Problem starting application, closing.");
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "FATAL", MessageBoxButton.OK, MessageBoxImage.Error);
                Log.General.WriteError(ex.ToString());
            }
            finally
            {
                // The mutex is null only if something throws before it is created.
                if (mutex != null)
                {
                    mutex.Dispose();
                }
            }
        }

        private static void _application_DispatcherUnhandledException(object sender, DispatcherUnhandledExceptionEventArgs e)
        {
            Log.General.WriteError("Application must close. Error: {0}, Stack: {1}", e.Exception.Message, e.Exception.StackTrace);
            MessageBox.Show("Application must close. Please check log.", "Fatal error", MessageBoxButton.OK, MessageBoxImage.Error);
            Environment.Exit(0);
        }

        private static void Dispatcher_UnhandledException(object sender, DispatcherUnhandledExceptionEventArgs e)
        {
            Log.General.WriteError("Application must close. Error: {0}, Stack: {1}", e.Exception.Message, e.Exception.StackTrace);
            MessageBox.Show("Application must close. Please check log.", "Fatal error", MessageBoxButton.OK, MessageBoxImage.Error);
            Environment.Exit(0);
        }

        public class MutexLocker : IDisposable
        {
            private Mutex _mutex;

            /// <summary>
            /// Creates or opens a named mutex without taking ownership. Its access rule grants
            /// every user Modify and Synchronize rights, so processes running under other accounts
            /// can open the same name.
            /// </summary>
            public MutexLocker(string id)
            {
                bool createdNew;
                MutexSecurity security = new MutexSecurity();
                security.AddAccessRule(new MutexAccessRule(new SecurityIdentifier(WellKnownSidType.WorldSid, null), MutexRights.Modify | MutexRights.Synchronize, AccessControlType.Allow));
                try
                {
                    _mutex = new Mutex(false, id, out createdNew, security);
                }
                catch (WaitHandleCannotBeOpenedException)
                {
                    throw;
                }
                catch (UnauthorizedAccessException)
                {
                    throw;
                }
            }

            /// <summary>
            /// Releases the mutex, then closes the handle; setting the field to null makes a second
            /// Dispose do nothing.
            /// </summary>
            public void Dispose()
            {
                if (_mutex != null)
                {
                    _mutex.ReleaseMutex();
                    _mutex.Dispose();
                }
                _mutex = null;
            }
        }
    }
}
