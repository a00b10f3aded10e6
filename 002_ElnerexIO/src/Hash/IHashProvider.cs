using System.IO;

namespace Elnerex.IO.Hash
{
    /// <summary>
    /// How a hash provider reads a stream: Leave hashes it in place as it is read; Copy first
    /// reads the rest of the stream into memory and hashes that copy.
    /// </summary>
    public enum StreamTreatment
    {
        Leave,
        Copy,
    }

    /// <summary>
    /// Computes a hash over bytes or over a stream from its current position; both give the same
    /// result for the same bytes.
    /// </summary>
    public interface IHashProvider
    {
        byte[] ComputeHash(byte[] key);

        byte[] ComputeHash(Stream stream);
    }
}
