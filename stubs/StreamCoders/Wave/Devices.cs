// Stand-in for the StreamCoders media SDK, which cannot be had here: the sound-device details
// that 009_ZenreNoAudioMediaSuite reads, and the fixed set of stand-in devices that
// Wave.WaveInput and Wave.WaveOutput offer (this machine has no sound card). It is not the SDK's
// code.
using System;
using System.Collections.Generic;

namespace StreamCoders.Devices
{
    [Flags]
    public enum AudioFormatFlags : uint
    {
        None = 0,
        /// <summary>16-bit samples at 48 kHz.</summary>
        S16_48kHz = 16384,
    }

    /// <summary>Channel mask bits: bit n is channel n + 1.</summary>
    [Flags]
    public enum AudioChannel : uint
    {
        Channel1 = 1, Channel2 = 2, Channel3 = 4, Channel4 = 8,
        Channel5 = 16, Channel6 = 32, Channel7 = 64, Channel8 = 128,
    }

    public class AudioDeviceInfo
    {
        internal AudioDeviceInfo(uint index, string name, int channels)
        {
            Index = index;
            Name = name;
            Channels = channels;
            Formats = AudioFormatFlags.S16_48kHz;
        }

        /// <summary>The device number; UInt32.MaxValue for the system's default (mapper) device.</summary>
        public uint Index { get; private set; }
        public string Name { get; private set; }
        public int Channels { get; private set; }
        public AudioFormatFlags Formats { get; private set; }
        /// <summary>Capability bits (volume control and the like); the stand-in devices have none.</summary>
        public uint Supports { get { return 0; } }
    }

    /// <summary>
    /// The stand-in devices. Two inputs share a name, so callers that number repeated names see
    /// "Line In (USB Audio CODEC)" and "Line In (USB Audio CODEC) (2)"; each list starts with the
    /// default (mapper) device, which stands for the first real one.
    /// </summary>
    internal static class DeviceTable
    {
        public static readonly AudioDeviceInfo[] Inputs =
        {
            new AudioDeviceInfo(uint.MaxValue, "Primary Sound Capture Driver", 2),
            new AudioDeviceInfo(0, "Line In (USB Audio CODEC)", 2),
            new AudioDeviceInfo(1, "Line In (USB Audio CODEC)", 2),
        };

        public static readonly AudioDeviceInfo[] Outputs =
        {
            new AudioDeviceInfo(uint.MaxValue, "Primary Sound Driver", 2),
            new AudioDeviceInfo(0, "Speakers (USB Audio CODEC)", 2),
            new AudioDeviceInfo(1, "Headphones (USB Audio CODEC)", 2),
        };

        /// <summary>
        /// The key of the device a name opens: a real device's name (the first device of that
        /// name) or its name with " (n)" for the n-th of that name; the mapper's name, null or
        /// empty give the first real device. Null when no device has that name.
        /// </summary>
        public static string Resolve(AudioDeviceInfo[] table, string name)
        {
            var counts = new Dictionary<string, int>();
            string first = null;
            foreach (AudioDeviceInfo device in table)
            {
                if (device.Index == uint.MaxValue)
                    continue;
                int n;
                counts.TryGetValue(device.Name, out n);
                counts[device.Name] = ++n;
                string key = n == 1 ? device.Name : string.Format("{0} ({1})", device.Name, n);
                if (first == null)
                    first = key;
                if (key == name)
                    return key;
            }
            if (string.IsNullOrEmpty(name) || Array.Exists(table, d => d.Index == uint.MaxValue && d.Name == name))
                return first;
            return null;
        }
    }
}
