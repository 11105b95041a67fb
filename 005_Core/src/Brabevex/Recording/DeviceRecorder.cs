using System;
using System.Diagnostics;
using System.IO;
using VelroTo.Common;

namespace Core.Brabevex.Recording
{
    /// <summary>
    /// Writes the studio and caller audio as one interleaved 16-bit stereo PCM temp file while
    /// running, then on Stop wraps it into a 48 kHz stereo WAV beside it and deletes the temp file.
    /// </summary>
    public class DeviceRecorder : IDisposable
    {
        /// <summary>
        /// Static, so every new instance replaces the logger that all instances share.
        /// </summary>
        static private SwitchLog _log = null;

        private string _recordingTempFileStereo;
        private FileStream _recordingFileStreamStereo;

        private bool _isRunning;
        private readonly Guid _recordingGuid;
        private readonly string _recordingsFolder;

        // UTILITIES
        private string _fileName = "";
        public int Length;
        public DateTime StartTime;

        public DeviceRecorder(string recordingsFolder)
        {
            _recordingsFolder = recordingsFolder;
            _log = new SwitchLog(nameof(DeviceRecorder), "", TraceLevel.Info, Log.Instance);
            Directory.CreateDirectory(_recordingsFolder);
        }

        public void Dispose()
        {
            Stop();
        }

        #region Save

        /// <summary>
        /// Both buffers must be the same length and hold whole 16-bit samples; studio goes to the
        /// left channel and calls to the right. Nothing is written unless Start has run and Stop
        /// has not.
        /// </summary>
        internal void Save(byte[] bytesStudio, byte[] bytesCalls)
        {
            if (!_isRunning) return;
            // Unequal blocks are dropped whole rather than padded, so the channels never drift out
            // of step inside the file.
            if (bytesStudio.Length != bytesCalls.Length)
            {
                _log.WriteVerbose("Skip saving to file steam length is the same at " + bytesCalls.Length);
                return;
            }
            byte[] bytesStereo = GetJointStereo(bytesStudio, bytesCalls);
            _recordingFileStreamStereo.Write(bytesStereo, 0, bytesStereo.Length);
        }

        #endregion Save

        #region Start

        public void Start(string studioName, string showName, int deviceID)
        {
            _log.WriteLine("{0} - Starting recording", ToString());
            StartTime = DateTime.Now;
            Length = 0;
            // Spaces are stripped from the studio and show names, and the second-resolution
            // timestamp keeps successive recordings on one machine apart. The same name later
            // gives the .wav path.
            _fileName = $"{Environment.MachineName} {studioName.Replace(" ", "")} {showName.Replace(" ", "")} {DateTime.Now.ToString("yyyyMMdd HHmmss")} Device {deviceID}";
            _recordingTempFileStereo = Path.Combine(_recordingsFolder, $"{_fileName}.pcm");
            FileInfo fileInfo = new FileInfo(_recordingTempFileStereo);
            if (!string.IsNullOrEmpty(fileInfo.DirectoryName) && !Directory.Exists(fileInfo.DirectoryName))
            {
                Directory.CreateDirectory(fileInfo.DirectoryName);
            }
            // FileMode.Create truncates any existing temp file of the same name.
            _recordingFileStreamStereo = new FileStream(_recordingTempFileStereo, FileMode.Create, FileAccess.Write);

            _isRunning = true;
        }

        public string FilePath
        {
            get
            {
                // Empty until the first Start, so callers get an empty string rather than a bare
                // folder path.
                if (_fileName.Length > 0)
                    return Path.Combine(_recordingsFolder, $"{_fileName}.wav");
                return "";
            }
        }
        #endregion Start

        #region Stop

        /// <summary>
        /// Safe to call repeatedly: the stream and temp path are cleared, so a second call neither
        /// reconverts nor overwrites Length.
        /// </summary>
        internal void Stop()
        {
            try
            {
                _log.WriteLine("{0} - Stopping recording", ToString());
                _isRunning = false;

                // The PCM stream must be flushed and closed before CreateWaveFile reopens the same
                // file for reading.
                _recordingFileStreamStereo?.Flush();
                _recordingFileStreamStereo?.Dispose();
                _recordingFileStreamStereo = null;

                if (_recordingTempFileStereo != null)
                {
                    // Length keeps its last value if the conversion fails, because CreateWaveFile
                    // returns 0 on error.
                    Length = CreateWaveFile();
                    _recordingTempFileStereo = null;
                }
            }
            catch (Exception ex)
            {
                _log.WriteError(ex.ToString());
            }
        }

