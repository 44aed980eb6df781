using System;
using System.Runtime.InteropServices;
using System.Collections.Generic;

namespace Utility.Windows
{
    /// <summary>
    /// Create an invisible window to watch windows messages
    /// </summary>
    public class CustomWindow : IDisposable
    {
        /// <summary>
        /// Passing this handle as the parent makes the window message-only: it is never shown and
        /// receives no broadcast messages.
        /// </summary>
        public static readonly IntPtr HWND_MESSAGE = new IntPtr(-3);
        private static Dictionary<UInt32, string> _commandMap = new Dictionary<uint, string>()
        {
            {0x0001,"WM_CREATE"},
            {0x000C, "WM_SETTEXT"},
            {0x0024, "WM_GETMINMAXINFO"},
            {0x0081, "WM_NCCREATE"},
            {0x0083, "WM_NCCALCSIZE"}
        };

        /// <summary>
        /// RegisterClassW fails with this code when another instance already registered the same
        /// class name; that case is treated as success so several windows can share one class.
        /// </summary>
        const int ERROR_CLASS_ALREADY_EXISTS = 1410;

        private bool isDisposed;
        private IntPtr _hwnd;
        private string _shortClsName;
        private string _clsName;
        private Action<string> _wndProcOverride = null;
        /// <summary>
        /// Held in a field so the delegate stays reachable for as long as this window may receive
        /// messages through the shared window procedure.
        /// </summary>
        private WndProc m_wnd_proc_delegate;
        /// <summary>
        /// Registered for the class and held in a static field so every window sharing the class
        /// name routes its messages to its own instance.
        /// </summary>
        private static readonly WndProc s_wnd_proc_delegate = SharedWndProc;
        private static readonly Dictionary<IntPtr, CustomWindow> s_windows = new Dictionary<IntPtr, CustomWindow>();
        [ThreadStatic]
        private static CustomWindow s_creating;
        private static bool DEBUG = false;
        /// <summary>
        /// A delegate used by CustomWndProc
        /// </summary>
        /// <param name="hWnd"></param>
        /// <param name="msg"></param>
        /// <param name="wParam"></param>
        /// <param name="lParam"></param>
        /// <returns></returns>
        private delegate IntPtr WndProc(IntPtr hWnd, UInt32 msg, IntPtr wParam, IntPtr lParam);

        #region DLLImports
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        private struct WNDCLASS
        {
            public UInt32 style;
            public IntPtr lpfnWndProc;
            public Int32 cbClsExtra;
            public Int32 cbWndExtra;
            public IntPtr hInstance;
            public IntPtr hIcon;
            public IntPtr hCursor;
            public IntPtr hbrBackground;
            [MarshalAs(UnmanagedType.LPWStr)]
            public string lpszMenuName;
            [MarshalAs(UnmanagedType.LPWStr)]
            public string lpszClassName;
        };

        [DllImport("user32.dll", SetLastError = true)]
        static extern UInt16 RegisterClassW([In] ref WNDCLASS lpWndClass);

        [DllImport("user32.dll", SetLastError = true)]
        static extern IntPtr CreateWindowExW(
           UInt32 dwExStyle,
           [MarshalAs(UnmanagedType.LPWStr)]
           string lpClassName,
           [MarshalAs(UnmanagedType.LPWStr)]
           string lpWindowName,
           UInt32 dwStyle,
           Int32 x,
           Int32 y,
           Int32 nWidth,
           Int32 nHeight,
           IntPtr hWndParent,
           IntPtr hMenu,
           IntPtr hInstance,
           IntPtr lpParam
        );

        [DllImport("user32.dll", SetLastError = true)]
        static extern IntPtr DefWindowProcW(IntPtr hWnd, UInt32 msg, IntPtr wParam, IntPtr lParam);

        [DllImport("user32.dll", SetLastError = true)]
        static extern Boolean DestroyWindow(IntPtr hWnd);
        #endregion
        #region IDisposable Interface
        /// <summary>
        /// Returns the window handle to the custom window
        /// </summary>
        public IntPtr HWND { get { return _hwnd; } }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Runs only once; later calls return early. There is no finalizer, so the window is
        /// destroyed only when Dispose is called.
        /// </summary>
        private void Dispose(bool disposing)
        {
            if (isDisposed)
                return;
            
            // delete all unmanaged handles
            if (_hwnd != IntPtr.Zero)
            {
                // Zeroing the handle afterwards keeps HWND from returning a destroyed window.
                DestroyWindow(_hwnd);
                lock (s_windows)
                    s_windows.Remove(_hwnd);
                _hwnd = IntPtr.Zero;
            }

            isDisposed = true;
        }
        #endregion
        
