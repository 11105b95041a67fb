namespace Core.Model
{
    /// <summary>
    /// EventArg class is a generic argument out that allows a single argument to be
    /// passed out when an event is called. This class is used by the brabevex model
    /// extensively to open registration to a variety of events within the model
    /// without sharing the internal calls between classes.
    /// </summary>
    /// <typeparam name="T"></typeparam>
    public class EventArgs<T> : System.EventArgs
    {
        /// <summary>
        /// This carries one value of any type, so events need no dedicated EventArgs class.
        /// </summary>
        public T Parameter { get; set; }

        public EventArgs(T input)
        {
            this.Parameter = input;
        }
    }
}
