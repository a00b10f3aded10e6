using System;
using System.IO;
using System.Runtime.CompilerServices;
namespace Elnerex.IO.Hash
{
    /// <summary>
    /// An implementation of IHashProvider that uses unsafe code to create a Jenkins hash.
    /// </summary>
    public class OneAtATimeHashUnsafe : IHashProvider, IDisposable
    {
        /// <summary>
        /// Decides whether a stream is hashed in place or first copied into a byte array.
        /// </summary>
        private StreamTreatment _treatment;

        /// <summary>
        /// Stored by every constructor but not read by any shown member; the output is always four
        /// bytes.
        /// </summary>
        bool _32bits;

        /// <summary>
        /// Initializes a new instance of class <see cref="OneAtATimeHashUnsafe"/>.
        /// </summary>
        public OneAtATimeHashUnsafe()
            : this(StreamTreatment.Leave)
        {
        }

        /// <summary>
        /// Initializes a new instance of class <see cref="OneAtATimeHashUnsafe"/>.
        /// </summary>
        /// <param name="do32bits"></param>
        public OneAtATimeHashUnsafe(bool do32bits)
            : this(StreamTreatment.Leave, do32bits)
        {
        }

        /// <summary>
        /// Initializes a new instance of class <see cref="OneAtATimeHashUnsafe"/>.
        /// </summary>
        /// <param name="treatment"></param>
        public OneAtATimeHashUnsafe(StreamTreatment treatment)
            : this(treatment, false)
        {
        }

        /// <summary>
        /// Initializes a new instance of class <see cref="OneAtATimeHashUnsafe"/>.
        /// </summary>
        /// <param name="treatment"></param>
        /// <param name="do32bits"></param>
        public OneAtATimeHashUnsafe(StreamTreatment treatment, bool do32bits)
        {
            _treatment = treatment;
            _32bits = do32bits;
        }

        /// <summary>
        /// Returns a hash based on a given input byte array.
        /// </summary>
        /// <param name="key">input data</param>
        /// <returns>hash</returns>
        public byte[] ComputeHash(byte[] key)
        {
            return ComputeHash_(key);
        }

        /// <summary>
        /// Returns a hash based on the stream that is specified as a parameter.
        /// </summary>
        /// <param name="stream">input data</param>
        /// <returns>hash</returns>
        /// <remarks>When <see cref="StreamTreatment.Copy"/> is selected, you need at least twice the memory of the size of the stream.</remarks>
        public byte[] ComputeHash(Stream stream)
        {
            if (_treatment == StreamTreatment.Leave)
            {
                return ComputeHash_(stream);
            }
            // Hashes only the bytes from the current position to the end, so the caller's position
            // matters; a non-seekable stream fails on Length.
            var data = new byte[stream.Length - stream.Position];
            // A single Read call may return fewer bytes than requested, leaving the tail of the
            // buffer as zeros that are still hashed.
            stream.Read(data, 0, data.Length);
            return ComputeHash_(data);
        }

        private unsafe byte[] ComputeHash_(byte[] key)
        {
            uint result;

            // Pinning keeps the array from moving while Hash reads it through a raw pointer; an
            // empty array pins to a null pointer, which is never dereferenced because len is 0.
            fixed (byte* pData = key)
            {
                // The same seed is used on both paths, so a byte array and a stream holding the
                // same bytes give the same hash.
                Hash(pData, (uint)key.Length, 0xdeadbeef, &result);
            }

            // The four bytes follow the machine's endianness, so the byte order of the result is
            // platform-dependent.
            return BitConverter.GetBytes(result);
        }

        private unsafe byte[] ComputeHash_(Stream stream)
        {
            uint result;

            // Reads the stream forward from its current position and leaves it at the end.
            Hash(stream, (uint)(stream.Length - stream.Position), 0xdeadbeef, &result);

            return BitConverter.GetBytes(result);
        }

        /// <summary>
        /// Each step feeds the other two words back into one, so every input bit spreads into all
        /// three words before the next block is added.
        /// </summary>
        private static unsafe void Mix(uint* a, uint* b, uint* c)
        {
            *a -= *b; *a -= *c; *a ^= *c >> 13;
            *b -= *c; *b -= *a; *b ^= *a << 8;
            *c -= *a; *c -= *b; *c ^= *b >> 13;

            *a -= *b; *a -= *c; *a ^= *c >> 12;
            *b -= *c; *b -= *a; *b ^= *a << 16;
            *c -= *a; *c -= *b; *c ^= *b >> 5;

            *a -= *b; *a -= *c; *a ^= *c >> 3;
            *b -= *c; *b -= *a; *b ^= *a << 10;
            *c -= *a; *c -= *b; *c ^= *b >> 15;
        }

