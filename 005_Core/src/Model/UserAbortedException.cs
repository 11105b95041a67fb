/*
 * Exception with no message or extra data; handlers recognise it by its type alone.
 */
using System;

namespace Core.Model
{
    public class UserAbortedException : Exception
    {
        public UserAbortedException()
        {
        }
    }
}
