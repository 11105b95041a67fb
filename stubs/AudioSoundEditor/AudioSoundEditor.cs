// Stand-in for the AudioSoundEditor component, which cannot be had here: the sound-editor control
// with the members that 008_ZenreNoAudio's DialogWaveEdit and 009_ZenreNoAudioMediaSuite's
// WaveEditPlayerMediaSuite call. The sound work is real and handed on to NAudio.Core (WAV and raw
// PCM reading, sample conversion, resampling, WAV writing); the sound is kept in memory as 16-bit
// interleaved PCM at its own rate and channel count. It plays nothing (there is no sound card
// here: the callers play the temporary file themselves) and the waveform display draws nothing
// (see DisplayWaveformAnalyzer.cs). Written from its callers; it is not the component's code.
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using NAudio.Wave;
using NAudio.Wave.SampleProviders;

namespace AudioSoundEditor
{
    /// <summary>
    /// A sound editor placed on a form. Calls do their work at once and return a result; the
    /// matching "done" event is posted to the caller's UI thread (raised at once where there is
    /// none), so a handler that the "started" event posts runs first.
    /// </summary>
    public class AudioSoundEditor : UserControl
    {
        /// <summary>The in-process clipboard that CopyRangeToClipboard fills, shared by every editor.</summary>
        private static Sound _clipboard;

        private Sound _sound;
        private readonly Stack<Sound> _undo = new Stack<Sound>();
        private bool _undoEnabled;
        private enumLoadingModes _loadingMode = enumLoadingModes.lmLinear;
        private int _insertPosInMs;
        private readonly string _tempFile =
            Path.Combine(Path.GetTempPath(), "AudioSoundEditor-" + Guid.NewGuid().ToString("N") + ".pcm");
        private Sound _tempFileHolds;

        public AudioSoundEditor()
        {
            DisplayWaveformAnalyzer = new DisplayWaveformAnalyzer(this);
            Effects = new Effects(this);
            EncodeFormats = new EncodeFormats();
        }

        public event EventHandler SoundLoadingStarted;
        public event EventHandler<SoundLoadingDoneEventArgs> SoundLoadingDone;
        public event EventHandler<SoundEditDoneEventArgs> SoundEditDone;
        public event EventHandler SoundExportStarted;
        public event EventHandler<SoundExportDoneEventArgs> SoundExportDone;
        public event EventHandler WaveAnalysisStart;
        public event EventHandler<WaveAnalysisPercEventArgs> WaveAnalysisPerc;
        public event EventHandler<WaveAnalysisStopEventArgs> WaveAnalysisStop;
        public event EventHandler<WaveAnalysisDoneEventArgs> WaveAnalysisDone;
        public event EventHandler<WaveAnalyzerDisplayRangeChangeEventArgs> WaveAnalyzerDisplayRangeChange;

        public DisplayWaveformAnalyzer DisplayWaveformAnalyzer { get; }
        public Effects Effects { get; }
        public EncodeFormats EncodeFormats { get; }

        /// <summary>Result of the last call.</summary>
        public enumErrorCodes LastError { get; private set; }

        public enumErrorCodes InitEditor()
        {
            return LastError = enumErrorCodes.AUDIOEDITOR_ERROR_OK;
        }

        /// <summary>Only the wave store exists; its result is read from LastError.</summary>
        public void SetStoreMode(enumStoreModes mode)
        {
            LastError = enumErrorCodes.AUDIOEDITOR_ERROR_OK;
        }

        public void SetLoadingMode(enumLoadingModes mode)
        {
            _loadingMode = mode;
            LastError = enumErrorCodes.AUDIOEDITOR_ERROR_OK;
        }

        /// <summary>Where an insert-mode load puts its sound, in ms.</summary>
        public void SetInsertPos(int posInMs)
        {
            _insertPosInMs = posInMs;
            LastError = enumErrorCodes.AUDIOEDITOR_ERROR_OK;
        }

