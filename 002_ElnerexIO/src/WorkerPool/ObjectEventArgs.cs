using System;

namespace Elnerex.IO.WorkerPool.Utilities
{
    /// <summary>
    /// Event data that carries one value of any type.
    /// </summary>
    public class ObjectEventArgs : EventArgs
    {
        public ObjectEventArgs(object value)
        {
            Value = value;
        }

        public object Value { get; }
    }
}
