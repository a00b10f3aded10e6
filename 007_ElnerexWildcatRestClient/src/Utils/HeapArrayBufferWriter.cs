using System;
using System.Buffers;
using System.Diagnostics;

namespace Elnerex.Wildcat.RestClient.Utils
{
  /// <summary>
  /// Unlike an ArrayPool-based writer, storage is a plain heap array that grows by resizing and is
  /// never returned to a pool.
  /// </summary>
  public class HeapArrayBufferWriter<T> : IBufferWriter<T>
  {
    public HeapArrayBufferWriter()
    {
      // Starts empty; the first GetMemory or GetSpan allocates at least 256 items.
      m_buffer = Array.Empty<T>();
      m_index = 0;
    }

    public HeapArrayBufferWriter(int initialCapacity)
    {
      // Zero is rejected here; use the parameterless constructor for an initially empty buffer.
      if (initialCapacity <= 0)
        throw new ArgumentException(nameof(initialCapacity), nameof(initialCapacity));

      m_buffer = new T[initialCapacity];
      m_index = 0;
    }

    /// <summary>Returns a <see cref="System.ReadOnlyMemory"/> containing the data written to the buffer writer.</summary>
    /// <returns><see cref="System.ReadOnlyMemory"/> containing the data that has been written.</returns>
    public ReadOnlyMemory<T> WrittenMemory => m_buffer.AsMemory(0, m_index);

    /// <summary>Returns a <see cref="System.ReadOnlySpan"/> containing the data written to the buffer writer.</summary>
    /// <returns><see cref="System.ReadOnlySpan"/> containing the data that has been written.</returns>
    public ReadOnlySpan<T> WrittenSpan => m_buffer.AsSpan(0, m_index);

    /// <summary>Returns the amount of data written to the buffer writer.</summary>
    /// <returns>The amount of data written.</returns>
    public int WrittenCount => m_index;

    /// <summary>Returns the total amount of space within the buffer writer.</summary>
    /// <returns>The total amount of space.</returns>
    public int Capacity => m_buffer.Length;

    /// <summary>Returns the amount of space available for writing.</summary>
    /// <returns>The amount of space available.</returns>
    public int FreeCapacity => m_buffer.Length - m_index;

    /// <summary>Resets the buffer writer.</summary>
    public void Clear()
    {
      // Clearing the written range drops references so reference-type items can be collected;
      // capacity is kept.
      m_buffer.AsSpan(0, m_index).Clear();
      m_index = 0;
    }

    /// <summary>Returns a <see cref="Memory"/> to write to that is at least the requested size (specified by sizeHint).</summary>
    /// <param name="sizeHint">The minimum length of the returned Memory. If 0, a non-empty buffer is returned.</param>
    /// <returns>A Memory of at least the size sizeHint. If sizeHint is 0, returns a non-empty buffer.</returns>
    public Memory<T> GetMemory(int sizeHint = 0)
    {
      CheckAndResizeBuffer(sizeHint);
      return m_buffer.AsMemory(m_index);
    }

    /// <summary>Returns a <see cref="Span"/> to write to that is at least the requested size (specified by sizeHint).</summary>
    /// <param name="sizeHint">The minimum length of the returned Span. If 0, a non-empty buffer is returned.</param>
    /// <returns>A Span of at least the size sizeHint. If sizeHint is 0, returns a non-empty buffer.</returns>
    public Span<T> GetSpan(int sizeHint = 0)
    {
      CheckAndResizeBuffer(sizeHint);
      return m_buffer.AsSpan(m_index);
    }

    /// <summary>Notifies the buffer writer that count data items were written.</summary>
    /// <param name="count">The amount of data written to the writer.</param>
    /// <exception cref="System.ArgumentException">Thrown if count is negative.</exception>
    /// <exception cref="System.InvalidOperationException">Thrown if count goes beyond the remaining available space.</exception>
    public void Advance(int count)
    {
      if (count < 0)
        throw new ArgumentException(null, nameof(count));

      Debug.Assert(m_index >= 0, "Buffer index should not be negative");

      // Written as a subtraction so that m_index + count cannot overflow int.
      if (m_index > m_buffer.Length - count)
        throw new InvalidOperationException(string.Format(c_bufferOverflowMessage, m_buffer.Length));

      m_index += count; // advance index
    }

    private void CheckAndResizeBuffer(int sizeHint)
    {
      if (sizeHint < 0)
        throw new ArgumentException(nameof(sizeHint));

      // According to the IBufferWriter<T> spec, a.k.a.
      // "If 0, a non-empty buffer is returned." even if the buffer remaining
      // capacity is greater than 0.
      if (sizeHint == 0)
        sizeHint = 1;

      // Growth happens only when the remaining space is smaller than the request, so an already
      // large enough buffer is reused.
      if (sizeHint <= FreeCapacity)
        return;

      var availableSpace = m_buffer.Length;

      // Grows by at least the current length, doubling capacity: a 256 buffer asked for 10 more
      // becomes 512.
      var growBy = Math.Max(sizeHint, availableSpace);

      // For an empty buffer the growth would be only the hint, so at least 256 items are
      // allocated.
      if (availableSpace == 0)
        growBy = Math.Max(growBy, k_DefaultInitialBufferSize);

      var newSize = availableSpace + growBy;

      // A sum above int.MaxValue wraps negative, and the uint cast turns that into a value above
      // int.MaxValue.
      if ((uint)newSize > int.MaxValue)
      {
        // Attempt to grow to ArrayMaxLength.
        var needed = (uint)(availableSpace - FreeCapacity + sizeHint);

        Debug.Assert(needed > availableSpace);

        if (needed > k_byteArrayMaxLength)
          throw new OutOfMemoryException("Maximum buffer size is exceeded");

        newSize = k_byteArrayMaxLength;
      }

      // Array.Resize copies the written items into the new array, so memory handed out earlier no
      // longer reflects later writes.
      Array.Resize(ref m_buffer, newSize);

      Debug.Assert(m_buffer.Length > m_index);
    }

    // the byte array size limit regardless of OS and CLR bitness is 2147483591, see:
    // http://stackoverflow.com/questions/1087047/c-sharp-what-is-the-maximum-size-of-an-array-you-can-create
    // http://stackoverflow.com/questions/8951837/what-is-float-maxvalue-in-c/8953543#8953543
    // https://github.com/dotnet/coreclr/blob/master/src/vm/ecall.cpp
    // ReSharper disable once InconsistentNaming
    private const int k_byteArrayMaxLength = 0x7FFFFFC7;

    private const int k_DefaultInitialBufferSize = 256;

    // ReSharper disable once InconsistentNaming
    private T[] m_buffer;
    // ReSharper disable once InconsistentNaming
    private int m_index;

    private const string c_bufferOverflowMessage = "Advanced is too far. Buffer length is {0}";
  }
}