        /// <summary>Playback is the callers' own (there is no sound card here): the choice is accepted.</summary>
        public enumErrorCodes EnableOutputDevice(int deviceIndex, bool enable)
        {
            return LastError = enumErrorCodes.AUDIOEDITOR_ERROR_OK;
        }

        /// <summary>Duration of the current sound in ms (0 with none).</summary>
        public int GetSoundDuration()
        {
            return _sound == null ? 0 : _sound.DurationMs;
        }

        /// <summary>
        /// A file holding the current sound as raw 16-bit little-endian interleaved PCM at the
        /// sound's rate and channel count, written when the sound has changed since the last call.
        /// </summary>
        public string GetTempFilePathname()
        {
            if (_tempFileHolds != _sound || !File.Exists(_tempFile))
            {
                using (var output = new FileStream(_tempFile, FileMode.Create, FileAccess.Write))
                {
                    if (_sound != null)
                    {
                        var bytes = new byte[_sound.Samples.Length * 2];
                        Buffer.BlockCopy(_sound.Samples, 0, bytes, 0, bytes.Length);
                        output.Write(bytes, 0, bytes.Length);
                    }
                }
                _tempFileHolds = _sound;
            }
            LastError = enumErrorCodes.AUDIOEDITOR_ERROR_OK;
            return _tempFile;
        }

        // ---- Loading ----

        /// <summary>Loads a WAV file (PCM or IEEE float, any rate and channel count) as the loading mode says.</summary>
        public enumErrorCodes LoadSound(string path)
        {
            return LoadFrom(path, () =>
            {
                using (var reader = new WaveFileReader(path))
                {
                    return Sound.Read(reader.ToSampleProvider());
                }
            });
        }

        /// <summary>
        /// Loads a headerless PCM file (little-endian, interleaved; 8-bit unsigned, 16/24/32-bit
        /// signed) of the given rate and channel count. The callers pass False for the flag, the
        /// only case handled.
        /// </summary>
        public enumErrorCodes LoadSoundFromRawFile(string path, enumRAWEncodeModes mode, bool flag, int sampleRate, int channels)
        {
            int bits = mode == enumRAWEncodeModes.bm_pcm8 ? 8 : mode == enumRAWEncodeModes.bm_pcm16 ? 16
                : mode == enumRAWEncodeModes.bm_pcm24 ? 24 : 32;
            return LoadFrom(path, () =>
            {
                using (var input = File.OpenRead(path))
                using (var raw = new RawSourceWaveStream(input, new WaveFormat(sampleRate, bits, channels)))
                {
                    return Sound.Read(raw.ToSampleProvider());
                }
            });
        }

        private enumErrorCodes LoadFrom(string path, Func<Sound> read)
        {
            SoundLoadingStarted?.Invoke(this, EventArgs.Empty);
            enumErrorCodes result;
            if (!File.Exists(path))
            {
                result = enumErrorCodes.AUDIOEDITOR_ERROR_FILE_NOT_FOUND;
            }
            else
            {
                Sound loaded = null;
                try
                {
                    loaded = read();
                }
                catch (Exception ex) when (ex is FormatException || ex is ArgumentException || ex is NotSupportedException
                                           || ex is InvalidDataException || ex is IOException)
                {
                    // Not a WAV file NAudio reads, or a sample format it does not convert.
                }
                result = loaded == null ? enumErrorCodes.AUDIOEDITOR_ERROR_FORMAT_NOT_SUPPORTED : Take(loaded);
            }
            LastError = result;
            Post(() => SoundLoadingDone?.Invoke(this, new SoundLoadingDoneEventArgs(result == enumErrorCodes.AUDIOEDITOR_ERROR_OK)));
            return result;
        }

