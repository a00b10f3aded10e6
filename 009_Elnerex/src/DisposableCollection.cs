using System;
using System.Collections.Generic;

namespace Elnerex
{
    /// <summary>
    /// A list that disposes its items when it is disposed.
    /// </summary>
    internal class DisposableCollection<T> : List<T>, IDisposable where T : IDisposable
    {
        internal DisposableCollection(IEnumerable<T> items)
            : base(items)
        {
        }

        public void Dispose()
        {
            ForEach(item => item?.Dispose());
            Clear();
        }
    }
}
