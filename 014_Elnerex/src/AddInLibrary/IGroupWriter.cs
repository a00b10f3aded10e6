using System;
using System.IO;
using Elnerex.AddInLibrary.Data;

namespace Elnerex.AddInLibrary
{
    /// <summary>
    /// Adds markers to a markers group.
    /// </summary>
    public interface IGroupWriter : IDisposable
    {
        /// <summary>
        /// Adds an icon marker with the image read from the stream; null when the host refuses it.
        /// </summary>
        IconMarker AddIconMarker(Stream image, string name);
    }
}