        /// <summary>Puts a loaded sound in place as the loading mode says.</summary>
        private enumErrorCodes Take(Sound loaded)
        {
            if (_loadingMode == enumLoadingModes.AUDIOEDITOR_LOADINGMODEINSERT && _sound != null)
            {
                Sound converted = loaded.ConvertTo(_sound.Rate, _sound.Channels);
                if (converted == null)
                {
                    return enumErrorCodes.AUDIOEDITOR_ERROR_FORMAT_NOT_SUPPORTED;
                }
                long at = _sound.FrameAt(_insertPosInMs);
                Change(_sound.Splice(at, at, converted));
            }
            else
            {
                _undo.Clear();
                _sound = loaded;
                DisplayWaveformAnalyzer.Reset();
            }
            return enumErrorCodes.AUDIOEDITOR_ERROR_OK;
        }

        /// <summary>Drops the current sound and its undo history.</summary>
        public enumErrorCodes CloseSound()
        {
            _sound = null;
            _undo.Clear();
            DisplayWaveformAnalyzer.Reset();
            return LastError = enumErrorCodes.AUDIOEDITOR_ERROR_OK;
        }

        // ---- Editing ----

        public enumErrorCodes CopyRangeToClipboard(int beginPosInMs, int endPosInMs)
        {
            if (_sound == null)
            {
                return LastError = enumErrorCodes.AUDIOEDITOR_ERROR_NO_SOUND;
            }
            _sound.Range(beginPosInMs, endPosInMs, out long first, out long end);
            if (end <= first)
            {
                return LastError = enumErrorCodes.AUDIOEDITOR_ERROR_INVALID_RANGE;
            }
            _clipboard = _sound.Copy(first, end);
            return LastError = enumErrorCodes.AUDIOEDITOR_ERROR_OK;
        }

        /// <summary>Pastes the clipboard as the loading mode says (insert at the insert position, or replace).</summary>
        public enumErrorCodes LoadSoundFromClipboard()
        {
            enumErrorCodes result = _clipboard == null ? enumErrorCodes.AUDIOEDITOR_ERROR_CLIPBOARD_EMPTY : Take(_clipboard);
            return EditDone(result);
        }

        /// <summary>Removes the range [begin, end) in ms; an end of -1 means the end of the sound.</summary>
        public enumErrorCodes DeleteRange(int beginPosInMs, int endPosInMs)
        {
            enumErrorCodes result;
            if (_sound == null)
            {
                result = enumErrorCodes.AUDIOEDITOR_ERROR_NO_SOUND;
            }
            else
            {
                _sound.Range(beginPosInMs, endPosInMs, out long first, out long end);
                if (end <= first)
                {
                    result = enumErrorCodes.AUDIOEDITOR_ERROR_INVALID_RANGE;
                }
                else
                {
                    Change(_sound.Splice(first, end, null));
                    result = enumErrorCodes.AUDIOEDITOR_ERROR_OK;
                }
            }
            return EditDone(result);
        }

        // ---- Undo ----

        /// <summary>With undo enabled, every edit keeps the sound it replaced.</summary>
        public void UndoEnable(bool enable)
        {
            _undoEnabled = enable;
            if (!enable)
            {
                _undo.Clear();
            }
            LastError = enumErrorCodes.AUDIOEDITOR_ERROR_OK;
        }

        public bool UndoIsAvailable()
        {
            return _undo.Count > 0;
        }

        /// <summary>Puts back the sound as it was before the last edit.</summary>
        public enumErrorCodes UndoApply()
        {
            if (_undo.Count == 0)
            {
                return EditDone(enumErrorCodes.AUDIOEDITOR_ERROR_UNDO_NOT_AVAILABLE);
            }
            _sound = _undo.Pop();
            return EditDone(enumErrorCodes.AUDIOEDITOR_ERROR_OK);
        }

        // ---- Export ----

