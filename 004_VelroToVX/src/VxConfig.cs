using System;
using System.Collections.Generic;
using System.Linq;

namespace VelroTo.VX {
    /// <summary>
    /// A studio's configuration as VxSystem writes it with "set config.studio#" and reads it back
    /// with "get config.studio#". A fixed hybrid's name carries ":Fixed" in the hybrid list, which
    /// is how GetAllStudios tells the two kinds apart.
    /// </summary>
    [Serializable]
    public class VxConfigStudio {
        public int StudioId;
        public string StudioName;
        public int CurrentShowId;
        public VxGeneralState AutoAnswerFixedLines = VxGeneralState.DISABLED;
        public VxGeneralState EnableAEC = VxGeneralState.DISABLED;
        public int ProgramOnHoldLwChannel;
        public SerializableDictionary<int, VxStudioHybrid> FixedHybrids = new SerializableDictionary<int, VxStudioHybrid>();
        public SerializableDictionary<int, VxStudioHybrid> SelectableHybrids = new SerializableDictionary<int, VxStudioHybrid>();
        public SerializableDictionary<int, VxGPIOChannel> GPIOChannels = new SerializableDictionary<int, VxGPIOChannel>();
        public int GPIOChannelCount;

        /// <summary>Fixed hybrids first, each as [send,receive,name,state].</summary>
        public string GetHybridsListLWCPParams() {
            IEnumerable<string> fixedHybrids = FixedHybrids.Values.Select(h => HybridParams(h, h.Name.Contains(":Fixed") ? h.Name : h.Name + ":Fixed"));
            IEnumerable<string> selectable = SelectableHybrids.Values.Select(h => HybridParams(h, h.Name));
            return string.Join(",", fixedHybrids.Concat(selectable));
        }

        private static string HybridParams(VxStudioHybrid hybrid, string name) {
            return string.Format("[{0},{1},{2},{3}]", hybrid.SendChannel, hybrid.ReceiveChannel, name, hybrid.State);
        }

        public string GetAECLWCPParams() {
            return EnableAEC.ToString();
        }

        /// <summary>Each channel as [[setting,...]], the form GetAllStudios splits on "]],".</summary>
        public string GetGPIOLWCPParams() {
            return string.Join(",", GPIOChannels.Values.Select(g => "[[" + string.Join(",", g.Settings) + "]]"));
        }
    }

    /// <summary>A show's configuration: its id, name and lines, keyed from 1.</summary>
    [Serializable]
    public class VxConfigShow {
        public int Id;
        public string Name;
        public SerializableDictionary<int, VxShowLine> ShowLines = new SerializableDictionary<int, VxShowLine>();

        /// <summary>Each line as [name,address,profile,port,state,hybrid].</summary>
        public string GetShowLineListLWCPParams() {
            return string.Join(",", ShowLines.Values.Select(l => string.Format("[{0},{1},{2},{3},{4},{5}]", l.Name, l.Address, l.Profile, l.Port, l.State, l.Hybrid)));
        }
    }

    /// <summary>One line of a show, with the six fields of its entry in the show's line list.</summary>
    [Serializable]
    public class VxShowLine {
        public VxShowLine(int id, string name, string address, string profile, int port, VxGeneralState state, int hybrid) {
            Id = id;
            Name = name;
            Address = address;
            Profile = profile;
            Port = port;
            State = state;
            Hybrid = hybrid;
        }

        public int Id;
        public string Name;
        public string Address;
        public string Profile;
        public int Port;
        public VxGeneralState State;
        public int Hybrid;
    }

    /// <summary>A GPIO channel of a studio: its position and its settings as the unit lists them.</summary>
    [Serializable]
    public class VxGPIOChannel {
        public VxGPIOChannel(int internalId, params string[] settings) {
            InternalId = internalId;
            Settings = settings;
        }

        public int InternalId;
        public string[] Settings;
    }
}
