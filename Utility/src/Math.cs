using System;

namespace Utility
{
    public static partial class Math
    {
        public const float OneLessEpsilon = 0.9999999f; // equivalent to .9999999

        /// <summary>
        /// Fits the desired aspect ratio of x:y inside the constrained size,
        /// returning whole numbers of columns and rows.
        /// </summary>
        public static void ComputeActualWidthHeight(double desiredWidth, double desiredHeight, double constrainedWidth, double constrainedHeight, out double resultCols, out double resultRows)
        {
            // Ratios are height over width, so a zero width yields infinity or NaN and the
            // comparison below decides the branch.
            double desiredAspectRatio = desiredHeight/desiredWidth;
            double constrainedAspectRatio = constrainedHeight/constrainedWidth;

            if (desiredAspectRatio > constrainedAspectRatio)
            {
                // height is the limiting factor
                resultRows = (int)constrainedHeight;
                // Rows are fixed first and columns derived from them, so the result keeps the
                // desired aspect ratio. Example: desired 4x3, constrained 100x50 gives 50 rows and
                // 66 columns.
                resultCols = (int)(resultRows/desiredAspectRatio);
            }
            else
            {
                // width is the limiting factor
                resultCols = (int)constrainedWidth;
                resultRows = (int)(resultCols*desiredAspectRatio);
            }
        }

        /// <summary>
        /// True when the value is neither NaN nor infinite.
        /// </summary>
        public static bool IsNumber(float number)
        {
            return !float.IsNaN(number) && !float.IsInfinity(number);
        }

        /// <summary>
        /// Maps a value from the original range onto the new range.
        /// Returns 0 when the original range is empty or the value lies below its start.
        /// </summary>
        public static float ConvertRange(float originalStart, float originalEnd, float newStart, float newEnd, float value)
        {
            // A value below the start maps to 0, not to a value below newStart, while a value past
            // originalEnd is extrapolated beyond newEnd.
            if (originalStart == originalEnd || value < originalStart)
                return 0f;
            // Example: mapping 5 from 0..10 onto 100..200 gives scale 10 and result 150.
            var scale = (newEnd - newStart) / (originalEnd - originalStart);
            return newStart + (value - originalStart) * scale;
        }
    }
}
