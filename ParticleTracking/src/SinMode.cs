/*
 * Sixteen named pairings of sine and cosine over X and Y.
 */
namespace ParticleTracking
{
    public enum SinMode { SinXSinY, SinXCosY, CosXSinY, CosXCosY,SinYSinX, SinYCosX, CosYSinX, CosYCosX,
        SinXSinX, SinXCosX, CosXSinX, CosXCosX, SinYSinY, SinYCosY, CosYSinY, CosYCosY  }
}
