using System;
using System.Collections.Concurrent;
using System.IO;
using System.Net;
using Core.Brabevex;
using Core.Model;
using VelroTo.VX;
using Xunit;

namespace Core.Tests
{
    /// <summary>
    /// Core's phone system on the unit stand-in at its own loopback address: the program's log,
    /// its settings from the INI, and a far-end connection that drives calls at the unit.
    /// </summary>
    public abstract class UnitFixture : IDisposable
    {
        protected readonly IPAddress Address;
        protected readonly VxUnit.VxUnit Unit;
        protected readonly SettingsModel Settings;
        private VxStudio _farEnd;

        /// <summary>The program's folder for its log and INI (010's Program.Main, ConfigModel).</summary>
        protected static readonly string ProgramFolder =
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "VelroTo\\XScreen2");

        static UnitFixture()
        {
            Directory.CreateDirectory(ProgramFolder);
            if (VelroTo.Common.Log.Instance?.LogFileFolder != ProgramFolder)
                VelroTo.Common.Log.CreateInstance(ProgramFolder, "XScreen2 ", 7);
        }

        protected UnitFixture(string address, VxUnit.UnitType type = VxUnit.UnitType.Vx)
        {
            Address = IPAddress.Parse(address);
            Unit = new VxUnit.VxUnit(Address, "user", "", type);
            Settings = new SettingsModel();
        }

        protected BrabevexModel Connect(int studio = 1)
        {
            var model = new BrabevexModel(new ConnectionInfo(Address, 80, "user", ""), Settings);
            Assert.True(model.ChangeActiveStudio(studio));
            return model;
        }

        /// <summary>Sends one of the stand-in's far-end verbs ("ring studio.line#1 ...").</summary>
        protected void FarEnd(string command, int studio = 1)
        {
            if (_farEnd == null)
            {
                _farEnd = new VxStudio(Address, "user", "", studio, "far end", TimeSpan.FromSeconds(3));
                Assert.True(_farEnd.Connect());
            }
            _farEnd.SendMessage(command, "", "");
        }

        /// <summary>Waits up to ten seconds for the condition.</summary>
        protected static void WaitFor(Func<bool> condition, string what)
        {
            DateTime deadline = DateTime.Now.AddSeconds(10);
            while (!condition())
            {
                if (DateTime.Now > deadline) throw new TimeoutException(what);
                System.Threading.Thread.Sleep(20);
            }
        }

        public virtual void Dispose()
        {
            _farEnd?.Dispose();
            Unit.Dispose();
        }
    }
}
