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
                case SinMode.SinXSinY:
                    return new Vector2D((float)sinX, (float)sinY);
                case SinMode.SinXCosY:
                    return new Vector2D((float)sinX, (float)cosY);
                case SinMode.CosXSinY:
                    return new Vector2D((float)cosX, (float)sinY);
                case SinMode.CosXCosY:
                    return new Vector2D((float)cosX, (float)cosY);

                case SinMode.SinYSinX:
                    return new Vector2D((float)sinY, (float)sinX);
                case SinMode.SinYCosX:
                    return new Vector2D((float)sinY, (float)cosX);
                case SinMode.CosYSinX:
                    return new Vector2D((float)cosY, (float)sinX);
                case SinMode.CosYCosX:
                    return new Vector2D((float)cosY, (float)cosX);

                case SinMode.SinXSinX:
                    return new Vector2D((float)sinX, (float)sinX);
                case SinMode.SinXCosX:
                    return new Vector2D((float)sinX, (float)cosX);
                case SinMode.CosXSinX:
                    return new Vector2D((float)cosX, (float)sinX);
                case SinMode.CosXCosX:
                    return new Vector2D((float)cosX, (float)cosX);

                case SinMode.SinYSinY:
                    return new Vector2D((float)sinY, (float)sinY);
                case SinMode.SinYCosY:
                    return new Vector2D((float)sinY, (float)cosY);
                case SinMode.CosYSinY:
                    return new Vector2D((float)cosY, (float)sinY);
                case SinMode.CosYCosY:
                    return new Vector2D((float)cosY, (float)cosY);
                // Any mode without a case throws.
                default:
                    throw new NotSupportedException();
            }
        }
    }
}
