/*
 * Starts its own Xvfb server, which picks a free display number and reports it on standard output,
 * and drives that display through libX11. Each query opens a fresh connection and closes it in a
 * finally block. TopLevelWindowNames lists the names of the root window's direct children. Click
 * waits for a named top-level window that is viewable, finds a named control anywhere below it,
 * and sends that control's inner window a synthetic left button press and then release. Dispose
 * kills the Xvfb process.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Runtime.InteropServices;

namespace PipeServer.Tests
{
    /// <summary>
    /// A private Xvfb display, so the windows a server process opens can be told apart from those of
    /// other tests, and the names of its top-level windows read through libX11.
    /// </summary>
    public sealed class OwnDisplay : IDisposable
    {
        readonly Process _xvfb;
        public readonly string Name;

        public OwnDisplay()
        {
            // -displayfd 1 makes Xvfb print its display number on standard output once it is
            // ready; -nolisten tcp keeps it off the network.
            var si = new ProcessStartInfo("Xvfb", "-displayfd 1 -screen 0 1280x1024x24 -nolisten tcp")
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
                RedirectStandardError = true
            };
            _xvfb = Process.Start(si);
            _xvfb.ErrorDataReceived += (s, e) => { };
            // Standard error is drained and discarded so Xvfb cannot stall on a full pipe.
            _xvfb.BeginErrorReadLine();
            var line = _xvfb.StandardOutput.ReadLineAsync();
            // Waits up to 20 seconds for the first line; on timeout or an empty line, Dispose
            // kills Xvfb before the throw so no server is left running.
            if (!line.Wait(20000) || string.IsNullOrWhiteSpace(line.Result))
            {
                Dispose();
                throw new Exception("Xvfb did not start.");
            }
            // A reported number such as 99 becomes ":99", the name form XOpenDisplay takes.
            Name = ":" + line.Result.Trim();
        }

        /// <summary>The names of the top-level windows on this display.</summary>
        public List<string> TopLevelWindowNames()
        {
            var names = new List<string>();
            IntPtr dpy = XOpenDisplay(Name);
            // Without a connection the list is empty rather than an exception.
            if (dpy == IntPtr.Zero) return names;
            try
            {
                if (XQueryTree(dpy, XDefaultRootWindow(dpy), out _, out _, out IntPtr children, out uint n) == 0) return names;
                for (int i = 0; i < n; i++)
                {
                    // children is a C array of window ids, each pointer-sized, so entry i sits at
                    // byte i * IntPtr.Size.
                    IntPtr w = Marshal.ReadIntPtr(children, i * IntPtr.Size);
                    if (XFetchName(dpy, w, out IntPtr name) != 0 && name != IntPtr.Zero)
                    {
                        // The name is copied into a managed string before XFree releases it;
                        // windows without a name are skipped.
                        names.Add(Marshal.PtrToStringAnsi(name));
                        XFree(name);
                    }
                }
                if (children != IntPtr.Zero) XFree(children);
            }
            finally { XCloseDisplay(dpy); }
            return names;
        }

        /// <summary>
        /// Clicks the control window with the given name inside the named top-level window, as a
        /// user's left click (button press and release on the control). False when it is not there.
        /// </summary>
        public bool Click(string topLevelName, string controlName)
        {
            IntPtr dpy = XOpenDisplay(Name);
            if (dpy == IntPtr.Zero) return false;
            try
            {
                IntPtr root = XDefaultRootWindow(dpy);
                // Only direct children of the root are searched for the top-level window.
                IntPtr top = FindChild(dpy, root, topLevelName, false);
                // Only once the window is shown (mapped), i.e. after its Load has run.
                var attributes = new byte[136];
                // Returns false until the window exists and reports the IsViewable state, so a
                // caller can retry until the window is shown.
                if (top == IntPtr.Zero || XGetWindowAttributes(dpy, top, attributes) == 0 || BitConverter.ToInt32(attributes, 92) != IsViewable) return false;
                // The control may sit at any depth below the top-level window.
                IntPtr control = FindChild(dpy, top, controlName, true);
                if (control == IntPtr.Zero) return false;
                // A control's named window is its frame; its client area is the child window inside.
                if (XQueryTree(dpy, control, out _, out _, out IntPtr inner, out uint count) != 0 && inner != IntPtr.Zero)
                {
                    // Only the first child window is used, when there is one.
                    if (count > 0) control = Marshal.ReadIntPtr(inner);
                    XFree(inner);
                }
                // Press must go before release, as a real click does.
                foreach (int type in new[] { ButtonPress, ButtonRelease })
                {
                    // XButtonEvent in an XEvent union (24 longs) on a 64-bit X client.
                    var ev = new byte[192];
                    BitConverter.GetBytes(type).CopyTo(ev, 0);
                    BitConverter.GetBytes(1).CopyTo(ev, 16);                              // send_event
                    BitConverter.GetBytes(dpy.ToInt64()).CopyTo(ev, 24);
                    BitConverter.GetBytes(control.ToInt64()).CopyTo(ev, 32);              // window
                    BitConverter.GetBytes(root.ToInt64()).CopyTo(ev, 40);
                    BitConverter.GetBytes(5).CopyTo(ev, 64);                              // x
                    BitConverter.GetBytes(5).CopyTo(ev, 68);                              // y
                    // The release event reports button 1 as held in its state, as it was during
                    // the press.
                    BitConverter.GetBytes(type == ButtonRelease ? Button1Mask : 0).CopyTo(ev, 80);
                    BitConverter.GetBytes(1).CopyTo(ev, 84);                              // button 1
                    BitConverter.GetBytes(1).CopyTo(ev, 88);                              // same_screen
                    // With propagate false the event goes to the control window alone, with the
                    // mask matching the event type.
                    XSendEvent(dpy, control, false, type == ButtonPress ? ButtonPressMask : ButtonReleaseMask, ev);
                    // The flush sends the event to the server before the connection closes in
                    // finally.
                    XFlush(dpy);
                }
                return true;
            }
            finally { XCloseDisplay(dpy); }
        }

        /// <summary>
        /// Depth-first search that checks each child's name before going into its subtree and
        /// returns the first match; the children array is freed in finally even on an early return.
        /// </summary>
        static IntPtr FindChild(IntPtr dpy, IntPtr parent, string name, bool deep)
        {
            if (XQueryTree(dpy, parent, out _, out _, out IntPtr children, out uint n) == 0) return IntPtr.Zero;
            try
            {
                for (int i = 0; i < n; i++)
                {
                    IntPtr w = Marshal.ReadIntPtr(children, i * IntPtr.Size);
                    if (XFetchName(dpy, w, out IntPtr p) != 0 && p != IntPtr.Zero)
                    {
                        bool match = Marshal.PtrToStringAnsi(p) == name;
                        XFree(p);
                        if (match) return w;
                    }
                    IntPtr found = deep ? FindChild(dpy, w, name, true) : IntPtr.Zero;
                    if (found != IntPtr.Zero) return found;
                }
                return IntPtr.Zero;
            }
            finally { if (children != IntPtr.Zero) XFree(children); }
        }

        const int IsViewable = 2;
        const int ButtonPress = 4, ButtonRelease = 5;
        const long ButtonPressMask = 1 << 2, ButtonReleaseMask = 1 << 3;
        const int Button1Mask = 1 << 8;

        public void Dispose()
        {
            // Kill is wrapped because the process can exit between the check and the call; any
            // error there is ignored.
            try { if (!_xvfb.HasExited) _xvfb.Kill(); } catch { }
            _xvfb.Dispose();
        }

        const string X11 = "libX11.so.6";
        [DllImport(X11)] static extern IntPtr XOpenDisplay(string name);
        [DllImport(X11)] static extern int XCloseDisplay(IntPtr dpy);
        [DllImport(X11)] static extern IntPtr XDefaultRootWindow(IntPtr dpy);
        [DllImport(X11)] static extern int XQueryTree(IntPtr dpy, IntPtr w, out IntPtr root, out IntPtr parent, out IntPtr children, out uint n);
        [DllImport(X11)] static extern int XFetchName(IntPtr dpy, IntPtr w, out IntPtr name);
        [DllImport(X11)] static extern int XFree(IntPtr data);
        [DllImport(X11)] static extern int XFlush(IntPtr dpy);
        [DllImport(X11)] static extern int XGetWindowAttributes(IntPtr dpy, IntPtr w, byte[] attributes);
        [DllImport(X11)] static extern int XSendEvent(IntPtr dpy, IntPtr w, bool propagate, long mask, byte[] ev);
    }
}
