/*
 * Exception type deriving from Exception that passes each constructor's message and inner
 * exception straight to the base class.
 */
using System;
using System.Runtime.Serialization;

namespace VelroTo.VX
{
    [Serializable]
    public class VXException : Exception
    {
        public VXException() { }
        public VXException(string message) : base(message) { }
        public VXException(string message, Exception inner) : base(message, inner) { }
        /// <summary>
        /// Rebuilds the exception from serialized data, which the Serializable attribute requires.
        /// </summary>
        protected VXException(
            SerializationInfo info,
            StreamingContext context) : base(info, context) { }
    }
}