        /// <summary>
        /// Writes the range [begin, end) in ms (end -1: to the end) as a PCM WAV file of the given
        /// rate, channel count (1 or 2 from a mono or stereo sound) and bits (16, 24 or 32),
        /// resampling and mixing down or up as needed.
        /// </summary>
        public enumErrorCodes ExportToFile(int sampleRate, int channels, int bitsPerSample, int beginPosInMs, int endPosInMs, string path)
        {
            SoundExportStarted?.Invoke(this, EventArgs.Empty);
            enumErrorCodes result;
            if (_sound == null)
            {
                result = enumErrorCodes.AUDIOEDITOR_ERROR_NO_SOUND;
            }
            else
            {
                _sound.Range(beginPosInMs, endPosInMs, out long first, out long end);
                ISampleProvider source = _sound.Copy(first, end).Provider(sampleRate, channels);
                result = source == null ? enumErrorCodes.AUDIOEDITOR_ERROR_FORMAT_NOT_SUPPORTED : Write(source, bitsPerSample, path);
            }
            LastError = result;
            Post(() => SoundExportDone?.Invoke(this, new SoundExportDoneEventArgs(result)));
            return result;
        }

        private static enumErrorCodes Write(ISampleProvider source, int bitsPerSample, string path)
        {
            try
            {
                var format = new WaveFormat(source.WaveFormat.SampleRate, bitsPerSample, source.WaveFormat.Channels);
                using (var writer = new WaveFileWriter(path, format))
                {
                    var buffer = new float[source.WaveFormat.SampleRate * source.WaveFormat.Channels];
                    int count;
                    while ((count = source.Read(buffer, 0, buffer.Length)) > 0)
                    {
                        writer.WriteSamples(buffer, 0, count);
                    }
                }
                return enumErrorCodes.AUDIOEDITOR_ERROR_OK;
            }
            catch (InvalidOperationException)
            {
                // WaveFileWriter writes float samples only as 16, 24 or 32-bit PCM.
                File.Delete(path);
                return enumErrorCodes.AUDIOEDITOR_ERROR_FORMAT_NOT_SUPPORTED;
            }
            catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException)
            {
                return enumErrorCodes.AUDIOEDITOR_ERROR_FILE_WRITE_FAILED;
            }
        }

        // ---- For Effects and DisplayWaveformAnalyzer ----

        internal Sound Current => _sound;

        /// <summary>Replaces the sound with an edited one, keeping the old one for undo.</summary>
        internal void Change(Sound edited)
        {
            if (_undoEnabled)
            {
                _undo.Push(_sound);
            }
            _sound = edited;
        }

        /// <summary>Records an edit's result and posts SoundEditDone.</summary>
        internal enumErrorCodes EditDone(enumErrorCodes result)
        {
            LastError = result;
            Post(() => SoundEditDone?.Invoke(this, new SoundEditDoneEventArgs(result == enumErrorCodes.AUDIOEDITOR_ERROR_OK)));
            return result;
        }

        internal void RaiseWaveAnalysisStart() => WaveAnalysisStart?.Invoke(this, EventArgs.Empty);

        internal void PostWaveAnalysisEnd(int maxPeakLeft, int maxPeakRight)
        {
            Post(() =>
            {
                WaveAnalysisPerc?.Invoke(this, new WaveAnalysisPercEventArgs(100));
                WaveAnalysisStop?.Invoke(this, new WaveAnalysisStopEventArgs());
                WaveAnalysisDone?.Invoke(this, new WaveAnalysisDoneEventArgs(maxPeakLeft, maxPeakRight));
            });
        }

        internal void RaiseDisplayRangeChange(int beginPosInMs, int endPosInMs) =>
            WaveAnalyzerDisplayRangeChange?.Invoke(this, new WaveAnalyzerDisplayRangeChangeEventArgs(beginPosInMs, endPosInMs));

