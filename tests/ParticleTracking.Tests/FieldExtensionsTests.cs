using ParticleTracking;
using Xunit;

namespace ParticleTracking.Tests
{
    public class FieldExtensionsTests
    {
        [Fact]
        public void RasterizingANonSquareBoxSamplesInsideItAndScalesEachAxisByItsPixelSize()
        {
            // A box 4 wide and 2 high at 2 by 2 pixels: pixels 2 wide and 1 high. Flow of 2 east
            // and 1 north is one pixel per unit time on each axis, in every pixel.
            var box = new BoundingBox(2f, 0f, 0f, 4f);
            var field = new ArrayStaticVelocityField(new[,] { { new Vector2D(2f, 1f) } }, box);

            var v = field.Rasterize(box, 2, 2);

            foreach (var cell in v)
                Assert.True(cell == new Vector2D(1f, 1f), "got " + cell.X + ", " + cell.Y);
        }
    }
}
