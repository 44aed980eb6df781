// Stand-in for the outside Geospatial library: WinformEvents (Geospatial.GDALAssist.Render), written from its callers.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;

namespace Geospatial.GDALAssist.Render
{
    /// <summary>Detaches a control's mouse event handlers for a while and attaches them again.</summary>
    public static class WinformEvents
    {
        private static readonly PropertyInfo EventsProperty =
            typeof(Component).GetProperty("Events", BindingFlags.NonPublic | BindingFlags.Instance);

        /// <summary>The static keys under which Control stores its mouse event handlers (the field names differ
        /// between .NET Framework and Mono, so every static object field with "Mouse" or "Click" in its name is taken).</summary>
        private static IEnumerable<object> MouseEventKeys()
        {
            for (Type t = typeof(Control); t != null && t != typeof(Component); t = t.BaseType)
                foreach (var f in t.GetFields(BindingFlags.Static | BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.DeclaredOnly))
                {
                    if (f.FieldType != typeof(object)) continue;
                    if (f.Name.IndexOf("Mouse", StringComparison.OrdinalIgnoreCase) < 0 &&
                        f.Name.IndexOf("Click", StringComparison.OrdinalIgnoreCase) < 0) continue;
                    var key = f.GetValue(null);
                    if (key != null) yield return key;
                }
        }

        /// <summary>Removes every mouse and click handler of the control. Running the returned actions attaches them again.</summary>
        public static List<Action> RemoveMouseEvents(Control control)
        {
            var restore = new List<Action>();
            var list = EventsProperty?.GetValue(control, null) as EventHandlerList;
            if (list == null) return restore;
            foreach (var key in MouseEventKeys().Distinct())
            {
                var handler = list[key];
                if (handler == null) continue;
                list.RemoveHandler(key, handler);
                restore.Add(() => list.AddHandler(key, handler));
            }
            return restore;
        }

        /// <summary>Attaches again the handlers removed by RemoveMouseEvents.</summary>
        public static void AddMouseEvents(List<Action> restore)
        {
            if (restore == null) return;
            foreach (var a in restore) a();
        }
    }
}
