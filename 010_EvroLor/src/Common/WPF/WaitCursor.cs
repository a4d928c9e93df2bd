using System;
using System.Windows.Input;

namespace Evrolor.Common.WPF
{
    /// <summary>
    /// Shows the wait cursor over the application until disposed, then restores the cursor that
    /// was set before.
    /// </summary>
    public class WaitCursor : IDisposable
    {
        private readonly Cursor _previous;

        public WaitCursor()
        {
            _previous = Mouse.OverrideCursor;
            Mouse.OverrideCursor = Cursors.Wait;
        }

        public void Dispose()
        {
            Mouse.OverrideCursor = _previous;
        }
    }
}
