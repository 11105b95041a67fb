using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using Core.Brabevex;
using Core.Model;
using XScreenCloud.DTO;
using Xunit;

namespace Core.Tests
{
    public class PhoneSystemTests : UnitFixture
    {
        public PhoneSystemTests() : base("127.0.0.11") { }

        /// <summary>The lines the model reports changed, as the program's line list hears them.</summary>
        private static BlockingCollection<LineModel> LineChanges(BrabevexModel model)
        {
            // BlockingCollection is thread-safe, so the handler can add from the thread that
            // raises the event while the test thread blocks in TryTake.
            var changes = new BlockingCollection<LineModel>();
            // Only LineModel senders are queued; a change raised by any other sender is dropped
            // here.
            model.RefreshLinesChanged += (s, e) => { if (s is LineModel line) changes.Add(line); };
            // The handler is never removed, so it queues changes for as long as the model lives.
            return changes;
        }

        private static LineModel Next(BlockingCollection<LineModel> changes, Func<LineModel, bool> match)
        {
            // One deadline covers the whole search, not each item, and any non-matching change
            // taken before the match is discarded.
            DateTime deadline = DateTime.Now.AddSeconds(10);
            // The remaining time is clamped to zero, because TryTake rejects negative timeouts
            // other than infinite. For example, at 10.2 s past the start, deadline minus now is
            // -0.2 s, which becomes zero, so only a change already queued can still be taken.
            while (changes.TryTake(out LineModel line, deadline - DateTime.Now > TimeSpan.Zero ? deadline - DateTime.Now : TimeSpan.Zero))
                if (match(line)) return line;
            // Reached once TryTake returns false, meaning no change arrived before the deadline.
            throw new TimeoutException("no matching line change");
        }

        /// <summary>
        /// Studio 1 is the default; the two refreshes fill model.Lines and model.Hybrids, which the
        /// line and hybrid tests index into.
        /// </summary>
        private BrabevexModel Ready(int studio = 1)
        {
            BrabevexModel model = Connect(studio);
            model.RefreshLineStates();
            model.RefreshStudioHybrids();
            return model;
        }

        [Fact]
        public void ConnectsAndIdentifiesTheUnit()
        {
            using (var model = Connect())
            {
                Assert.Equal(BrabevexSystemType.Vx, model.SystemType);
                Assert.Equal(new Version(2, 4, 1), model.Firmware);
                Assert.Equal("0050C2A0B1C2", model.BrabevexMac);
            }
        }

        [Fact]
        public void ChoosesStudioAndShow()
        {
            using (var model = Connect(2))
            {
                Assert.Equal(new Dictionary<string, string> { ["1"] = "Studio A", ["2"] = "Studio B" }, model.GetStudioDict());
                // Connecting with studio 2 selects "Studio B", the second entry of the studio
                // dictionary.
                Assert.Equal("Studio B", model.StudioName);
                Assert.Equal(new Dictionary<int, string> { [1] = "Morning Show", [2] = "Drive Time" }, model.GetShowDict());
                // ChangeShow returning true does not mean ShowName has changed yet, so the name is
                // awaited separately. The unit's ShowId confirms the command reached studio 2.
                Assert.True(model.ChangeShow(1));
                WaitFor(() => model.ShowName == "Morning Show", "show name");
                Assert.Equal(1, Unit.Studios[2].ShowId);
            }
        }

        [Fact]
        public void ListsLinesAndFollowsTheirLiveStates()
        {
            using (var model = Ready())
            {
                Assert.Equal(3, model.Lines.Count);
                Assert.All(model.Lines, l => Assert.Equal(LineModelState.Idle, l.State));
                var changes = LineChanges(model);
                // The remote is a SIP URI, while RemoteNumber holds only "5551234", without the
                // scheme or host.
                FarEnd("ring studio.line#2 remote=\"sip:5551234@unit\"");
                LineModel ringing = Next(changes, l => l.Position == 2);
                Assert.Equal(LineModelState.RingingIn, ringing.State);
                Assert.Equal("5551234", ringing.RemoteNumber);
                // A hold with ready=TRUE turns into the Screened state and sets CallAnswered.
                FarEnd("hold studio.line#2 ready=TRUE");
                Assert.Equal(LineModelState.Screened, Next(changes, l => l.Position == 2).State);
                Assert.Equal(LineModelState.Screened, model.Lines[1].State);
                Assert.NotNull(model.Lines[1].CallAnswered);
            }
        }