        /// <summary>
        /// Interleaves two 16-bit mono buffers frame by frame: L0 L1 R0 R1. For 960-byte inputs
        /// this gives 1920 bytes of stereo output. It reads right at the same indexes, so right
        /// must be at least as long as left.
        /// </summary>
        private static byte[] GetJointStereo(byte[] left, byte[] right)
        {
            byte[] output = new byte[left.Length * 2];
            //mieszanie lewego z prawym kanalem w jeden strumień bajtów
            int j = 0;
            // Steps one 2-byte sample at a time; an odd length would read past the end at i + 1.
            for (int i = 0; i < left.Length; i += 2)
            {
                output[j++] = left[i];        // left channel
                output[j++] = left[i + 1];
                output[j++] = right[i];       // right channel
                output[j++] = right[i + 1];
            }
            return output;
        }

        private int CreateWaveFile()
        {
            int length = 0;
            try
            {
                string fileName = FilePath;

                if (File.Exists(fileName)) File.Delete(fileName);

                if (_recordingTempFileStereo != null)
                {
                    using (FileStream pcmMono = new FileStream(_recordingTempFileStereo, FileMode.Open))
                    {
                        // Computes the length in whole seconds. Stereo 16-bit at 48 kHz is 192000
                        // bytes per second. Example: 1,920,000 bytes gives 10.
                        length = (int)(pcmMono.Length / 4 / 48000);

                        //// tworze plik WAV z chwilowego PCM
                        using (FileStream fsResultFile = new FileStream(fileName, FileMode.Create, FileAccess.Write))
                        {
                            // The header is written before the copy, so the header sizes come from
                            // the PCM stream's total length, not from bytes copied.
                            using (BinaryWriter wav = GetWaveHeader(fsResultFile, pcmMono, 2))
                            {
                                pcmMono.CopyTo(wav.BaseStream);
                                wav.Close();
                                pcmMono.Close();
                                fsResultFile.Close();
                            }
                        }
                    }
                    //usuwam plik tymczasowy na dysku
                    File.Delete(_recordingTempFileStereo);
                }

            }
            catch (Exception ex)
            {
                Log.General.WriteError(ex.ToString());
            }
            return length;
        }

        /// <summary>
        /// Stwarza binarywriter typu WAV na podstawie dostarczonego streamu
        /// http://www.sonicspot.com/guide/wavefiles.html
        /// </summary>
        /// <param name="streamWav">Pusty strumień na którym będzie tworzony nagłówek</param>
        /// <param name="streamPcm">Strumień PCM na podstawie którego będzie generowany nagłówek</param>
        /// <param name="numberOfChannels">Liczba kanałów</param>
        /// <returns>BinaryWriter with proper WAV header</returns>
        private static BinaryWriter GetWaveHeader(Stream streamWav, Stream streamPcm, short numberOfChannels)
        {
            int sampleRate = 48000;
            short bitDepth = 16;

            BinaryWriter bw = new BinaryWriter(streamWav);
            //Positions	Value 	        Hex Value	
            //1 - 4	    "RIFF"	        0x52 0x49 0x46 0x46
            bw.Write(new[] { 'R', 'I', 'F', 'F' });
            //5 - 8	    File size	       (int)
            bw.Write((int)(streamPcm.Length) + 36);
            //9 - 12	"WAVE"	        0x57 0x41 0x56 0x45
            bw.Write(new[] { 'W', 'A', 'V', 'E', 'f', 'm', 't', ' ' });
            //13-16	    Length of format data as listed above	                            (int) 16
            bw.Write(16);
            //17 - 18	Type of format (1 is PCM) - 2 byte integer	                        (short) 1	for PCM
            bw.Write((short)1);
            //19 - 20	Number of Channels - 2 byte integer		                            (short) 1	for mono, 2 for stereo
            bw.Write(numberOfChannels);
            //21 - 24	Sample Rate - 4 byte integer. Common values are 44100 (CD), 48000 (DAT). Sample Rate = Number of Samples per second, or Hertz.
            bw.Write(sampleRate);
            //25 - 28	(Sample Rate * BitsPerSample * Channels) / 8	                
            bw.Write(sampleRate * (bitDepth * numberOfChannels / 8));
            //29 - 30	(BitsPerSample * Channels) / 8	                                    2	for 16-bit mono, 4 for 16-bit stereo
            bw.Write((short)((bitDepth * numberOfChannels) / 8));
            //31 - 32	Bits per sample     8 bit = 8, 16 bit = 16, etc.
            bw.Write((short)bitDepth);
            //33 - 36	"data"	        0x64 0x61 0x74 0x61
            bw.Write(new[] { 'd', 'a', 't', 'a' });
            //37 - 40	File size	                                                
            bw.Write((int)streamPcm.Length);

            // The writer wraps streamWav, so closing it also closes the caller's stream.
            return bw;
        }
        #endregion Stop
    }
}
