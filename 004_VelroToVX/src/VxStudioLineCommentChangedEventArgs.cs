/*
 * Event data carrying a line number and that line's comment text, both set once by the constructor
 * and read-only to other code.
 */
using System;

namespace VelroTo.VX
{
    public class VxStudioLineCommentChangedEventArgs : EventArgs
    {
        public VxStudioLineCommentChangedEventArgs(Int32 lineNumber, String comment)
        {
            LineNumber = lineNumber;
            Comment = comment;
        }

        public Int32 LineNumber { get; private set; }
        public String Comment { get; private set; }
    }
}
