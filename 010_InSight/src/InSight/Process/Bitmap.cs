using System;
using System.Buffers;
using System.Runtime.InteropServices;
using P1.ImageSdk;
using Rect = P1.ImageSdk.Rect;
namespace InSight.Process;
/// <summary>
///     Wrapper for SDK&apos; bitmap class that allows to extract the memory
///     from the bitmap and allow direct access to the underlying bits.
///     The memory blocks from the bitmap is extracted on construction
///     so the memory will remain valid even if the bitmap is disposed.
///     The constructor on the other hand may fail because of the memory layout
///     from the bitmap.
/// </summary>
internal class Bitmap : Disposable
{
    /// <summary>
    /// Kept so the SDK bitmap, which owns the memory behind the span, lives as long as this wrapper
    /// and is disposed with it.
    /// </summary>
    private readonly IBitmapImage _bitmapImage;
    private readonly ReadOnlyMemory<byte> _bitmapMemory;
    private readonly IIntPtrProvidable _bitmapMemoryHandle;

    public unsafe Bitmap(IBitmapImage bitmapImage)
    {
        _bitmapImage = bitmapImage;
        var byteSize = _bitmapImage.ByteSize;
        // Memory<T> and Span<T> lengths are int, so a bitmap over int.MaxValue bytes cannot be
        // exposed as one span.
        if (byteSize > int.MaxValue)
        {
            throw new InsufficientMemoryException($"Can't handle a bitmap larger than 2G. Byte size is {byteSize}");
        }
        // The handle is disposed only in DisposeUnmanagedResources; Data reads through its
        // pointer, so Data must not be used after Dispose.
        _bitmapMemoryHandle = bitmapImage.GetIntPtr();

        _bitmapMemory = new UnmanagedMemoryManager<byte>((byte*)_bitmapMemoryHandle.Ptr.ToPointer(), (int)byteSize).Memory;

        // SourceCrop is copied once into a new Rect, so later reads do not go back to the SDK
        // image.
        var cropRect = _bitmapImage.SourceCrop;
        SourceCrop = new Rect { X = cropRect.X, Y = cropRect.Y, Width = cropRect.Width, Height = cropRect.Height };
    }

    public BitmapFormat Format => _bitmapImage.Format;
    public int Width => _bitmapImage.Width;
    public int Height => _bitmapImage.Height;
    public Rect SourceCrop { get; }
    public int Stride => _bitmapImage.Stride;
    /// <summary>
    /// Each call builds a span over the unmanaged pointer; the span does not keep the memory alive.
    /// </summary>
    public ReadOnlySpan<byte> Data => _bitmapMemory.Span;

    protected override void DisposeManagedResources()
    {
        _bitmapImage?.Dispose();
    }

    protected override void DisposeUnmanagedResources()
    {
        _bitmapMemoryHandle?.Dispose();
    }

    /// <summary>
    /// Wraps a raw pointer as Memory&lt;T&gt;. It owns nothing: Unpin and Dispose do nothing, and
    /// freeing the memory is the caller's job.
    /// </summary>
    private sealed class UnmanagedMemoryManager<T> : MemoryManager<T> where T : unmanaged
    {
        private readonly unsafe T* _pointer;
        private readonly int _length;

        public UnmanagedMemoryManager(Span<T> span)
        {
            unsafe
            {
                // The pointer is kept after the fixed block ends, so it stays valid only while the
                // span's memory does not move, as with native or already pinned memory.
                fixed (T* ptr = &MemoryMarshal.GetReference(span))
                {
                    _pointer = ptr;
                    _length = span.Length;
                }
            }
        }

        public unsafe UnmanagedMemoryManager(T* pointer, int length)
        {
            if (length < 0)
                throw new ArgumentOutOfRangeException(nameof(length));

            _pointer = pointer;
            _length = length;
        }

        public unsafe UnmanagedMemoryManager(IntPtr pointer, int length) : this((T*)pointer.ToPointer(), length)
        {
        }

        public override unsafe Span<T> GetSpan() => new(_pointer, _length);

        /// <summary>
        /// Pinning is a no-op beyond pointer arithmetic, because unmanaged memory never moves; an
        /// index equal to the length is rejected even when the length is zero.
        /// </summary>
        public override unsafe MemoryHandle Pin(int elementIndex = 0)
        {
            if (elementIndex < 0 || elementIndex >= _length)
                throw new ArgumentOutOfRangeException(nameof(elementIndex));

            return new MemoryHandle(_pointer + elementIndex);
        }

        public override void Unpin()
        {
        }

        protected override void Dispose(bool disposing)
        {
        }
    }
}
