/*
 * xUnit tests that drive the VX client classes against a unit served on loopback. Each test class
 * passes its own 127.0.0.x address to UnitTestBase, so classes, which xUnit may run in parallel,
 * don't share an address; xUnit builds a new class instance for each test, so each test gets its
 * own unit and disposes it afterwards. Tests subscribe to client events before acting and queue
 * what arrives in BlockingCollections; Next then waits for the first queued item that matches and
 * drops the others, so unrelated events in between don't fail a test. SystemTests covers
 * connection, configuration and parameter parsing, StudioTests line, chat and address-book
 * commands across several clients, and ReconnectTests ping and reconnection.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using VelroTo.VX;
using Xunit;
using LineState = VelroTo.VX.VxStudioLineStateChangedEventArgs.VxLineState;
using CallState = VelroTo.VX.VxStudioLineStateChangedEventArgs.VxCallState;

namespace VelroToVX.Tests
{
    /// <summary>Each test class runs the unit stand-in on its own loopback address.</summary>
    public abstract class UnitTestBase : IDisposable
    {
        protected readonly IPAddress Address;
        protected readonly VxUnit.VxUnit Unit;

        protected UnitTestBase(string address)
        {
            Address = IPAddress.Parse(address);
            Unit = new VxUnit.VxUnit(Address, "user", "");
        }

        protected VxStudio Studio(int id)
        {
            // Each client has a three-second timeout and is connected before it is returned, so a
            // failed connect fails the test here rather than at a later step.
            var studio = new VxStudio(Address, "user", "", id, "Screener", TimeSpan.FromSeconds(3));
            Assert.True(studio.Connect());
            return studio;
        }

        /// <summary>Line events that the studio raises, to wait on.</summary>
        protected static BlockingCollection<VxStudioLineStateChangedEventArgs> LineEvents(VxStudio studio)
        {
            var events = new BlockingCollection<VxStudioLineStateChangedEventArgs>();
            // The handler goes on before the caller acts, so events raised in reply can't be
            // missed; the collection is unbounded, so Add never blocks the thread raising the
            // event.
            studio.OnLineStateChanged += (s, e) => events.Add(e);
            return events;
        }

        protected static BlockingCollection<string> Data(VxTcpClient client)
        {
            var data = new BlockingCollection<string>();
            client.OnDataReceived += (s, e) => data.Add(e.Data);
            return data;
        }

        protected static T Next<T>(BlockingCollection<T> items, Func<T, bool> match)
        {
            // One ten-second deadline covers the whole search: each TryTake waits only for the
            // time left, clamped to zero once it has passed because TryTake rejects a negative
            // timeout. Items that don't match are taken and discarded; for example, a wrong item
            // at 4 s leaves about 6 s for the next wait.
            DateTime deadline = DateTime.Now.AddSeconds(10);
            while (items.TryTake(out T item, deadline - DateTime.Now > TimeSpan.Zero ? deadline - DateTime.Now : TimeSpan.Zero))
            {
                if (match(item))
                    return item;
            }
            throw new TimeoutException("no matching item");
        }

        /// <summary>
        /// Runs after each test, taking that test's unit down with it.
        /// </summary>
        public void Dispose() => Unit.Dispose();
    }

    public class SystemTests : UnitTestBase
    {
        public SystemTests() : base("127.0.0.2") { }

        [Fact]
        public void ConnectsAndReadsTheSystemDetailsAndLists()
        {
            using (var system = new VxSystem(Address, "user", ""))
            {
                // The constructor connects by itself, with no Connect call; SystemType and the
                // capability flag are read only after GetSystemDetails has run.
                Assert.True(system.IsConnected);
                system.GetSystemDetails();
                Assert.Equal(VxTcpClient.BrabevexSystemType.VX, system.SystemType);
                Assert.True(system.ServerCapsContainsI);
                Assert.Equal("2.4.1", system.GetServerVersion());
                // The argument is the separator placed between the address's bytes.
                Assert.Equal("00-50-C2-A0-B1-C2", system.GetMacAddress('-'));
                Assert.Equal(new Dictionary<string, string> { ["1"] = "Studio A", ["2"] = "Studio B" }, system.GetStudioList());
                Assert.Equal(new Dictionary<string, string> { ["1"] = "Morning Show", ["2"] = "Drive Time" }, system.GetShowList());
            }
        }

        [Fact]
        public void FailsToConnectWithABadLoginOrNoUnit()
        {
            // A wrong password and an address with no unit both fail as
            // VXConnectionFailedException, while an empty user name is expected to raise
            // ArgumentNullException.
            Assert.Throws<VXConnectionFailedException>(() => new VxSystem(Address, "user", "wrong"));
            Assert.Throws<VXConnectionFailedException>(() => new VxSystem(IPAddress.Parse("127.0.0.9"), "user", ""));
            Assert.Throws<ArgumentNullException>(() => new VxSystem(Address, "", ""));
        }

        [Fact]
        public void CreatesListsAndDeletesStudiosAndShows()
        {
            using (var system = new VxSystem(Address, "user", ""))
            {
                var show = new VxConfigShow { Id = 3, Name = "Late Show" };
                // Show lines are keyed by line number; the second is created disabled so that its
                // state can be checked after the round trip.
                show.ShowLines.Add(1, new VxShowLine(1, "Line 1", "201", "default", 1, VxGeneralState.ENABLED, 0));
                show.ShowLines.Add(2, new VxShowLine(2, "Line 2", "202", "default", 2, VxGeneralState.DISABLED, 1));
                system.CreateShow(show);

                // The show is created before the studio that names it as current show.
                var studio = new VxConfigStudio { StudioId = 3, StudioName = "Studio C", CurrentShowId = 3, EnableAEC = VxGeneralState.ENABLED };
                studio.FixedHybrids.Add(1, new VxStudioHybrid(3001, 3002, "Desk", VxHybridState.LIVE_STEREO));
                studio.SelectableHybrids.Add(1, new VxStudioHybrid(3003, 3004, "Booth", VxHybridState.DISABLED));
                system.CreateStudio(studio);

                // Both are read back through the full listings, so every field checked has gone
                // through the unit and been parsed again.
                VxConfigStudio readStudio = system.GetAllStudios().Single(s => s.StudioId == 3);
                Assert.Equal("Studio C", readStudio.StudioName);
                Assert.Equal(3, readStudio.CurrentShowId);
                Assert.Equal(VxGeneralState.ENABLED, readStudio.EnableAEC);
                Assert.Equal(3001, readStudio.FixedHybrids[1].SendChannel);
                Assert.Equal("Booth", readStudio.SelectableHybrids[1].Name);
                Assert.Equal(VxHybridState.DISABLED, readStudio.SelectableHybrids[1].State);

                VxConfigShow readShow = system.GetAllShows().Single(s => s.Id == 3);
                Assert.Equal("Late Show", readShow.Name);
                Assert.Equal(new[] { "201", "202" }, readShow.ShowLines.Values.Select(l => l.Address));
                Assert.Equal(VxGeneralState.DISABLED, readShow.ShowLines[2].State);

                // Deletion is checked in the name lists, whose keys are id strings; a second
                // delete of the same id is expected to raise VxResponseException.
                system.DeleteStudio(3);
                system.DeleteShow(3);
                Assert.DoesNotContain("3", system.GetStudioList().Keys);
                Assert.DoesNotContain("3", system.GetShowList().Keys);
                Assert.Throws<VxResponseException>(() => system.DeleteStudio(3));
            }
        }

        [Fact]
        public void ParsesParametersAndLists()
        {
            using (var system = new VxSystem(Address, "user", ""))
            {
                // The input mixes a quoted value holding a comma, spaces around '=', a nested
                // list, a repeated key and a bare flag. Expected: quotes are stripped, the first
                // id (4) is kept over the later 5, the list loses its outer brackets and inner
                // quotes, and a key with no value maps to an empty string.
                var parameters = system.GetParameters("name=\"A, B\", id = 4, list=[[1,\"x\"],[2,\"y\"]], id=5, flag");
                Assert.Equal("A, B", parameters["name"]);
                Assert.Equal("4", parameters["id"]);
                Assert.Equal("[1,x],[2,y]", parameters["list"]);
                Assert.Equal("", parameters["flag"]);
                // Splitting happens only at top-level commas, with items trimmed: a bracketed item
                // loses its brackets, a quoted one keeps its quotes, and an empty string gives no
                // items.
                Assert.Equal(new[] { "a", "b,c", "\"d,e\"" }, system.SplitList("a, [b,c], \"d,e\""));
                Assert.Empty(system.SplitList(""));
                // A missing key gives back the default passed in, here 7.
                Assert.Equal(7, VxTcpClient.GetParameter(parameters, "missing", 7));
            }
        }

        [Fact]
        public void ACommandWithoutAReplyTimesOut()
        {
            // The expected reply never arrives, so the one-second wait ends in
            // VxSendTimeoutException.
            using (var system = new VxSystem(Address, "user", ""))
            {
                // The unit drops every connection and answers nothing.
                Assert.Throws<VxSendTimeoutException>(() => system.SendMessageWaitResponse("kick cc", "ack cc", "???", TimeSpan.FromSeconds(1)));
            }
        }
    }

    public class StudioTests : UnitTestBase
    {
        public StudioTests() : base("127.0.0.3") { }

        [Fact]
        public void SelectsTheStudioAndShowAndListsLinesAndHybrids()
        {
            using (var studio = Studio(1))
            {
                Assert.True(studio.StudioSet);
                // Connect returns once the selection's reply is matched; the receive thread applies
                // it just after, and before it reads the reply to this later request.
                Assert.Equal(3, studio.GetShowLines().Count);
                Assert.Equal("Studio A", studio.CurrentStudioName);
                Assert.Equal("Morning Show", studio.CurrentShowName);
                Assert.Equal(3, studio.NumberOfLines);
                Assert.Equal(2, studio.GetHybridList().Count);
                // Show ids come back as int keys here, while VxSystem's lists use string keys.
                Assert.Equal(new Dictionary<int, string> { [1] = "Morning Show", [2] = "Drive Time" }, studio.GetShows());

                var changed = new BlockingCollection<int>();
                // CurrentShowID is read inside the handler, so the value checked is the one in
                // place when the lines-changed event is raised.
                studio.OnStudioLinesChanged += (s, e) => changed.Add(studio.CurrentShowID);
                studio.SetShow(2);
                Assert.Equal(2, Next(changed, id => true));
                Assert.Equal("Drive Time", studio.CurrentShowName);
                // Switching keeps the show left behind as previous: 1 before, 2 now; show 2 has
                // two lines against show 1's three.
                Assert.Equal(1, studio.PreviousShowID);
                Assert.Equal(2, studio.GetShowLines().Count);
            }
        }

        [Fact]
        public void LineCommandsChangeTheLineForEveryClient()
        {
            // Commands go through screener and the changes are watched on talent, so each step
            // checks that the unit passes line changes to other clients of the studio, not just
            // the sender.
            using (var screener = Studio(1))
            using (var talent = Studio(1))
            {
                var events = LineEvents(talent);
                var comments = new BlockingCollection<VxStudioLineCommentChangedEventArgs>();
                talent.OnCommentChanged += (s, e) => comments.Add(e);
                // Raw text that screener receives, for replies that raise no line event.
                var data = Data(screener);

                // The far end rings line 1; the unit's "i" capability strips the SIP address.
                screener.SendMessage("ring studio.line#1 remote=\"sip:5551234@unit\"");
                var ringing = Next(events, e => e.Line == 1 && e.LineState == LineState.RINGING_IN);
                Assert.Equal("5551234", ringing.Remote);
                Assert.Equal("INCOMING", ringing.Direction);

                // The second argument is the hybrid, and the ON_AIR event reports hybrid 2 back.
                screener.TakeLine(1, 2);
                var onAir = Next(events, e => e.Line == 1 && e.LineState == LineState.ON_AIR);
                Assert.Equal(2, onAir.Hybrid);
                Assert.Equal(CallState.ESTABLISHED, onAir.CallState);

                // Locking and unlocking move the line to ON_AIR_LOCKED and back to ON_AIR; hold
                // then moves it to ON_HOLD_READY.
                screener.LockLine(1, true);
                Next(events, e => e.Line == 1 && e.LineState == LineState.ON_AIR_LOCKED);
                screener.LockLine(1, false);
                Next(events, e => e.Line == 1 && e.LineState == LineState.ON_AIR);

                screener.HoldLine(1, true);
                Next(events, e => e.Line == 1 && e.LineState == LineState.ON_HOLD_READY);

                // Double quotes in a comment come back as single quotes while the tildes are kept;
                // the Length check skips any event with an empty comment.
                screener.SetLineComment(1, "Anna~Brighton~\"traffic\"");
                var comment = Next(comments, e => e.LineNumber == 1 && e.Comment.Length > 0);
                Assert.Equal("Anna~Brighton~'traffic'", comment.Comment);

                screener.SetNextLine(1);
                Next(data, d => d == "event studio next=1,");
                screener.TakeNext();
                Next(events, e => e.Line == 1 && e.LineState == LineState.ON_AIR && e.Hybrid == 1);

                // Taking a line with an IP address moves it to a handset, and the event reports
                // that address as owner.
                screener.TakeLine(1, "127.0.0.1");
                var handset = Next(events, e => e.Line == 1 && e.LineState == LineState.ON_HANDSET);
                Assert.Equal("127.0.0.1", handset.OwnerIP);

                // The digit is checked through the unit's ack, which echoes it as keys="5".
                screener.SendDTMF(1, '5');
                Next(data, d => d == "ack studio.line#1 keys=\"5\"");

                screener.TransferLine(1, "5550100");
                Next(events, e => e.Line == 1 && e.LineState == LineState.IDLE);

                screener.CallLine(2, "5550000", 2);
                var calling = Next(events, e => e.Line == 2 && e.CallState == CallState.RINGING_OUT);
                Assert.Equal("OUTGOING", calling.Direction);
                screener.SeizeLine(2);
                Next(events, e => e.Line == 2 && e.LineState == LineState.SEIZED);
                screener.DropLine(2);
                Next(events, e => e.Line == 2 && e.LineState == LineState.IDLE);

                var busy = new BlockingCollection<bool>();
                // IsBusy is read when the event fires, so true shows that talent saw the flag
                // screener set.
                talent.OnBusyAllChanged += (s, e) => busy.Add(talent.IsBusy);
                screener.SetStudioIsBusy(true);
                Assert.True(Next(busy, b => true));
            }
        }

        [Fact]
        public void ChatsAndKeepsTheAddressBook()
        {
            // A third client on studio 2 checks that chat stays within its own studio.
            using (var screener = Studio(1))
            using (var talent = Studio(1))
            using (var otherStudio = Studio(2))
            {
                var talentData = Data(talent);
                var otherData = Data(otherStudio);
                screener.SendChatMessage("Anna", "Caller on 2 is \"ready\"");
                // Chat arrives as a raw event with from and message fields; double quotes in the
                // text become single quotes, as with line comments.
                Next(talentData, d => d == "event studio from=\"Anna\", message=\"Caller on 2 is 'ready'\"");
                otherStudio.SendChatMessage("Ben", "only here");
                Next(otherData, d => d.Contains("only here"));
                // The snapshot is taken once studio 2's message has been seen, and no copy of it
                // may have reached talent by then.
                Assert.DoesNotContain(talentData.ToArray(), d => d.Contains("only here"));

                // New entries are passed with id 0; the id the list later reports is the one used
                // for update and delete.
                screener.AddAddressBookEntry(new AddressBookEntry(0, "Newsdesk", "5550199") { Level = AddressBookEntryType.ISDN });
                screener.AddAddressBookEntry(new AddressBookEntry(0, "Traffic", "5550142"));
                // Entries added through screener are read through talent, so the book is shared
                // between clients of the studio.
                AddressBookEntry newsdesk = talent.GetAddressBookList().Single(e => e.Name == "Newsdesk");
                Assert.Equal("5550199", newsdesk.Number);
                Assert.Equal(AddressBookEntryType.ISDN, newsdesk.Level);

                newsdesk.Number = "5550200";
                newsdesk.Level = AddressBookEntryType.IP;
                screener.UpdateAddressBookEntry(newsdesk);
                screener.DeleteAddressBookEntry(talent.GetAddressBookList().Single(e => e.Name == "Traffic").Id);

                // After the update and the delete only one entry is left, with the new number and
                // level.
                var book = screener.GetAddressBookList();
                Assert.Equal(new[] { "Newsdesk" }, book.Select(e => e.Name));
                Assert.Equal("5550200", book[0].Number);
                Assert.Equal(AddressBookEntryType.IP, book[0].Level);
            }
        }
    }

    public class ReconnectTests : UnitTestBase
    {
        public ReconnectTests() : base("127.0.0.4") { }

        [Fact]
        public void StudioAnswersPingAndReconnectsAfterTheUnitDropsIt()
        {
            // The master client is created here but connected only after the drop below.
            using (var studio = Studio(1))
            using (var master = new VxStudioMaster(Address, "user", "", 1, Guid.NewGuid(), Guid.NewGuid()))
            {
                // The ping must be answered within three seconds, and the call gives back an empty
                // string.
                Assert.Equal("", studio.SendMessageWaitResponse("ping cc", "pong cc", "ack cc", TimeSpan.FromSeconds(3)));

                var states = new BlockingCollection<bool>();
                // IsConnected is recorded at each change, so the drop shows up as false and the
                // reconnect as true.
                studio.OnConnectionStateChanged += (s, e) => states.Add(studio.IsConnected);
                Unit.DropConnections();
                // The first change must be the drop, and a connected state must follow within
                // Next's ten-second limit.
                Assert.False(Next(states, c => true));
                Assert.True(Next(states, c => c));
                // After reconnecting, the studio is selected again and its show's three lines are
                // loaded.
                Assert.True(studio.StudioSet);
                Assert.Equal(3, studio.GetShowLines().Count);

                // The master client reconnects too and reports every line of the show.
                Assert.True(master.Connect());
                // The listener is attached before RefreshLineStates so that no line event is lost.
                var events = LineEvents(master);
                master.RefreshLineStates();
                Assert.Equal(new[] { 1, 2, 3 }, Enumerable.Range(0, 3).Select(i => Next(events, e => true).Line));
            }
        }
    }
}
