// Stand-in for the outside Geospatial library: land-cover classifications and their parameter tables
// (Geospatial.Rasters.Classifications), written from their callers.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Geospatial.Rasters.Classifications
{
    /// <summary>A set of integer class IDs, each with a class name.</summary>
    public interface IClassification
    {
        /// <summary>Class names in ID order.</summary>
        IEnumerable<string> Classes { get; }
        int Count { get; }
        string GetName(int id);
        int GetID(string name);
        Dictionary<int, string> GetAllClassifications();
    }

    /// <summary>Integer class IDs mapped to names.</summary>
    public class Classification : IClassification
    {
        private readonly SortedDictionary<int, string> _classes = new SortedDictionary<int, string>();

        /// <summary>An empty classification holds class 0, "NoData": the class of cells that have none.</summary>
        public Classification() { _classes[0] = "NoData"; }

        public Classification(IDictionary<int, string> classes)
        {
            if (classes != null)
                foreach (var kv in classes) _classes[kv.Key] = kv.Value;
        }

        public IEnumerable<string> Classes => _classes.Values;

        public int Count => _classes.Count;

        public void Add(int id, string name) => _classes[id] = name;

        /// <summary>Adds a name under the next free ID and returns that ID.</summary>
        public int Add(string name)
        {
            int id = _classes.Count == 0 ? 1 : _classes.Keys.Max() + 1;
            _classes[id] = name;
            return id;
        }

        public string GetName(int id) => _classes.TryGetValue(id, out var n) ? n : null;

        /// <summary>ID of the first class with this name (case-insensitive), or -1.</summary>
        public int GetID(string name)
        {
            foreach (var kv in _classes)
                if (string.Equals(kv.Value, name, StringComparison.OrdinalIgnoreCase)) return kv.Key;
            return -1;
        }

        public Dictionary<int, string> GetAllClassifications() => new Dictionary<int, string>(_classes);

        /// <summary>Replaces each name by sanitize(name), then makes the names unique as the overload without it does.</summary>
        public void SanitizeClassesNoDuplicates(Func<string, string> sanitize)
        {
            foreach (int id in _classes.Keys.ToList())
                _classes[id] = sanitize(_classes[id] ?? "");
            SanitizeClassesNoDuplicates();
        }

        /// <summary>Makes names unique by appending " (2)", " (3)"... to later repeats.</summary>
        public void SanitizeClassesNoDuplicates()
        {
            var seen = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (int id in _classes.Keys.ToList())
            {
                string name = _classes[id] ?? "";
                string candidate = name;
                int n = 2;
                while (!seen.Add(candidate)) candidate = name + " (" + n++ + ")";
                _classes[id] = candidate;
            }
        }

        /// <summary>Adds each name not already in the classification under the next free ID.</summary>
        public static void AddRangeAsAvailableIDs(Classification cls, IEnumerable<string> names)
        {
            if (cls == null || names == null) return;
            foreach (var name in names)
                if (cls.GetID(name) < 0) cls.Add(name);
        }

        public override string ToString() => string.Join(", ", _classes.Select(kv => kv.Key + "=" + kv.Value));
    }

    /// <summary>Several classifications combined: each merged class is one combination of source classes. Every
    /// combination of the sources' classes has its ID from the start (so the layer's class list and parameter table
    /// hold them all); a combination with a NoData (0) part is class 0, NoData.</summary>
    public class MergedClassification : IClassification
    {
        private readonly List<IClassification> _sources;
        private readonly Dictionary<int, int[]> _combos = new Dictionary<int, int[]>();
        private readonly Dictionary<string, int> _byKey = new Dictionary<string, int>();

        public MergedClassification(params IClassification[] sources)
        {
            _sources = sources.ToList();
            IEnumerable<int[]> all = new[] { new int[0] };
            foreach (var src in _sources)
            {
                var ids = src.GetAllClassifications().Keys.Where(id => id != 0).OrderBy(id => id).ToList();
                all = all.SelectMany(c => ids.Select(id => c.Concat(new[] { id }).ToArray())).ToList();
            }
            _combos[0] = new int[_sources.Count];
            _byKey[string.Join(",", _combos[0])] = 0;
            foreach (var combo in all) GetOrAdd(combo);
        }

        /// <summary>Registers the combination of source IDs (one per source) and returns its merged ID.</summary>
        public int GetOrAdd(params int[] sourceIds)
        {
            string key = string.Join(",", sourceIds);
            lock (_byKey)
            {
                if (_byKey.TryGetValue(key, out int found)) return found;
                if (sourceIds.Contains(0)) return 0;
                int id = _combos.Count;
                _combos[id] = (int[])sourceIds.Clone();
                _byKey[key] = id;
                return id;
            }
        }

        private string Name(int[] combo, string separator) => combo.All(id => id == 0) ? "NoData" :
            string.Join(separator, combo.Select((id, i) => _sources[i].GetName(id)));

        public IEnumerable<string> Classes => _combos.OrderBy(kv => kv.Key).Select(kv => Name(kv.Value, " : "));
        public int Count => _combos.Count;
        public string GetName(int id) => _combos.TryGetValue(id, out var c) ? Name(c, " : ") : null;
        public int GetID(string name)
        {
            foreach (var kv in _combos) if (Name(kv.Value, " : ") == name) return kv.Key;
            return -1;
        }
        public Dictionary<int, string> GetAllClassifications() => _combos.ToDictionary(kv => kv.Key, kv => Name(kv.Value, " : "));

        /// <summary>A plain classification whose names join the source names with the separator.</summary>
        public Classification ToClassification(string separator) =>
            new Classification(_combos.ToDictionary(kv => kv.Key, kv => Name(kv.Value, separator)));
    }

    /// <summary>One named variable with a value per class name.</summary>
    public class Parameter
    {
        public string VariableName { get; set; }
        public Dictionary<string, float> Values { get; } = new Dictionary<string, float>(StringComparer.OrdinalIgnoreCase);

        public Parameter(string variableName)
        {
            VariableName = variableName;
        }

        /// <summary>Sets the value for one class name, replacing any earlier one.</summary>
        public void AddOverride(string className, float value) => Values[className] = value;

        public Parameter Clone()
        {
            var p = new Parameter(VariableName);
            foreach (var kv in Values) p.Values[kv.Key] = kv.Value;
            return p;
        }

        public override string ToString() => VariableName;
    }

    /// <summary>An ordered list of parameters.</summary>
    public class ParameterSet : IEnumerable<Parameter>
    {
        public List<Parameter> Parameters { get; } = new List<Parameter>();

        public ParameterSet() { }

        public ParameterSet(IEnumerable<Parameter> parameters)
        {
            if (parameters != null) Parameters.AddRange(parameters);
        }

        public int Count => Parameters.Count;

        public Parameter this[int index] => Parameters[index];

        public Parameter this[string variableName] =>
            Parameters.FirstOrDefault(p => string.Equals(p.VariableName, variableName, StringComparison.OrdinalIgnoreCase));

        public void Add(Parameter p) => Parameters.Add(p);

        /// <summary>A copy of this set where every class value present in the override set replaces the base value;
        /// variables only in the override set are added.</summary>
        public ParameterSet OverrideWith(ParameterSet overrides)
        {
            var rv = new ParameterSet(Parameters.Select(p => p.Clone()));
            if (overrides == null) return rv;
            foreach (var o in overrides)
            {
                var target = rv[o.VariableName];
                if (target == null) { rv.Add(o.Clone()); continue; }
                foreach (var kv in o.Values) target.Values[kv.Key] = kv.Value;
            }
            return rv;
        }

        public IEnumerator<Parameter> GetEnumerator() => Parameters.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public static class ParameterSetExtensions
    {
        /// <summary>True for Nothing or a set without parameters.</summary>
        public static bool IsNullOrEmpty(this ParameterSet set) => set == null || set.Count == 0;
    }
}
