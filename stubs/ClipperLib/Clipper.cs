// Stand-in for the outside library ClipperLib (the Clipper 6 names that RasMapperLib calls),
// written from its callers. Polygon clipping and offsetting are handed on to NuGet Clipper2.
using System.Collections.Generic;
using Clipper2Lib;

namespace ClipperLib
{
    /// <summary>An integer vertex; callers scale map coordinates by a precision shift into these.</summary>
    public struct IntPoint
    {
        public long X;
        public long Y;

        public IntPoint(long x, long y)
        {
            X = x;
            Y = y;
        }
    }

    public enum ClipType { ctIntersection, ctUnion, ctDifference }

    public enum PolyType { ptSubject, ptClip }

    public enum PolyFillType { pftNonZero }

    public enum JoinType { jtSquare }

    public enum EndType { etClosedPolygon, etOpenSquare }

    internal static class Convert
    {
        internal static Path64 ToPath(List<IntPoint> path)
        {
            var result = new Path64(path.Count);
            foreach (IntPoint pt in path)
                result.Add(new Point64(pt.X, pt.Y));
            return result;
        }

        internal static void ToSolution(Paths64 paths, List<List<IntPoint>> solution)
        {
            solution.Clear();
            foreach (Path64 path in paths)
            {
                var ring = new List<IntPoint>(path.Count);
                foreach (Point64 pt in path)
                    ring.Add(new IntPoint(pt.X, pt.Y));
                solution.Add(ring);
            }
        }

        internal static FillRule ToFillRule(PolyFillType fillType)
        {
            return FillRule.NonZero;
        }
    }

    /// <summary>Boolean operations on subject and clip polygons.</summary>
    public class Clipper
    {
        private readonly Clipper64 _clipper = new Clipper64();

        public bool AddPath(List<IntPoint> path, PolyType polyType, bool closed)
        {
            if (path == null || path.Count < (closed ? 3 : 2))
                return false;
            Path64 p = Convert.ToPath(path);
            if (polyType == PolyType.ptClip)
                _clipper.AddClip(p);
            else if (closed)
                _clipper.AddSubject(p);
            else
                _clipper.AddOpenSubject(p);
            return true;
        }

        public bool AddPaths(List<List<IntPoint>> paths, PolyType polyType, bool closed)
        {
            bool added = false;
            foreach (List<IntPoint> path in paths)
                added |= AddPath(path, polyType, closed);
            return added;
        }

        public void Clear()
        {
            _clipper.Clear();
        }

        /// <summary>
        /// Replaces the contents of solution with the closed result rings (outer rings counter-clockwise,
        /// holes clockwise). Clipper2 takes one fill rule for both sets: the subject's.
        /// </summary>
        public bool Execute(ClipType clipType, List<List<IntPoint>> solution, PolyFillType subjFillType, PolyFillType clipFillType)
        {
            Clipper2Lib.ClipType ct;
            switch (clipType)
            {
                case ClipType.ctIntersection: ct = Clipper2Lib.ClipType.Intersection; break;
                case ClipType.ctDifference: ct = Clipper2Lib.ClipType.Difference; break;
                default: ct = Clipper2Lib.ClipType.Union; break;
            }
            var closed = new Paths64();
            bool ok = _clipper.Execute(ct, Convert.ToFillRule(subjFillType), closed);
            Convert.ToSolution(closed, solution);
            return ok;
        }
    }

    /// <summary>Grows (positive delta) or shrinks (negative delta) polygons and lines.</summary>
    public class ClipperOffset
    {
        private readonly Clipper2Lib.ClipperOffset _offset;

        public ClipperOffset(double miterLimit = 2.0, double arcTolerance = 0.25)
        {
            _offset = new Clipper2Lib.ClipperOffset(miterLimit, arcTolerance);
        }

        public void AddPath(List<IntPoint> path, JoinType joinType, EndType endType)
        {
            Clipper2Lib.EndType et = endType == EndType.etOpenSquare ? Clipper2Lib.EndType.Square : Clipper2Lib.EndType.Polygon;
            _offset.AddPath(Convert.ToPath(path), Clipper2Lib.JoinType.Square, et);
        }

        /// <summary>Replaces the contents of solution with the offset result.</summary>
        public void Execute(List<List<IntPoint>> solution, double delta)
        {
            var result = new Paths64();
            _offset.Execute(delta, result);
            Convert.ToSolution(result, solution);
        }
    }
}
