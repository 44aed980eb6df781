// USING /////////////////////////////////////////////////////////////////////
using System;
// NAMESPACE /////////////////////////////////////////////////////////////////
namespace ParticleTracking
{   
    // CLASS DEFINITION //////////////////////////////////////////////////////
    //
    // TEST FIELDS
    // Various velocity field with no physical meaning, but regularly spaced singularities. Exhibits properties that are useful for testing.
    //
    public class SinStaticVelocityField : IStaticVelocityField
    {

        /// <summary>
        /// Mode is settable, so one instance can switch formulas between calls to GetVelocity.
        /// </summary>
        public SinMode Mode { get; set; }

        public SinStaticVelocityField(SinMode mode)
        {
            Mode = mode;
        }

        /// <summary>
        /// Arguments are in radians. The components are always bounded to [-1, 1].
        /// </summary>
        public Vector2D GetVelocity(Point2D point)
        {
            // pre-calculate
            float sinX = (float)Math.Sin(point.X), sinY = (float)Math.Sin(point.Y), cosX = (float)Math.Cos(point.X), cosY = (float)Math.Cos(point.Y);

            // hardcodes
            switch (Mode)
            {
                // In this group the X component is taken from point.X and the Y component from
                // point.Y. For example, at (π/2, 0) SinXSinY gives (1, 0) and SinXCosY gives (1,
                // 1). At (0, 0) SinXSinY gives a zero vector.
                case SinMode.SinXSinY:
                    return new Vector2D(sinX, sinY);
                case SinMode.SinXCosY:
                    return new Vector2D(sinX, cosY);
                case SinMode.CosXSinY:
                    return new Vector2D(cosX, sinY);
                case SinMode.CosXCosY:
                    return new Vector2D(cosX, cosY);

                // This group swaps the arguments, so the X component comes from point.Y. For
                // example, at (π/2, 0) SinYSinX gives (0, 1) and CosYCosX gives (1, about 0).
                case SinMode.SinYSinX:
                    return new Vector2D(sinY, sinX);
                case SinMode.SinYCosX:
                    return new Vector2D(sinY, cosX);
                case SinMode.CosYSinX:
                    return new Vector2D(cosY, sinX);
                case SinMode.CosYCosX:
                    return new Vector2D(cosY, cosX);

                // Both components depend only on point.X, so the velocity is the same everywhere
                // along a vertical line.
                case SinMode.SinXSinX:
                    return new Vector2D(sinX, sinX);
                case SinMode.SinXCosX:
                    return new Vector2D(sinX, cosX);
                case SinMode.CosXSinX:
                    return new Vector2D(cosX, sinX);
                case SinMode.CosXCosX:
                    return new Vector2D(cosX, cosX);

                // Both components depend only on point.Y, so the velocity is the same everywhere
                // along a horizontal line.
                case SinMode.SinYSinY:
                    return new Vector2D(sinY, sinY);
                case SinMode.SinYCosY:
                    return new Vector2D(sinY, cosY);
                case SinMode.CosYSinY:
                    return new Vector2D(cosY, sinY);
                case SinMode.CosYCosY:
                    return new Vector2D(cosY, cosY);
                // Any mode without a case throws.
                default:
                    throw new NotSupportedException();
            }
        }
    }
}
