using System;
using System.Collections.Generic;
using System.Linq;
using Core.Brabevex;
using Core.Model;
using Xunit;

namespace Core.Tests
{
    public class PhoneSystemTests : UnitFixture
    {
        public PhoneSystemTests() : base("127.0.0.11") { }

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
                Assert.Equal("Studio B", model.StudioName);
                Assert.Equal(new Dictionary<int, string> { [1] = "Morning Show", [2] = "Drive Time" }, model.GetShowDict());
                Assert.True(model.ChangeShow(1));
                WaitFor(() => model.ShowName == "Morning Show", "show name");
                Assert.Equal(1, Unit.Studios[2].ShowId);
            }
        }
    }
}
