/*
 * Reports an object graph as text through a ProgressReporter, walking public properties
 * recursively. One HashSet is shared through the whole walk, so each object is expanded at most
 * once and cycles end in an "(Already displayed)" line. Each nested level goes through TabOnce,
 * which wraps the reporter once more with the SPACE modifier.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Utility.Progress;

namespace Utility.Systems
{
    public static class DeepObjectInspection
    {
        private const string SPACE = "  ";

        public static void Print(object obj, string title, ProgressReporter prog)
        {
            // A fresh set per call means separate Print calls never skip each other's objects.
            PrintInternal(obj, title, new HashSet<object>(), prog);
        }

        private static void PrintInternal(object obj, string title, HashSet<object> hs, ProgressReporter prog)
        {
            if (obj == null)
            {
                prog.ReportMessage(title + " (null)", MessageType.Status);
                return;
            }

            // The set uses default equality, so two distinct but equal values, such as equal
            // strings in a list, also count as already displayed.
            if (hs.Contains(obj))
            {
                prog.ReportMessage(title + " (Already displayed)", MessageType.Status);
                return;
            }

            hs.Add(obj);

            Type type = obj.GetType();

            prog.ReportMessage(title + " (" + type.Name + ")", MessageType.Status);
            prog.ReportMessage("{", MessageType.Status);

            foreach (PropertyInfo prop in type.GetProperties())
            {
                // Indexer properties are skipped because GetValue would need index arguments.
                if (prop.GetIndexParameters().Length > 0)
                    continue;
                PrintProp(obj, prop, hs, TabOnce(prog));
            }

            prog.ReportMessage("}", MessageType.Status);

        }

        private static void PrintProp(object obj, PropertyInfo prop, HashSet<object> hs, ProgressReporter prog)
        {
            // Primitives and strings print on one line; a null string value prints nothing after
            // the colon.
            if (prop.PropertyType.IsPrimitive || prop.PropertyType == typeof(string))
            {
                prog.ReportMessage(prop.Name + " (" + prop.PropertyType.Name + "): " + prop.GetValue(obj)?.ToString(), MessageType.Status);
                return;
            }

            prog.ReportMessage(prop.Name + " (" + prop.PropertyType?.ToString() + ")", MessageType.Status);
            prog.ReportMessage("{", MessageType.Status);

            // Any type implementing IEnumerable has its items listed with their positions instead
            // of having its own properties walked.
            if (prop.PropertyType.GetInterfaces().Contains(typeof(IEnumerable)))
            {
                PrintIEnumerableProp(obj, prop, hs, TabOnce(prog));
            }
            else
            {
                PrintInternal(prop.GetValue(obj), prop.Name, hs, TabOnce(prog));
            }

            prog.ReportMessage("}", MessageType.Status);
        }

        private static void PrintIEnumerableProp(object obj, PropertyInfo prop, HashSet<object> hs, ProgressReporter prog)
        {
            IEnumerable enumerable = (IEnumerable)prop.GetValue(obj);
            if (enumerable == null)
                return;

            int num = 0;
            foreach (object o in enumerable)
            {
                PrintInternal(o, prop.Name + "[" + num.ToString() + "]", hs, TabOnce(prog));
                num++;
            }
        }

        /// <summary>
        /// Returns a new wrapped reporter rather than changing prog, so the depth of each branch is
        /// set by how many times it was wrapped.
        /// </summary>
        private static ProgressReporter TabOnce(ProgressReporter prog)
        {
            return prog.WithMessageModifier(SPACE, "");
        }
    }


}
