using System;
using System.IO;
using System.Linq;
using System.Net;
using Core.Brabevex;
using Core.Brabevex.Recording;
using Core.Model;
using VelroTo.VX;
using Xunit;
using WireState = VelroTo.VX.VxStudioLineStateChangedEventArgs.VxLineState;

namespace Core.Tests
{
    public class HX6Tests : UnitFixture
    {
        public HX6Tests() : base("127.0.0.12", VxUnit.UnitType.HX6) { }

        [Fact]
        public void SetsThePacketSizeAndReadsHybridsOverTelnet()
        {
            Assert.Equal(80, Unit.PacketSize);
            using (var model = Connect())
            {
                Assert.Equal(BrabevexSystemType.HX6, model.SystemType);
                Assert.Equal(160, Unit.PacketSize);
                model.RefreshStudioHybrids();
                Assert.Equal(new[] { 1, 2 }, model.Hybrids.Select(h => h.HybridPosition));
                Assert.Equal(new int?[] { 1003, 1103 }, model.Hybrids.Select(h => h.StudioLiveWireChannel));
                Assert.Equal(new int?[] { 1002, 1102 }, model.Hybrids.Select(h => h.CallerLiveWireChannel));
            }
        }
    }

    public class ModelRuleTests : UnitFixture
    {
        public ModelRuleTests() : base("127.0.0.13") { }

        [Fact]
        public void MapsEveryUnitLineStateAndOwnership()
        {
            using (var model = Connect())
            {
                string me = Settings.MyIPAddress.ToString();
                // Builds a LineModel directly from a wire state and an owner address and returns
                // the state it derives, with the other arguments left empty or set to "NONE".
                LineModelState State(WireState wire, string owner = "") =>
                    new LineModel(model, 1, wire, "", 0, "", new CallDetailsModel(), "", "NONE", owner).State;

                Assert.Equal(LineModelState.Idle, State(WireState.IDLE));
                Assert.Equal(LineModelState.RingingIn, State(WireState.RINGING_IN));
                Assert.Equal(LineModelState.Held, State(WireState.ON_HOLD));
                Assert.Equal(LineModelState.Screened, State(WireState.ON_HOLD_READY));
                Assert.Equal(LineModelState.OnAir, State(WireState.ON_AIR));
                Assert.Equal(LineModelState.OnAir, State(WireState.ON_AIR_LOCKED));
                Assert.True(new LineModel(model, 1, WireState.ON_AIR_LOCKED, "", 0, "", new CallDetailsModel(), "", "NONE", "").Locked);
                Assert.Equal(LineModelState.Active, State(WireState.ON_HANDSET));
                Assert.Equal(LineModelState.Active, State(WireState.SEIZED));
                Assert.Equal(LineModelState.Busy, State(WireState.BUSY));
                Assert.Equal(LineModelState.Busy, State(WireState.ON_AIR_BUSY));
                // In use elsewhere: busy here unless this desk owns it.
                foreach (WireState elsewhere in new[] { WireState.USED_EW, WireState.SEIZED_EW, WireState.ON_HANDSET_EW })
                {
                    Assert.Equal(LineModelState.Busy, State(elsewhere, "127.0.0.99"));
                    Assert.Equal(LineModelState.OnAir, State(elsewhere, me));
                }
                // Every value of the wire enum must map without throwing, so any state the mapping
                // lacks fails this test.
                Assert.All(Enum.GetValues(typeof(WireState)).Cast<WireState>(), s => State(s));
            }
        }

        [Fact]
        public void ReadsLinesWhoseCommentHoldsAComma()
        {
            Unit.Studios[1].Lines[0].State = "ON_HOLD";
            // The first field, "Hi, there", and the location, "Hull, UK", both contain commas, yet
            // the line must still parse with its state and remote number, and the name and
            // location must come out whole.
            Unit.Studios[1].Lines[0].Comment = "Hi, there~Bob~Hull, UK~Said hello~5551234~D3~~0~2";
            Unit.Studios[1].Lines[0].Remote = "5551234";
            using (var model = Connect())
            {
                model.RefreshLineStates();
                LineModel line = model.Lines[0];
                Assert.Equal(LineModelState.Held, line.State);
                Assert.Equal("5551234", line.RemoteNumber);
                Assert.Equal(new[] { "Bob", "Hull, UK" }, new[] { line.CallDetails.Name, line.CallDetails.Location });
            }
        }