        /// <summary>
        /// Naming our class is required to register the message handler
        /// </summary>
        /// <param name="class_name"></param>
        /// <param name="wndProcMessage"> A string</param>
        public CustomWindow(string class_name, Action<string> wndProcMessage)
        {
            // Null or empty names are rejected because RegisterClassW needs a class name.
            if (String.IsNullOrEmpty(class_name))
                throw new ArgumentNullException("class_name");

            this._clsName = class_name;
            // For example "MyWatcher" is kept as "MyWat"; names of five characters or fewer are
            // kept whole.
            _shortClsName = class_name.Length > 5 ? class_name.Substring(0, 5) : class_name;
            _wndProcOverride = wndProcMessage;
            // The delegate is stored in a field; the shared window procedure routes this window's
            // messages to it.
            m_wnd_proc_delegate = CustomWndProc;

            // Create WNDCLASS
            WNDCLASS wind_class = new WNDCLASS();
            wind_class.lpszClassName = class_name;
            wind_class.lpfnWndProc = Marshal.GetFunctionPointerForDelegate(s_wnd_proc_delegate);
            UInt16 class_atom = RegisterClassW(ref wind_class);

            // Read straight after the call, before any other interop call can overwrite the last
            // error.
            int last_error = Marshal.GetLastWin32Error();
            if (class_atom == 0 && last_error != ERROR_CLASS_ALREADY_EXISTS)
            {
                throw new System.Exception("Could not register window class");
            }

            // Create window
            s_creating = this;
            _hwnd = CreateWindowExW(
                0,
                class_name,
                String.Empty,
                0,
                0, 0, 0, 0,
                HWND_MESSAGE,
                IntPtr.Zero,
                IntPtr.Zero,
                IntPtr.Zero
                );
            s_creating = null;

        }
        
        /// <summary>
        /// Callback to override the message handling of a specifc command
        /// </summary>
        /// <param name="hWnd"></param>
        /// <param name="msg"></param>
        /// <param name="wParam"></param>
        /// <param name="lParam"></param>
        /// <returns></returns>
        private IntPtr CustomWndProc(IntPtr hWnd, UInt32 msg, IntPtr wParam, IntPtr lParam)
        {
            // With DEBUG false this block never runs; when it does, cmdName stays null for
            // messages not in the map.
            if (DEBUG)
            {
                string cmdName = "";

                _commandMap.TryGetValue(msg, out cmdName);
            }

            // Every message is handed to the callback, with lParam read as a string only for
            // WM_SETTEXT and null otherwise, and is then still passed to the default handler.
            _wndProcOverride?.Invoke(msg == 0x000C ? Marshal.PtrToStringAuto(lParam) : null);
            return DefWindowProcW(hWnd, msg, wParam, lParam);
        }

        
        /// <summary>
        /// Callback to handle all messages for a given WNDPROC
        /// </summary>
        /// <param name="hWnd"></param>
        /// <param name="msg"></param>
        /// <param name="wParam"></param>
        /// <param name="lParam"></param>
        /// <returns></returns>
        private static IntPtr DefaultWndProc(IntPtr hWnd, UInt32 msg, IntPtr wParam, IntPtr lParam)
        {
            return DefWindowProcW(hWnd, msg, wParam, lParam);
        }

        private static IntPtr SharedWndProc(IntPtr hWnd, UInt32 msg, IntPtr wParam, IntPtr lParam)
        {
            CustomWindow window;
            lock (s_windows)
            {
                if (!s_windows.TryGetValue(hWnd, out window) && s_creating != null)
                {
                    window = s_creating;
                    s_windows[hWnd] = window;
                }
            }
            return window != null
                ? window.m_wnd_proc_delegate(hWnd, msg, wParam, lParam)
                : DefWindowProcW(hWnd, msg, wParam, lParam);
        }
    }
}
