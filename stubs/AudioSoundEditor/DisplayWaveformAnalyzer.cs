// Stand-in for the AudioSoundEditor component, which cannot be had here: its waveform display,
// with the members that 008's DialogWaveEdit and 009's WaveEditPlayerMediaSuite call. It keeps
// the display state the callers set and read back (window and rectangle, graphical settings,
// display range, selection, vertical lines), computes the peaks of an analysis and raises the
// editor's analysis and range events; it draws nothing. Written from its callers; it is not the
// component's code.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace AudioSoundEditor
{
    public class DisplayWaveformAnalyzer
    {
        private readonly AudioSoundEditor _editor;
        private IntPtr _window;
        private Rectangle _bounds;
        private WAVEFORM_ANALYZER_SETTINGS _settings;
        private WAVEFORM_ANALYZER_SETTINGS_2 _settings2;
        private int _rangeBegin, _rangeEnd;
        private bool _selectionAvailable;
        private int _selectionBegin, _selectionEnd;
        private readonly Dictionary<short, VerticalLine> _lines = new Dictionary<short, VerticalLine>();

        internal DisplayWaveformAnalyzer(AudioSoundEditor editor)
        {
            _editor = editor;
        }

        /// <summary>Takes the window and the rectangle in it that the display would cover.</summary>
        public enumErrorCodes Create(IntPtr window, int left, int top, int width, int height)
        {
            _window = window;
            _bounds = new Rectangle(left, top, width, height);
            return enumErrorCodes.AUDIOEDITOR_ERROR_OK;
        }

        public enumErrorCodes GetGraphicalSettings(ref WAVEFORM_ANALYZER_SETTINGS settings)
        {
            settings = _settings;
            return enumErrorCodes.AUDIOEDITOR_ERROR_OK;
        }

        public enumErrorCodes SetGraphicalSettings(WAVEFORM_ANALYZER_SETTINGS settings)
        {
            _settings = settings;
            return enumErrorCodes.AUDIOEDITOR_ERROR_OK;
        }

        public enumErrorCodes GetGraphicalSettings2(ref WAVEFORM_ANALYZER_SETTINGS_2 settings)
        {
            settings = _settings2;
            return enumErrorCodes.AUDIOEDITOR_ERROR_OK;
        }

        public enumErrorCodes SetGraphicalSettings2(WAVEFORM_ANALYZER_SETTINGS_2 settings)
        {
            _settings2 = settings;
            return enumErrorCodes.AUDIOEDITOR_ERROR_OK;
        }

        /// <summary>
        /// Raises WaveAnalysisStart now, then posts WaveAnalysisPerc (100), WaveAnalysisStop and
        /// WaveAnalysisDone with the peak of the left and right channel (a mono sound's one
        /// channel for both).
        /// </summary>
        public enumErrorCodes AnalyzeFullSound()
        {
            Sound sound = _editor.Current;
            if (sound == null)
            {
                return enumErrorCodes.AUDIOEDITOR_ERROR_NO_SOUND;
            }
            _editor.RaiseWaveAnalysisStart();
            int left = sound.Peak(0, sound.Frames, 0);
            int right = sound.Channels > 1 ? sound.Peak(0, sound.Frames, 1) : left;
            _editor.PostWaveAnalysisEnd(left, right);
            return enumErrorCodes.AUDIOEDITOR_ERROR_OK;
        }

        /// <summary>Shows [begin, end) in ms; an end of -1 means the end of the sound.</summary>
        public enumErrorCodes SetDisplayRange(int beginPosInMs, int endPosInMs)
        {
            ShowRange(beginPosInMs, endPosInMs < 0 ? _editor.GetSoundDuration() : endPosInMs);
            return enumErrorCodes.AUDIOEDITOR_ERROR_OK;
        }

        public void GetSelection(ref bool available, ref int beginPosInMs, ref int endPosInMs)
        {
            available = _selectionAvailable;
            beginPosInMs = _selectionBegin;
            endPosInMs = _selectionEnd;
        }

        public void SetSelection(bool available, int beginPosInMs, int endPosInMs)
        {
            _selectionAvailable = available;
            _selectionBegin = beginPosInMs;
            _selectionEnd = endPosInMs;
        }

        /// <summary>Adds (or replaces) the line with this id at a position in ms.</summary>
        public enumErrorCodes VerticalLineAdd(short id, int posInMs, Color color, enumWaveformLineModes mode, short width)
        {
            _lines[id] = new VerticalLine { Position = posInMs, Color = color, Mode = mode, Width = width, Visible = true };
            return enumErrorCodes.AUDIOEDITOR_ERROR_OK;
        }

        public enumErrorCodes VerticalLineRemove(short id)
        {
            _lines.Remove(id);
            return enumErrorCodes.AUDIOEDITOR_ERROR_OK;
        }

        public enumErrorCodes VerticalLineShow(short id, bool show)
        {
            if (_lines.TryGetValue(id, out VerticalLine line))
            {
                line.Visible = show;
            }
            return enumErrorCodes.AUDIOEDITOR_ERROR_OK;
        }

        public enumErrorCodes VerticalLineSetPosition(short id, int posInMs)
        {
            if (_lines.TryGetValue(id, out VerticalLine line))
            {
                line.Position = posInMs;
            }
            return enumErrorCodes.AUDIOEDITOR_ERROR_OK;
        }

        /// <summary>Shows half the current range around its middle.</summary>
        public enumErrorCodes ZoomIn()
        {
            int middle = (_rangeBegin + _rangeEnd) / 2, quarter = (_rangeEnd - _rangeBegin) / 4;
            if (quarter > 0)
            {
                ShowRange(middle - quarter, middle + quarter);
            }
            return enumErrorCodes.AUDIOEDITOR_ERROR_OK;
        }

        /// <summary>Shows twice the current range around its middle, within the sound.</summary>
        public enumErrorCodes ZoomOut()
        {
            int width = _rangeEnd - _rangeBegin, duration = _editor.GetSoundDuration();
            int begin = Math.Max(0, _rangeBegin - width / 2);
            ShowRange(begin, Math.Min(duration, begin + 2 * width));
            return enumErrorCodes.AUDIOEDITOR_ERROR_OK;
        }

        /// <summary>Shows the selection, if it has a length. The callers pass True for the flag.</summary>
        public enumErrorCodes ZoomToSelection(bool flag)
        {
            if (_selectionAvailable && _selectionEnd > _selectionBegin)
            {
                ShowRange(_selectionBegin, _selectionEnd);
            }
            return enumErrorCodes.AUDIOEDITOR_ERROR_OK;
        }

        public enumErrorCodes ZoomToFullSound()
        {
            ShowRange(0, _editor.GetSoundDuration());
            return enumErrorCodes.AUDIOEDITOR_ERROR_OK;
        }

        /// <summary>Asks the window given to Create to repaint the display's rectangle.</summary>
        public enumErrorCodes Refresh()
        {
            Control.FromHandle(_window)?.Invalidate(_bounds);
            return enumErrorCodes.AUDIOEDITOR_ERROR_OK;
        }

        /// <summary>A new sound (or none): no selection, the whole sound in view.</summary>
        internal void Reset()
        {
            _selectionAvailable = false;
            _selectionBegin = _selectionEnd = 0;
            _rangeBegin = 0;
            _rangeEnd = _editor.GetSoundDuration();
        }

        private void ShowRange(int beginPosInMs, int endPosInMs)
        {
            _rangeBegin = beginPosInMs;
            _rangeEnd = endPosInMs;
            _editor.RaiseDisplayRangeChange(beginPosInMs, endPosInMs);
        }

        private sealed class VerticalLine
        {
            public int Position;
            public Color Color;
            public enumWaveformLineModes Mode;
            public short Width;
            public bool Visible;
        }
    }
}
