// Stand-in for the outside library Hec.Dss (pathnames and path lists), written from its callers
// in RasMapperLib. A DSS pathname has six parts: /A/B/C/D/E/F/.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Hec.Dss
{
    public class DssPath
    {
        public string Apart { get; set; } = "";
        public string Bpart { get; set; } = "";
        public string Cpart { get; set; } = "";
        public string Dpart { get; set; } = "";
        public string Epart { get; set; } = "";
        public string Fpart { get; set; } = "";

        public RecordType RecordType { get; set; }
        public string DataType { get; set; } = "";
        public double XOrdinate { get; set; } = -9999.0;
        public double YOrdinate { get; set; } = -9999.0;

        public DssPath()
        {
        }

        /// <summary>Parses "/A/B/C/D/E/F/"; throws ArgumentException when the text is not six parts between slashes.</summary>
        public DssPath(string pathname)
        {
            string[] parts = pathname?.Split('/');
            if (parts == null || parts.Length != 8 || parts[0].Length != 0 || parts[7].Length != 0)
                throw new ArgumentException("Not a DSS pathname (/A/B/C/D/E/F/): " + pathname, nameof(pathname));
            Apart = parts[1];
            Bpart = parts[2];
            Cpart = parts[3];
            Dpart = parts[4];
            Epart = parts[5];
            Fpart = parts[6];
        }

        public string FullPath => "/" + Apart + "/" + Bpart + "/" + Cpart + "/" + Dpart + "/" + Epart + "/" + Fpart + "/";

        /// <summary>The pathname with its D (date) part left empty.</summary>
        public string PathWithoutDate => "/" + Apart + "/" + Bpart + "/" + Cpart + "//" + Epart + "/" + Fpart + "/";

        /// <summary>True when both paths are the same apart from their D (date) parts; DSS pathnames ignore case.</summary>
        public static bool EqualsDateLess(DssPath a, DssPath b)
        {
            if (a == null || b == null)
                return false;
            return string.Equals(a.PathWithoutDate, b.PathWithoutDate, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>True when every non-empty part of filter equals the same part of this path.</summary>
        internal bool MatchesParts(string a, string b, string c, string d, string e, string f)
        {
            return PartMatches(Apart, a) && PartMatches(Bpart, b) && PartMatches(Cpart, c)
                && PartMatches(Dpart, d) && PartMatches(Epart, e) && PartMatches(Fpart, f);
        }

        private static bool PartMatches(string part, string filter)
        {
            return string.IsNullOrEmpty(filter) || string.Equals(part, filter, StringComparison.OrdinalIgnoreCase);
        }

        public override string ToString() => FullPath;
    }

    /// <summary>A catalog entry that stands for a run of records differing only by date.</summary>
    public class DssPathCondensed : DssPath
    {
        public List<DssPath> GetComprisingDSSPaths { get; } = new List<DssPath>();
    }

    public class DssPathCollection : IEnumerable<DssPath>
    {
        public string Filename { get; }
        public List<DssPath> Paths { get; }

        public DssPathCollection(string filename, IEnumerable<DssPath> paths)
        {
            Filename = filename;
            Paths = paths == null ? new List<DssPath>() : paths.ToList();
        }

        /// <summary>Reads the catalog of a DSS file together with its part lists, which can't be done here.</summary>
        public DssPathCollection(string filename, out IList<DssPath> paths, out IList<string> apart, out IList<string> bpart,
            out IList<string> cpart, out IList<string> dpart, out IList<string> epart, out IList<string> fpart,
            out IList<RecordType> recordTypes, out IList<string> dataTypes, out IList<string> units,
            out IList<double> lowQ, out IList<double> typicalQ, out IList<double> highQ)
        {
            throw new DssNotAvailableException(filename);
        }

        public int Count => Paths.Count;

        public List<DssPath> FilterByPart(string a, string b, string c, string d, string e, string f)
        {
            return Paths.Where(p => p.MatchesParts(a, b, c, d, e, f)).ToList();
        }

        public List<string> GetUniqueAParts() => Paths.Select(p => p.Apart).Distinct().ToList();
        public List<string> GetUniqueBParts() => Paths.Select(p => p.Bpart).Distinct().ToList();
        public List<string> GetUniqueCParts() => Paths.Select(p => p.Cpart).Distinct().ToList();
        public List<string> GetUniqueDParts() => Paths.Select(p => p.Dpart).Distinct().ToList();
        public List<string> GetUniqueEParts() => Paths.Select(p => p.Epart).Distinct().ToList();
        public List<string> GetUniqueFParts() => Paths.Select(p => p.Fpart).Distinct().ToList();

        public IEnumerator<DssPath> GetEnumerator() => Paths.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>The list of records in a DSS file.</summary>
    public class DssCatalog : DssPathCollection
    {
        public DssCatalog(string filename, IEnumerable<DssPath> paths) : base(filename, paths)
        {
        }
    }

    public static class PathAssist
    {
        /// <summary>The pathnames whose parts equal every non-empty part of filter; text that is not a pathname is left out.</summary>
        public static List<string> FilterByPart(IEnumerable<string> pathnames, DssPath filter)
        {
            var result = new List<string>();
            foreach (string pathname in pathnames)
            {
                DssPath path;
                try
                {
                    path = new DssPath(pathname);
                }
                catch (ArgumentException)
                {
                    continue;
                }
                if (path.MatchesParts(filter.Apart, filter.Bpart, filter.Cpart, filter.Dpart, filter.Epart, filter.Fpart))
                    result.Add(pathname);
            }
            return result;
        }
    }
}