        /*
        * hash() -- hash a variable-length key into a 32-bit value
        *  k       : the key (the unaligned variable-length array of bytes)
        *  len     : the length of the key, counting by bytes
        *  initval : can be any 4-byte value
        * Returns a 32-bit value.  Every bit of the key affects every bit of
        * the return value.  Two keys differing by one or two bits will have
        * totally different hash values.
        * 
        * The best hash table sizes are powers of 2.  There is no need to do
        * mod a prime (mod is sooo slow!).  If you need less than 32 bits,
        * use a bitmask.  For example, if you need only 10 bits, do
        *   h = (h & hashmask(10));
        * In which case, the hash table should have hashsize(10) elements.
        * 
        * If you are hashing n strings (ub1 **)k, do it like this:
        *   for (i=0, h=0; i<n; ++i) h = hash( k[i], len[i], h);
        * 
        * Use for hash table lookup, or anything where one collision in 2^^32 is
        * acceptable.  Do NOT use for cryptographic purposes.
        */
        private static unsafe void Hash(Stream stream, uint length, uint initval, uint* result)
        {
            // Must produce exactly the same result as the pointer overload, so any change to the
            // mixing has to be made in both.
            uint a, b, c;
            uint len = length;

            a = b = 0x9e3779b9; /* the golden ratio; an arbitrary value */
            c = initval;         /* the previous hash value */

            /*------------------------------------------------- handle most of the key */
            while (len >= 12)
            {
                // Operands are evaluated left to right, so the four ReadByte calls give a
                // little-endian word; past the end ReadByte returns -1, which changes the sum.
                a += (uint)(stream.ReadByte() + (stream.ReadByte() << 8) + (stream.ReadByte() << 16) + (stream.ReadByte() << 24));
                b += (uint)(stream.ReadByte() + (stream.ReadByte() << 8) + (stream.ReadByte() << 16) + (stream.ReadByte() << 24));
                c += (uint)(stream.ReadByte() + (stream.ReadByte() << 8) + (stream.ReadByte() << 16) + (stream.ReadByte() << 24));
                Mix(&a, &b, &c);
                len -= 12;
            }
            /*------------------------------------------- handle the last 11 bytes */
            c += length;
            var data = new byte[len];
            // A short Read leaves zeros in the tail buffer, and those zeros are hashed as data.
            stream.Read(data, 0, (int)len);
            fixed (byte* k = data)
            {
                // goto case emulates C fall-through, so a tail of len bytes adds every byte from
                // k[len-1] down to k[0].
                switch (len)              /* all the case statements fall through */
                {
                    case 11: c += (uint)(k[10] << 24); goto case 10;
                    case 10: c += (uint)(k[9] << 16); goto case 9;
                    case 9: c += (uint)(k[8] << 8); goto case 8;
                    /* the first byte of c is reserved for the length */
                    case 8: b += (uint)(k[7] << 24); goto case 7;
                    case 7: b += (uint)(k[6] << 16); goto case 6;
                    case 6: b += (uint)(k[5] << 8); goto case 5;
                    case 5: b += k[4]; goto case 4;
                    case 4: a += (uint)(k[3] << 24); goto case 3;
                    case 3: a += (uint)(k[2] << 16); goto case 2;
                    case 2: a += (uint)(k[1] << 8); goto case 1;
                    case 1: a += k[0]; break;
                }
            }
            // The final Mix runs even for an empty key, so an empty input still yields a mixed
            // value rather than the raw seed.
            Mix(&a, &b, &c);
            /*-------------------------------------------- report the result */
            *result = c;
        }

        private static unsafe void Hash(byte* key, uint length, uint initval, uint* result)
        {
            uint a, b, c, len;
            var k = key;
            len = length;

            a = b = 0x9e3779b9;  /* the golden ratio; an arbitrary value */
            c = initval;         /* the previous hash value */

            /*------------------------------------------------ handle most of the key */
            while (len >= 12)
            {
                // Bytes are assembled little-endian whatever the platform, e.g. bytes 01 02 03 04
                // give 0x04030201.
                a += *(k + 0) + ((uint)*(k + 1) << 8) + ((uint)*(k + 2) << 16) + ((uint)*(k + 3) << 24);
                b += *(k + 4) + ((uint)*(k + 5) << 8) + ((uint)*(k + 6) << 16) + ((uint)*(k + 7) << 24);
                c += *(k + 8) + ((uint)*(k + 9) << 8) + ((uint)*(k + 10) << 16) + ((uint)*(k + 11) << 24);
                Mix(&a, &b, &c);
                // Each pass consumes exactly 12 bytes, so the loop leaves 0 to 11 bytes for the
                // switch below.
                k += 12; len -= 12;
            }

            /*------------------------------------------- handle the last 11 bytes */
            c += length;
            // A length of 0 matches no case, so only the length and the final Mix affect the
            // result.
            switch (len)              /* all the case statements fall through */
            {
                case 11: c += (uint)(*(k + 10) << 24); goto case 10;
                case 10: c += (uint)(*(k + 9) << 16); goto case 9;
                case 9: c += (uint)(*(k + 8) << 8); goto case 8;
                /* the first byte of c is reserved for the length */
                case 8: b += (uint)(*(k + 7) << 24); goto case 7;
                case 7: b += (uint)(*(k + 6) << 16); goto case 6;
                case 6: b += (uint)(*(k + 5) << 8); goto case 5;
                case 5: b += *(k + 4); goto case 4;
                case 4: a += (uint)(*(k + 3) << 24); goto case 3;
                case 3: a += (uint)(*(k + 2) << 16); goto case 2;
                case 2: a += (uint)(*(k + 1) << 8); goto case 1;
                case 1: a += *k; break;
            }
            Mix(&a, &b, &c);
            /*-------------------------------------------- report the result */
            *result = c;
        }

        /// <summary>
        /// Holds no resources; the method exists only to satisfy IDisposable.
        /// </summary>
        public void Dispose()
        { }
    }
}
