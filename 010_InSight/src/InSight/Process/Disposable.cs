/*
 * Implements the dispose pattern as a base class. Dispose runs the managed hook and then the
 * unmanaged hook, once. The finalizer runs only the unmanaged hook. Subclasses supply both hooks.
 */
using System;

namespace InSight.Process;

/// <summary>
///     Snippet to implement Disposable class according to convention
///     Source: https://docs.microsoft.com/en-us/dotnet/standard/garbage-collection/implementing-dispose#dispose-pattern-for-a-base-class
/// </summary>
public abstract class Disposable : IDisposable
{
    private bool _disposed;

    public void Dispose()
    {
        try
        {
            Dispose(true);
        }
        finally
        {
            GC.SuppressFinalize(this);
        }
    }

    private void Dispose(bool disposing)
    {
        if (_disposed)
        {
            return;
        }

        if (disposing)
        {
            // Dispose managed resources.
            DisposeManagedResources();
        }

        // Dispose unmanaged resources.
        DisposeUnmanagedResources();
        // This is set only after both hooks return, so if a hook throws, a later Dispose call runs
        // the hooks again.
        _disposed = true;
    }

    ~Disposable()
    {
        Dispose(false);
    }

    protected abstract void DisposeManagedResources();
    protected abstract void DisposeUnmanagedResources();
}
