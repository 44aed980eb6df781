// Stand-in for the outside Geospatial library: Geospatial.PairedData.FunctionalPairedDataF, written from its callers.
using System;
using Geospatial.Vectors;

namespace Geospatial.PairedData
{
    /// <summary>A piece of the region between a paired-data curve and the x axis.</summary>
    public class CurveShape
    {
        /// <summary>Index of the curve point that ends the segment the piece lies under.</summary>
        public int NextPointIdx { get; }
        /// <summary>Area of the piece (not negative).</summary>
        public double Area { get; }
        public Point CenterOfMass { get; }

        public CurveShape(int nextPointIdx, double area, Point centerOfMass)
        {
            NextPointIdx = nextPointIdx;
            Area = area;
            CenterOfMass = centerOfMass;
        }
    }

    /// <summary>Single-precision x/y paired data, a function y(x) drawn as straight segments.</summary>
    public class FunctionalPairedDataF
    {
        public float[] X { get; }
        public float[] Y { get; }

        public FunctionalPairedDataF(float[] x, float[] y)
        {
            if (x.Length != y.Length) throw new ArgumentException("x and y differ in length.");
            X = x;
            Y = y;
        }

        /// <summary>Calls action for each piece of the region between the curve and y = 0: one per segment, or two where
        /// the segment crosses zero (split at the crossing, so each piece lies wholly above or below).</summary>
        public void ComputeForShape(Action<CurveShape> action)
        {
            for (int i = 1; i < X.Length; i++)
            {
                double x0 = X[i - 1], y0 = Y[i - 1], x1 = X[i], y1 = Y[i];
                if (y0 * y1 < 0)
                {
                    double xc = x0 + (x1 - x0) * (y0 / (y0 - y1));
                    action(Piece(i, x0, y0, xc, 0));
                    action(Piece(i, xc, 0, x1, y1));
                }
                else
                {
                    action(Piece(i, x0, y0, x1, y1));
                }
            }
        }

        /// <summary>The trapezoid under one straight piece that does not cross zero, with its centroid.</summary>
        private static CurveShape Piece(int next, double x0, double y0, double x1, double y1)
        {
            double w = Math.Abs(x1 - x0);
            double area = w * Math.Abs(y0 + y1) / 2.0;
            double cx, cy;
            if (y0 + y1 == 0)
            {
                cx = (x0 + x1) / 2;
                cy = 0;
            }
            else
            {
                // Trapezoid with parallel sides y0 at x0 and y1 at x1, base on y = 0.
                cx = x0 + (x1 - x0) * (y0 + 2 * y1) / (3 * (y0 + y1));
                cy = (y0 * y0 + y0 * y1 + y1 * y1) / (3 * (y0 + y1));
            }
            return new CurveShape(next, area, new Point(cx, cy));
        }
    }
}
