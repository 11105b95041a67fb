/*
 * Event data wrapping a list of per-line state-change arguments, so one event can carry changes
 * for several lines.
 */
using System;
using System.Collections.Generic;

namespace VelroTo.VX
{
    public class VxStudioLineEventEventArgs : EventArgs
    {
        public VxStudioLineEventEventArgs(List<VxStudioLineStateChangedEventArgs> lineList)
        {
            // The caller's list reference is stored, so later changes to that list show through.
            LineList = lineList;
        }

        public List<VxStudioLineStateChangedEventArgs> LineList { get; private set; }
    }
}
