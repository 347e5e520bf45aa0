/*
 * Wraps a raw window handle as an IWin32Window so that it can be passed where WinForms expects a
 * window owner.
 */
using System;
using System.Windows.Forms;

namespace Qualevia.Common.WinForm
{

    internal class Win32Window : IWin32Window
    {
        private IntPtr mHandle;
        public IntPtr Handle
        {
            get
            {
                return mHandle;
            }
        }
    }

}
