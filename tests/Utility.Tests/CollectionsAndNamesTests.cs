/*
 * The duplicate-name extension raises a trailing "(n)" to n + 1 with a space before it, and
 * appends " (1)" otherwise.
 */
using Utility.Extensions;
using Xunit;

namespace Utility.Tests
{
    public class CollectionsAndNamesTests
    {
        [Fact]
        public void DuplicateNumberRaisesTheTrailingSuffix()
        {
            Assert.Equal("Plan (3)", "Plan(2)".AssignNameADuplicateNumber());
            Assert.Equal("Run (1) Copy (2)", "Run (1) Copy (1)".AssignNameADuplicateNumber());
            Assert.Equal("Left) (1)", "Left)".AssignNameADuplicateNumber());
        }
    }
}
