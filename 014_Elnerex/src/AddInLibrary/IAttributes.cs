using System;

namespace Elnerex.AddInLibrary
{
    /// <summary>
    /// The custom attributes of one namespace on a map; names not set read as null.
    /// </summary>
    public interface IAttributes : IDisposable
    {
        string GetValue(string name);
        bool SetValue(string name, string value);
        bool Delete(string name);
    }
}