        [Fact]
        public void ControlsLinesOnTheUnit()
        {
            using (var model = Ready())
            {
                // These are the unit's own line records, used to check that the commands the model
                // sent took effect there.
                var unitLines = Unit.Studios[1].Lines;
                var changes = LineChanges(model);
                FarEnd("ring studio.line#1 remote=\"5550001\"");
                Next(changes, l => l.Position == 1 && l.State == LineModelState.RingingIn);

                // Hybrids[1] is the second hybrid, and the unit records it as Hybrid 2, so unit
                // hybrid numbers start at one.
                model.SelectedHybrid = model.Hybrids[1];
                model.Lines[0].TakeOnAirSelectedHybrid();
                Next(changes, l => l.Position == 1 && l.State == LineModelState.OnAir);
                Assert.Equal(2, unitLines[0].Hybrid);
                model.Lines[0].Lock(true);
                // A locked line stays OnAir in the model with Locked set, while the unit records
                // ON_AIR_LOCKED.
                Assert.True(Next(changes, l => l.Position == 1 && l.State == LineModelState.OnAir).Locked);
                Assert.Equal("ON_AIR_LOCKED", unitLines[0].State);
                model.Lines[0].Lock(false);
                WaitFor(() => unitLines[0].State == "ON_AIR", "unlocked");
                model.Lines[0].PlaceOnHold();
                Next(changes, l => l.Position == 1 && l.State == LineModelState.Held);
                model.Screened(model.Lines[0]);
                Next(changes, l => l.Position == 1 && l.State == LineModelState.Screened);
                // TakeOnAir takes a one-based hybrid number, as the check for Hybrid == 1 shows.
                model.Lines[0].TakeOnAir(1);
                WaitFor(() => unitLines[0].State == "ON_AIR" && unitLines[0].Hybrid == 1, "taken to hybrid 1");
                // DropLine takes the line position (1), not the list index (0).
                model.DropLine(1);
                Next(changes, l => l.Position == 1 && l.State == LineModelState.Idle);

                FarEnd("ring studio.line#3 remote=\"5550003\"");
                Next(changes, l => l.Position == 3 && l.State == LineModelState.RingingIn);
                // Lines[2] is position 3, which is the value OnAirNextLinePosition is awaited for.
                model.SetAsNext(model.Lines[2]);
                WaitFor(() => model.OnAirNextLinePosition == 3, "next line");
                model.TakeNext();
                Next(changes, l => l.Position == 3 && l.State == LineModelState.OnAir);

                model.BusyLinesToggle();
                WaitFor(() => Unit.Studios[1].BusyAll, "busy all");
                // The profanity delay calls are only run here; no result is checked.
                model.ProfanityDelay(true);
                model.ProfanityDelay(false);
            }
        }

        [Fact]
        public void ControlsHybrids()
        {
            using (var model = Ready())
            {
                var unitLines = Unit.Studios[1].Lines;
                // ChannelName holds comma-separated fields, and the third one is the quoted
                // display name.
                Assert.Equal(new[] { "Studio A Hybrid 1", "Studio A Hybrid 2" }, model.Hybrids.Select(h => h.ChannelName.Split(',')[2].Trim('"')));
                Assert.Equal(new int?[] { 1003, 1103 }, model.Hybrids.Select(h => h.StudioLiveWireChannel));
                Assert.Equal(new int?[] { 1002, 1102 }, model.Hybrids.Select(h => h.CallerLiveWireChannel));
                var changes = LineChanges(model);

                model.Hybrids[0].DialFromHybrid("5559999");
                Next(changes, l => l.Position == 1 && l.State == LineModelState.OnAir);
                Assert.Equal("5559999", unitLines[0].Remote);
                Assert.Equal(HybridModelState.OnAir, model.Hybrids[0].State);
                model.Hybrids[0].LockLines();
                WaitFor(() => model.Hybrids[0].ConferenceMode, "conference");
                model.Hybrids[0].UnlockLines();
                WaitFor(() => unitLines[0].State == "ON_AIR", "unlocked");
                // Once its only line is held, the hybrid falls back to Idle.
                model.Hybrids[0].HoldAllLines();
                Next(changes, l => l.Position == 1 && l.State == LineModelState.Held);
                WaitFor(() => model.Hybrids[0].State == HybridModelState.Idle, "hybrid idle");

                FarEnd("ring studio.line#2 remote=\"5550002\"");
                Next(changes, l => l.Position == 2 && l.State == LineModelState.RingingIn);
                model.Lines[1].TakeOnAir(1);
                Next(changes, l => l.Position == 2 && l.State == LineModelState.OnAir);
                model.Hybrids[0].DropAllLines();
                Next(changes, l => l.Position == 2 && l.State == LineModelState.Idle);
            }
        }

