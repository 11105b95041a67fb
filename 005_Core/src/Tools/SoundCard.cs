/*
 * Lists the names of wave input and output devices by taking the keys of the device-channel
 * collections that the audio library's helper returns. Any exception is logged and the names
 * gathered up to that point are returned, so a failure gives an empty or partial list rather than
 * an error.
 */
using System;
using System.Collections.Generic;
using ZenreNo.Audio.MediaSuite;
using VelroTo.Common;

namespace Core.Tools
{
    public class SoundCard
    {
        public SoundCard()
        {
        }

        public List<string> GetInputs()
        {
            List<string> inputs = new List<string>();
            try
            {
                var alldevices = ZenreNo.Audio.MediaSuite.Helper.GetWaveInDeviceChannels();

                foreach (var device in alldevices)
                {
                    // Only the key of each entry is kept, as the device name.
                    inputs.Add(device.Key);
                }
            }
            catch (Exception ex)
            {
                Log.General.WriteError("Problem listing all soundcard inputs Error: " + ex.Message);
            }

            return inputs;
        }

        public List<string> GetOutputs()
        {
            List<string> outputs = new List<string>();
            try
            {
                var alldevices = ZenreNo.Audio.MediaSuite.Helper.GetWaveOutDeviceChannels();

                foreach (var device in alldevices)
                {
                    outputs.Add(device.Key);
                }
            }
            catch (Exception ex)
            {
                Log.General.WriteError("Problem listing all soundcard outputs Error: " + ex.Message);
            }
            return outputs;
        }
    }
}
