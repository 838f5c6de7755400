/*
 * Passes progress from Aspose.Pdf save callbacks into a stored percentage, and turns a cancel flag
 * into an OperationCanceledException thrown from inside the callback. CustomProgressHandler
 * returns a delegate bound to Callback, and SetEvent supplies an optional event that is signaled
 * before that throw. Dispose(true) releases the timer and clears the callback and data fields.
 */
using System;
using System.Threading;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;

internal partial class ConvertProgressHandler : IDisposable
{
    private unsafe void* _data;
    private double _adjust;
    private bool _is_disposed;
    private bool _is_canceled;
    private int _value;
    private ManualResetEventSlim _finish_event;
    private System.Timers.Timer _timer;

    private void Callback(Aspose.Pdf.UnifiedSaveOptions.ProgressEventHandlerInfo ev)
    {
        if (this._is_canceled)
        {
            ManualResetEventSlim finishEvent = this._finish_event;
            if (finishEvent != null)
            {
                finishEvent.Set();
            }
            // Signaling first releases any thread waiting on the finish event, even though the
            // exception ends this save.
            throw new OperationCanceledException("user canceled");
        }
        if (ev.EventType == Aspose.Pdf.ProgressEventType.TotalProgress)
        {
            // Scales total progress, divided by _adjust; for example _adjust 2, Value 50, MaxValue
            // 100 gives 100/2*50/100 = 25.
            this.Set((int) Module1.round(100d / this._adjust * ev.Value / ev.MaxValue));
        }
    }

    private void Dispo()
    {
        if (!this._is_disposed)
        {
            System.Timers.Timer timer = this._timer;
            if (timer != null)
            {
                timer.Dispose();
                this._timer = null;
            }
            this.DisposeNet();
            // The flag is set after cleanup, so a second call does nothing.
            this._is_disposed = true;
        }
    }

    private unsafe void DisposeNet()
    {
        this._callback = 0;
        this._callbackEx = 0;
        this._data = null;
    }

    internal void Set(int value)
    {
        if (this._is_canceled)
        {
            throw new OperationCanceledException("user canceled");
        }
        this._value = value;
    }

    internal void SetEvent(ManualResetEventSlim finish_event)
    {
        this._finish_event = finish_event;
    }

    internal Aspose.Pdf.UnifiedSaveOptions.ConversionProgressEventHandler CustomProgressHandler()
    {
        return new Aspose.Pdf.UnifiedSaveOptions.ConversionProgressEventHandler(this.Callback);
    }

    [HandleProcessCorruptedStateExceptions]
    protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
    {
        if (disposing)
        {
            this.Dispo();
        }
        else
        {
            // This path leaves the timer alone and only clears fields.
            this.DisposeNet();
        }
    }

    public void Dispose()
    {
        this.Dispose(true);
        GC.SuppressFinalize(this);
    }
}