        /// <summary>Runs an event later on the calling thread's message loop, or now where there is none.</summary>
        private static void Post(Action raise)
        {
            SynchronizationContext context = SynchronizationContext.Current;
            if (context != null)
            {
                context.Post(_ => raise(), null);
            }
            else
            {
                raise();
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && File.Exists(_tempFile))
            {
                File.Delete(_tempFile);
            }
            base.Dispose(disposing);
        }
    }

    /// <summary>Level effects on a range of the editor's sound. Each is an edit (undo, SoundEditDone).</summary>
    public class Effects
    {
        private readonly AudioSoundEditor _editor;

        internal Effects(AudioSoundEditor editor)
        {
            _editor = editor;
        }

        /// <summary>
        /// Changes the level of [begin, end) in ms on the given channels by a percentage of the
        /// current level: -100 mutes, +2 makes it 2 % louder. Presenter is the left channel,
        /// phone the right.
        /// </summary>
        public enumErrorCodes VolumeFlatApply(int beginPosInMs, int endPosInMs, enumChannels channels, float change, enumVolumeScales scale)
        {
            Sound sound = _editor.Current;
            if (sound == null)
            {
                return _editor.EditDone(enumErrorCodes.AUDIOEDITOR_ERROR_NO_SOUND);
            }
            int only = channels == enumChannels.AE_CHANNEL_PRESENTER ? 0 : channels == enumChannels.AE_CHANNEL_PHONE ? 1 : -1;
            if (only >= sound.Channels)
            {
                return _editor.EditDone(enumErrorCodes.AUDIOEDITOR_ERROR_INVALID_CHANNEL);
            }
            sound.Range(beginPosInMs, endPosInMs, out long first, out long end);
            if (end <= first)
            {
                return _editor.EditDone(enumErrorCodes.AUDIOEDITOR_ERROR_INVALID_RANGE);
            }
            _editor.Change(sound.Scaled(first, end, only, 1 + change / 100));
            return _editor.EditDone(enumErrorCodes.AUDIOEDITOR_ERROR_OK);
        }

        /// <summary>Raises [begin, end) in ms so that its highest peak reaches full scale.</summary>
        public enumErrorCodes NormalizationToPeakApply(int beginPosInMs, int endPosInMs)
        {
            Sound sound = _editor.Current;
            if (sound == null)
            {
                return _editor.EditDone(enumErrorCodes.AUDIOEDITOR_ERROR_NO_SOUND);
            }
            sound.Range(beginPosInMs, endPosInMs, out long first, out long end);
            int peak = end > first ? sound.Peak(first, end, -1) : 0;
            if (peak == 0)
            {
                return _editor.EditDone(enumErrorCodes.AUDIOEDITOR_ERROR_INVALID_RANGE);
            }
            _editor.Change(sound.Scaled(first, end, -1, short.MaxValue / (float)peak));
            return _editor.EditDone(enumErrorCodes.AUDIOEDITOR_ERROR_OK);
        }
    }

    /// <summary>A sound: 16-bit interleaved samples with their rate and channel count. Never changed in place.</summary>
    internal sealed class Sound
    {
        public readonly short[] Samples;
        public readonly int Rate;
        public readonly int Channels;

        public Sound(short[] samples, int rate, int channels)
        {
            Samples = samples;
            Rate = rate;
            Channels = channels;
        }

        public long Frames => Samples.Length / Channels;

        public int DurationMs => (int)(Frames * 1000 / Rate);

        public long FrameAt(int posInMs) => Math.Max(0, Math.Min(Frames, (long)posInMs * Rate / 1000));

        /// <summary>Frames [first, end) of a range in ms; an end below 0 means the end of the sound.</summary>
        public void Range(int beginPosInMs, int endPosInMs, out long first, out long end)
        {
            first = FrameAt(beginPosInMs);
            end = endPosInMs < 0 ? Frames : FrameAt(endPosInMs);
        }

        public Sound Copy(long first, long end)
        {
            var samples = new short[(end - first) * Channels];
            Array.Copy(Samples, first * Channels, samples, 0, samples.Length);
            return new Sound(samples, Rate, Channels);
        }

        /// <summary>This sound with frames [first, end) replaced by another of the same format (or removed).</summary>
        public Sound Splice(long first, long end, Sound insert)
        {
            long inserted = insert == null ? 0 : insert.Samples.Length;
            var samples = new short[Samples.Length - (end - first) * Channels + inserted];
            Array.Copy(Samples, 0, samples, 0, first * Channels);
            if (insert != null)
            {
                Array.Copy(insert.Samples, 0, samples, first * Channels, inserted);
            }
            Array.Copy(Samples, end * Channels, samples, first * Channels + inserted, Samples.Length - end * Channels);
            return new Sound(samples, Rate, Channels);
        }

        /// <summary>This sound with frames [first, end) of one channel (or all, -1) multiplied by a gain.</summary>
        public Sound Scaled(long first, long end, int channel, float gain)
        {
            var samples = (short[])Samples.Clone();
            for (long frame = first; frame < end; frame++)
            {
                for (int c = 0; c < Channels; c++)
                {
                    if (channel < 0 || channel == c)
                    {
                        long i = frame * Channels + c;
                        samples[i] = ToShort(samples[i] * gain / 32768f);
                    }
                }
            }
            return new Sound(samples, Rate, Channels);
        }

        /// <summary>Largest magnitude in frames [first, end) of one channel (or all, -1).</summary>
        public int Peak(long first, long end, int channel)
        {
            int peak = 0;
            for (long frame = first; frame < end; frame++)
            {
                for (int c = 0; c < Channels; c++)
                {
                    if (channel < 0 || channel == c)
                    {
                        peak = Math.Max(peak, Math.Abs((int)Samples[frame * Channels + c]));
                    }
                }
            }
            return peak;
        }

        /// <summary>
        /// The sound as float samples at another rate (NAudio's WDL resampler) and channel count
        /// (mono to stereo by copying, stereo to mono by mixing half of each); null for other
        /// channel changes.
        /// </summary>
        public ISampleProvider Provider(int rate, int channels)
        {
            ISampleProvider provider = new Reader(this);
            if (channels != Channels)
            {
                if (Channels == 1 && channels == 2)
                {
                    provider = new MonoToStereoSampleProvider(provider);
                }
                else if (Channels == 2 && channels == 1)
                {
                    provider = new StereoToMonoSampleProvider(provider);
                }
                else
                {
                    return null;
                }
            }
            if (rate != Rate)
            {
                provider = new WdlResamplingSampleProvider(provider, rate);
            }
            return provider;
        }

        public Sound ConvertTo(int rate, int channels)
        {
            if (rate == Rate && channels == Channels)
            {
                return this;
            }
            ISampleProvider provider = Provider(rate, channels);
            return provider == null ? null : Read(provider);
        }

        /// <summary>Reads a sample provider to its end (whole frames only).</summary>
        public static Sound Read(ISampleProvider provider)
        {
            int channels = provider.WaveFormat.Channels;
            var samples = new List<short>();
            var buffer = new float[provider.WaveFormat.SampleRate * channels];
            int count;
            while ((count = provider.Read(buffer, 0, buffer.Length)) > 0)
            {
                for (int i = 0; i < count; i++)
                {
                    samples.Add(ToShort(buffer[i]));
                }
            }
            samples.RemoveRange(samples.Count - samples.Count % channels, samples.Count % channels);
            return new Sound(samples.ToArray(), provider.WaveFormat.SampleRate, channels);
        }

        private static short ToShort(float sample)
        {
            return (short)Math.Max(short.MinValue, Math.Min(short.MaxValue, Math.Round(sample * 32768f)));
        }

        /// <summary>The samples as a float sample provider.</summary>
        private sealed class Reader : ISampleProvider
        {
            private readonly Sound _sound;
            private long _position;

            public Reader(Sound sound)
            {
                _sound = sound;
                WaveFormat = WaveFormat.CreateIeeeFloatWaveFormat(sound.Rate, sound.Channels);
            }

            public WaveFormat WaveFormat { get; }

            public int Read(float[] buffer, int offset, int count)
            {
                int n = (int)Math.Min(count, _sound.Samples.Length - _position);
                for (int i = 0; i < n; i++)
                {
                    buffer[offset + i] = _sound.Samples[_position + i] / 32768f;
                }
                _position += n;
                return n;
            }
        }
    }
}
