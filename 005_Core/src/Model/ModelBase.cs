/*
 * Gives models a DataChanged event: one raiser passes a DataChangedEventArgs with an origin flag,
 * the other passes EventArgs.Empty, and with no subscribers both do nothing.
 */
using System;

namespace Core.Model
{
    public class  ModelBase
    {
        public event EventHandler DataChanged;

        public virtual void OnDataChanged(DataChangedEventArgs e)
        {
            if (DataChanged != null)
            {
                // Handlers receive this as plain EventArgs and must cast it to read
                // ChangeOriginatedHere.
                DataChanged(this, e); 
            }
        }

        public virtual void OnDataChanged()
        {
            if (DataChanged != null)
            {
                DataChanged(this, System.EventArgs.Empty);
            }
        }
    }

    public class DataChangedEventArgs : System.EventArgs
    {
        public readonly Boolean ChangeOriginatedHere;

        public DataChangedEventArgs(Boolean changeOriginatedHere)
        {
            ChangeOriginatedHere = changeOriginatedHere;
        }
    }
}