        [Fact]
        public void SavesCallDetailsToTheLineAndReadsOtherClientsBack()
        {
            using (var model = Ready())
            {
                var changes = LineChanges(model);
                FarEnd("ring studio.line#1 remote=\"5551234\"");
                Next(changes, l => l.Position == 1 && l.State == LineModelState.RingingIn);
                LineModel line = model.Lines[0];
                line.CallDetails = new CallDetailsModel("Bob", "5551234", "Leeds", "Likes jazz")
                {
                    SelectedDisposition = new DispositionModel(Guid.Empty, 7),
                    CautionDetails = new CautionModel { CautionLevel = CautionAlert.RepeatCaller, CautionComment = "Called yesterday" },
                    Gender = GenderType.Male,
                };
                line.SaveCallDetails();
                // EndsWith is used because the stored comment has more text before these fields;
                // disposition 7 is written as "D7".
                WaitFor(() => Unit.Studios[1].Lines[0].Comment.EndsWith("~Bob~Leeds~Likes jazz~5551234~D7~Called yesterday~4~1"), "comment on the unit");

                // Another screener's desk changes the details: this client reads them back.
                var other = new CallDetailsModel("Ann", "5551234", "York", "Quiz") { SelectedDisposition = new DispositionModel(), CautionDetails = new CautionModel(), Gender = GenderType.Female };
                // BrabevexFormat gives the same encoding the unit stores, so this stands for an
                // edit made at another desk.
                FarEnd($"set studio.line#1 comment = \"{other.BrabevexFormat()}\"");
                WaitFor(() => model.Lines[0].CallDetails.Name == "Ann", "details read back");
                CallDetailsModel read = model.Lines[0].CallDetails;
                Assert.Equal(new[] { "York", "Quiz", "5551234" }, new[] { read.Location, read.Comment, read.Number });
                Assert.Equal(GenderType.Female, read.Gender);
            }
        }

        [Fact]
        public void ChatsAndSeesOtherClients()
        {
            using (var model = Ready())
            using (var other = new BrabevexModel(new ConnectionInfo(Address, 80, "user", ""), Settings))
            {
                Assert.True(other.ChangeActiveStudio(1));
                var received = new BlockingCollection<ChatMessageArgs>();
                other.NewChatMessageReceived += (s, e) => received.Add(e);
                new ChatModel(model).SendMessage("Producer", "Line 2 next");
                // TryTake waits up to 10000 ms for the other desk's handler to receive the
                // message.
                Assert.True(received.TryTake(out ChatMessageArgs message, 10000));
                Assert.Equal(new[] { "Producer", "Line 2 next" }, new[] { message.Username, message.Message });

                // A desk that signs in announces itself; both desks then list each other.
                FarEnd("im studio message=\"@-!-Has joined the chat.\", from=\"DESK-2\"");
                WaitFor(() => model.OtherConnectedClients.Contains("DESK-2"), "other client listed");
            }
        }

        [Fact]
        public void RaisesTheCallLogWhenACallEnds()
        {
            using (var model = Ready())
            {
                var pending = new BlockingCollection<PhoneCallRecordDTO>();
                // Only the first record of each event is queued.
                model.CallLogPendingSave += (s, e) => pending.Add(e.CallLogs.First());
                var changes = LineChanges(model);
                FarEnd("ring studio.line#2 remote=\"5557777\"");
                Next(changes, l => l.Position == 2 && l.State == LineModelState.RingingIn);
                model.Lines[1].TakeOnAir(1);
                Next(changes, l => l.Position == 2 && l.State == LineModelState.OnAir);
                model.Lines[1].CallDetails.Name = "Carol";
                FarEnd("hangup studio.line#2");
                Assert.True(pending.TryTake(out PhoneCallRecordDTO record, 10000));
                // SipExtension carries the show name, and OnAir is true because the line was on
                // air when the call ended.
                Assert.Equal(new object[] { "5557777", "Carol", "Morning Show", 2, true }, new object[] { record.Number, record.Name, record.SipExtension, record.LinePosition, record.OnAir });
                // A later notice for the idle line, here a comment, ends no call.
                FarEnd("set studio.line#2 comment=\"next week\"");
                // The 2-second wait checks that nothing arrives, because an idle line's later
                // notice must not raise another call log.
                Assert.False(pending.TryTake(out record, 2000));
            }
        }
    }
}
