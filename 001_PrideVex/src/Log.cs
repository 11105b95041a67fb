/*
 * Holds one process-wide FileLog and a general SwitchLog in static fields, and supplies
 * machine-wide and per-user data folders named after the product. CreateInstance must run before
 * General or Instance return anything but null; it picks a writable folder, falling back to the
 * shared data folder and then the temp folder. SwitchLog filters each message by a TraceSwitch
 * level, adds its name as a prefix and passes the text to a FileLog. CloseInstance flushes and
 * drops both.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Security.AccessControl;
using System.Security.Principal;

namespace PrideVex
{
    public sealed class Log
    {
        private static SwitchLog _generalLog = null;
        private static FileLog _instance;

        // Summary:
        //     This routine creates the one permitted instance of the Log object
        //     It writes the Log to the common application data folder
        public static void CreateInstance()
        {
            // If the first attempt throws, creation is tried once more with the same folder and
            // the exception is written to the new log.
            try
            {
                CreateInstance(CommonApplicationData);
            }
            catch (Exception exception)
            {
                CreateInstance(CommonApplicationData);
                _instance.WriteLine(exception.ToString(), TraceLevel.Error);
            }
        }

        public static void CreateInstance(string path)
        {
            // File names start with the product name and a space, and files older than seven days
            // are removed.
            CreateInstance(path, string.Format("{0} ", ProductName), 7);
        }

        public static void CreateInstance(string path, string filenameNamePrefix, int archiveDays)
        {
            var os = Environment.OSVersion.Platform;
            // Permission is only checked on Windows NT; on other platforms the given path is used
            // as is.
            if (os == PlatformID.Win32NT && !CanWrite(path))
            {
                if (!CanWrite(CommonApplicationData))
                {
                    Trace.WriteLine(string.Format("'{0}' and '{1}' directories readonly - writing logs to temp folder", path, CommonApplicationData));
                    path = Path.GetTempPath();
                }
                else
                {
                    Trace.WriteLine(string.Format("'{0}' readonly - writing logs to common application data", path));
                    path = CommonApplicationData;
                }
            }
            _instance = new FileLog(path, filenameNamePrefix, archiveDays);
            // The General switch starts at Info and writes through this FileLog.
            _generalLog = new SwitchLog("General", "", TraceLevel.Info, _instance);
        }

        /// <summary>
        /// Returns true once any access rule, explicit or inherited, carries the Write right for an
        /// identity the current user belongs to; platforms other than Windows NT always count as
        /// writable.
        /// </summary>
        private static bool CanWrite(string path)
        {
            var os = Environment.OSVersion.Platform;
            if (os == PlatformID.Win32NT)
            {
                // ReSharper disable PossibleNullReferenceException
                var principal = new WindowsPrincipal(WindowsIdentity.GetCurrent() ?? new WindowsIdentity(""));
                // ReSharper restore PossibleNullReferenceException
                var accessRules = Directory.GetAccessControl(path, AccessControlSections.Access).GetAccessRules(true, true, typeof(NTAccount));
                foreach (FileSystemAccessRule rule in accessRules)
                {
                    if (principal.IsInRole(rule.IdentityReference.Value) && (rule.FileSystemRights & FileSystemRights.Write) != 0)
                    {
                        return true;
                    }
                }
            }
            else
            {
                return true;
            }
            return false;
        }

        // Summary:
        //     This routine closes down the Log object and releases the pointer
        public static void CloseInstance()
        {
            _generalLog = null;
            if (_instance != null)
            {
                // Close drains the queue and writes the end banner; the Dispose after it finds the
                // writer already gone and does nothing.
                _instance.Close();
                _instance.Dispose();
                _instance = null;
            }
        }

        public static string CommonApplicationData
        {
            get
            {
                // Each folder property creates its folder when it is missing, so callers can write
                // into the returned path directly.
                var result = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), @"VelroTo\" + ProductName);
                if (!Directory.Exists(result))
                {
                    Directory.CreateDirectory(result);
                }
                return result;
            }
        }

        public static string ProductName
        {
            get
            {
                var executingAssembly = Assembly.GetEntryAssembly();

                // Uses the executable's product name from its version resource, falling back to
                // the assembly name when that is empty.
                var versionInfo = FileVersionInfo.GetVersionInfo(executingAssembly.Location);
                return string.IsNullOrEmpty(versionInfo.ProductName) ? executingAssembly.GetName().Name : versionInfo.ProductName;
            }
        }

        public static string RoamingApplicationData
        {
            get
            {
                var result = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), @"VelroTo\" + ProductName);
                if (!Directory.Exists(result))
                {
                    Directory.CreateDirectory(result);
                }
                return result;
            }
        }

        public static string LocalApplicationData
        {
            get
            {
                var result = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), @"VelroTo\" + ProductName);
                if (!Directory.Exists(result))
                {
                    Directory.CreateDirectory(result);
                }
                return result;
            }
        }

        public static SwitchLog General => _generalLog;

        public static FileLog Instance => _instance;
    }

    public class SwitchLog
    {
        readonly TraceSwitch _switch;
        readonly FileLog _logInstance;

        /// <summary>
        /// Binds to Log.Instance as it is when this runs; a switch created before CreateInstance
        /// holds null, and each of its writes ends in the Trace message in WriteLine.
        /// </summary>
        public SwitchLog(string switchName)
            : this(switchName, switchName, TraceLevel.Info, Log.Instance)
        {
        }

        public SwitchLog(string switchName, string description, TraceLevel defaultValue, FileLog logInstance)
        {
            if (switchName == null) throw new ArgumentNullException(nameof(switchName));

            if (string.IsNullOrEmpty(description))
            {
                // if description not supplied use switchname
                description = switchName;
            }

            _logInstance = logInstance;
            // The padded description plus " - " becomes the prefix of every line; the level may
            // come from the application's configured switch of the same name, otherwise from
            // defaultValue.
            _switch = new TraceSwitch(switchName, description.PadRight(10) + " - ", defaultValue.ToString());
        }

        public void WriteLine(string text, TraceLevel level)
        {
            try
            {
                // TraceLevel runs Off 0, Error 1, Warning 2, Info 3, Verbose 4, so a message
                // passes when its level is at or below the switch: at Info, errors and warnings
                // pass but Verbose 4 is dropped.
                if (_switch.Level < level) return;
                var logText = _switch.Description + text;
                // FileLog adds the level name in front, giving lines such as "Warning    - General
                // - disk low".
                _logInstance.WriteLine(logText, level);
            }
            catch (Exception exception)
            {
                if (_logInstance == null)
                {
                    Trace.WriteLine(string.Format("LogInstance is nothing - failed to write '{0}'", text));
                }
                else
                {
                    Trace.WriteLine("SwitchLog.WriteLine - " + exception.Message);
                }
            }
        }

        public void WriteLine(string text)
        {
            WriteLine(text, TraceLevel.Info);
        }

        /// <summary>
        /// Formats with the invariant culture, while the Verbose, Error and Warning overloads use
        /// the current culture.
        /// </summary>
        public void WriteLine(string format, params object[] args)
        {
            WriteLine(GenerateString(System.Globalization.CultureInfo.InvariantCulture, format, args));
        }

        public void WriteVerbose(string text)
        {
            WriteLine(text, TraceLevel.Verbose);
        }

        public void WriteVerbose(string format, params object[] args)
        {
            WriteLine(GenerateString(format, args), TraceLevel.Verbose);
        }

        public void WriteError(string text)
        {
            WriteLine(text, TraceLevel.Error);
        }

        public void WriteError(string format, params object[] args)
        {
            WriteLine(GenerateString(format, args), TraceLevel.Error);
        }

        public void WriteWarning(string text)
        {
            WriteLine(text, TraceLevel.Warning);
        }

        public void WriteWarning(string format, params object[] args)
        {
            WriteLine(GenerateString(format, args), TraceLevel.Warning);
        }

        public TraceLevel Level
        {
            get { return _switch.Level; }
            set { _switch.Level = value; }
        }

        /// <summary>
        /// A format that does not match its arguments, such as "{1}" with one argument, returns a
        /// marker text naming the format instead of throwing into the caller.
        /// </summary>
        private string GenerateString(string format, params object[] args)
        {
            try
            {
                return string.Format(format, args);
            }
            catch
            {
                return "UNABLE TO FORMAT ERROR STRING '" + format + "' with " + args.Length + " arguments supplied";
            }
        }

        private string GenerateString(System.Globalization.CultureInfo culture,
                                      string format, params object[] args)
        {
            try
            {
                return string.Format(System.Globalization.CultureInfo.InvariantCulture, format, args);
            }
            catch (Exception)
            {
                return "UNABLE TO FORMAT ERROR STRING '" + format + "' with " + args.Length + " arguments supplied";
            }
        }
    }
}
