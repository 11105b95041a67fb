// Stand-in for the AudioSoundEditor component, which cannot be had here: the enumerations, settings
// structures and event arguments that 008_ZenreNoAudio (DialogWaveEdit, DialogWaveProgress,
// WaveEditPlayer) and 009_ZenreNoAudioMediaSuite (WaveEditPlayerMediaSuite) name, with the members
// they use. Written from those callers; it is not the component's code.
using System;

namespace AudioSoundEditor
{
    /// <summary>Result of an editor call. OK is the only value the callers test for.</summary>
    public enum enumErrorCodes
    {
        AUDIOEDITOR_ERROR_OK = 0,
        AUDIOEDITOR_ERROR_FILE_NOT_FOUND,
        AUDIOEDITOR_ERROR_FORMAT_NOT_SUPPORTED,
        AUDIOEDITOR_ERROR_FILE_WRITE_FAILED,
        AUDIOEDITOR_ERROR_NO_SOUND,
        AUDIOEDITOR_ERROR_INVALID_RANGE,
        AUDIOEDITOR_ERROR_INVALID_CHANNEL,
        AUDIOEDITOR_ERROR_CLIPBOARD_EMPTY,
        AUDIOEDITOR_ERROR_UNDO_NOT_AVAILABLE,
    }

    /// <summary>How the working copy is kept: as 16-bit PCM (the temporary file holds it raw).</summary>
    public enum enumStoreModes
    {
        AUDIOEDITOR_STOREMODEWAVE,
    }

    /// <summary>What a load does with the current sound: replace it, or insert at the insert position.</summary>
    public enum enumLoadingModes
    {
        lmLinear,
        AUDIOEDITOR_LOADINGMODEINSERT,
    }

    /// <summary>Sample width of a raw (headerless, little-endian, interleaved) PCM file.</summary>
    public enum enumRAWEncodeModes
    {
        bm_pcm8,
        bm_pcm16,
        bm_pcm24,
        bm_pcm32,
    }

    /// <summary>Channels an effect applies to: both, the left (presenter) or the right (phone caller).</summary>
    public enum enumChannels
    {
        AE_CHANNEL_ALL,
        AE_CHANNEL_PRESENTER,
        AE_CHANNEL_PHONE,
    }

    /// <summary>Unit of a volume change and of the amplitude ruler.</summary>
    public enum enumVolumeScales
    {
        AE_SCALE_PERCENT,
    }

    public enum enumWaveformLineModes
    {
        AE_LINE_PEAK,
        AE_LINE_MARKER,
    }

    public enum enumAnalyzerResolutions
    {
        AE_ANALYZER_RESOLUTION_BEST,
    }

    public enum enumEncodingFormats
    {
        AUDIOEDIT_FORMAT_WAVE,
    }

    public struct WAVEFORM_ANALYZER_SETTINGS
    {
        public enumAnalyzerResolutions nResolution;
    }

    public struct WAVEFORM_ANALYZER_SETTINGS_2
    {
        public bool bRulerAmplitudeVisibleLeft;
        public bool bRulerAmplitudeVisibleRight;
        public bool bScrollbarVisibleBottom;
        public enumVolumeScales nScaleType;
    }

    /// <summary>Format used by ExportToFile.</summary>
    public class EncodeFormats
    {
        public enumEncodingFormats FormatToUse { get; set; }
    }

    public class SoundLoadingDoneEventArgs : EventArgs
    {
        public readonly bool bResult;
        public SoundLoadingDoneEventArgs(bool result) { bResult = result; }
    }

    public class SoundEditDoneEventArgs : EventArgs
    {
        public readonly bool bResult;
        public SoundEditDoneEventArgs(bool result) { bResult = result; }
    }

    public class SoundExportDoneEventArgs : EventArgs
    {
        public readonly enumErrorCodes nResult;
        public SoundExportDoneEventArgs(enumErrorCodes result) { nResult = result; }
    }

    public class WaveAnalysisPercEventArgs : EventArgs
    {
        public readonly int nPercentage;
        public WaveAnalysisPercEventArgs(int percentage) { nPercentage = percentage; }
    }

    /// <summary>Raised when an analysis has stopped running (it has finished).</summary>
    public class WaveAnalysisStopEventArgs : EventArgs
    {
    }

    /// <summary>Peaks of the analysed sound as 16-bit magnitudes (0 to 32768); a mono sound gives both.</summary>
    public class WaveAnalysisDoneEventArgs : EventArgs
    {
        public readonly int nMaxPeakLeft;
        public readonly int nMaxPeakRight;
        public WaveAnalysisDoneEventArgs(int maxPeakLeft, int maxPeakRight)
        {
            nMaxPeakLeft = maxPeakLeft;
            nMaxPeakRight = maxPeakRight;
        }
    }

    public class WaveAnalyzerDisplayRangeChangeEventArgs : EventArgs
    {
        public readonly int nBeginPosInMs;
        public readonly int nEndPosInMs;
        public WaveAnalyzerDisplayRangeChangeEventArgs(int beginPosInMs, int endPosInMs)
        {
            nBeginPosInMs = beginPosInMs;
            nEndPosInMs = endPosInMs;
        }
    }
}
