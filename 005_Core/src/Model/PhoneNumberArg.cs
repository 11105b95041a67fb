/*
 * Event payload pairing a phone number with the line position it belongs to.
 */
using System;

namespace Core.Model
{
    public class PhoneNumberArg : System.EventArgs
    {
        public String Number { get; set; }

        public int LinePosition { get; set; }

        public PhoneNumberArg(String number, int linePosition)
        {
            Number = number;
            LinePosition = linePosition;
        }
    }
}
