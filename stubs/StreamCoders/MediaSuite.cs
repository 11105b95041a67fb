// Stand-in for the StreamCoders media SDK, which cannot be had here: the SDK's version details
// and its list of speech codecs, as 009_ZenreNoAudioMediaSuite uses them. It is not the SDK's
// code.
using System;
using System.IO;

namespace StreamCoders
{
    /// <summary>Version details of this stand-in, logged by 009 when an audio control starts.</summary>
    public static class MediaSuite
    {
        public static string Version
        {
            get { return typeof(MediaSuite).Assembly.GetName().Version + " (stand-in)"; }
        }

        /// <summary>When this assembly was built (its file's time).</summary>
        public static DateTime ReleaseDate
        {
            get { return File.GetLastWriteTime(typeof(MediaSuite).Assembly.Location); }
        }
    }

    /// <summary>
    /// Codecs of Encoder.SpeechEncoder and Decoder.SpeechDecoder. G.711, G.722 and Opus work;
    /// the others have no served implementation, so Init fails for them.
    /// </summary>
    public enum SpeechCodecs
    {
        G711Mulaw,
        G711Alaw,
        G722,
        /// <summary>Speex narrowband (8 kHz).</summary>
        Speex8,
        /// <summary>Speex wideband (16 kHz).</summary>
        Speex16,
        /// <summary>Speex ultra-wideband (32 kHz).</summary>
        Speex32,
        GSM_FR,
        ILBC,
        DVI4,
        Opus,
    }
}