        [Fact]
        public void WritesAndReadsCallDetailsText()
        {
            var details = new CallDetailsModel("Bob", "5551234", "Leeds", "Likes jazz")
            {
                SelectedDisposition = new DispositionModel(Guid.Empty, 12),
                CautionDetails = new CautionModel { CautionLevel = CautionAlert.Banned, CautionComment = "Swore" },
                Gender = GenderType.Male,
            };
            string text = details.BrabevexFormat();
            // The expected tail holds the name, location, comment and number, then "D" followed by
            // disposition ID 12, the caution comment, and two numbers that read back as Banned and
            // Male.
            Assert.EndsWith("~Bob~Leeds~Likes jazz~5551234~D12~Swore~2~1", text);
            var read = new CallDetailsModel(text);
            Assert.True(read.DetailsSet);
            Assert.Equal(new object[] { "Bob", "5551234", "Leeds", "Likes jazz", 12, CautionAlert.Banned, "Swore", GenderType.Male },
                new object[] { read.Name, read.Number, read.Location, read.Comment, read.SelectedDisposition.ID, read.CautionDetails.CautionLevel, read.CautionDetails.CautionComment, read.Gender });
            // Plain text without the tilde fields is not taken as call details.
            Assert.False(new CallDetailsModel("just a note").DetailsSet);
        }

        [Fact]
        public void CompletesAndInternationalisesNumbers()
        {
            var config = new ConfigModel { InternationalCode = "00", CountryCode = "44", LongDistanceCode = "0", AreaCode = "01444" };
            var uk = new RegionalInfoModel(config);
            Assert.True(uk.IsConfigured("GB"));
            // With area code 01444, the local number 123456 gets the area code in front; "999" and
            // a number that already starts with the international code 00 are left unchanged.
            Assert.Equal("01444123456", uk.GetFullNumber("123456"));
            Assert.Equal("999", uk.GetFullNumber("999"));
            Assert.Equal("0044207", uk.GetFullNumber("0044207"));
            // The long-distance 0 is dropped and country code 44 is prepended, so 01444123456
            // becomes 441444123456.
            Assert.Equal("441444123456", uk.InternationalNumber("01444123456"));
            Assert.False(uk.IsConfigured("FR"));

            config.CountryCode = "1"; config.AreaCode = "212"; config.LongDistanceCode = "1"; config.InternationalCode = "011";
            var us = new RegionalInfoModel(config);
            // With US settings, 5551234 becomes 2125551234 with no long-distance prefix, and
            // 4155551234, which does not start with the long-distance 1, simply gains country code
            // 1.
            Assert.Equal("2125551234", us.GetFullNumber("5551234"));
            Assert.Equal("14155551234", us.InternationalNumber("4155551234"));
        }

        [Fact]
        public void LoadsAndSavesSettings()
        {
            var config = new ConfigModel();
            string folder = Path.Combine(Path.GetTempPath(), "CoreTests", "recordings");
            Settings.Chatname = "Screener 2";
            Settings.PhoneSystemIP = Address;
            Settings.SoundCardIn = Settings.SoundCardInputs[0];
            Settings.SoundCardOut = Settings.SoundCardOutputs[0];
            Settings.TwentyFourHourClock = true;
            Settings.RecordingFolder = folder;
            // Save stores the fields set above and UpdateUSBHeadset(true) stores the headset flag,
            // so a fresh SettingsModel must load all seven values back.
            Settings.Save();
            Settings.UpdateUSBHeadset(true);

            var loaded = new SettingsModel();
            Assert.Equal(new object[] { "Screener 2", Address, Settings.SoundCardInputs[0], Settings.SoundCardOutputs[0], true, folder, true },
                new object[] { loaded.Chatname, loaded.PhoneSystemIP, loaded.SoundCardIn, loaded.SoundCardOut, loaded.TwentyFourHourClock, loaded.RecordingFolder, loaded.EnableUSBHeadset });
            Assert.Contains("Line In (USB Audio CODEC) (2)", loaded.SoundCardInputs);
            Assert.Contains("Speakers (USB Audio CODEC)", loaded.SoundCardOutputs);
            Assert.Equal(Address.ToString(), config.VxIPAddress);
            // Turns the stored headset flag back off after the checks.
            Settings.UpdateUSBHeadset(false);
        }

        [Fact]
        public void MapsLivewireChannelsToMulticastAddresses()
        {
            Assert.Equal(IPAddress.Parse("239.192.1.44"), VxHybridRecorder.ToLivewireAddress(300));
            Assert.Equal(IPAddress.Parse("239.193.0.0"), VxHybridRecorder.ToLivewireAddress(0));
            Assert.Equal(IPAddress.Parse("239.193.1.44"), VxHybridRecorder.ToLivewireAddress(-300));
        }
    }
}
