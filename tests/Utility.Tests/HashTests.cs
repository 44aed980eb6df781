/*
 * The hash of "abc" must match a fixed hex digest.
 */
using Utility.Hashing;
using Xunit;

namespace Utility.Tests
{
    public class HashTests
    {
        [Fact]
        public void HashStringKeepsEveryByte()
        {
            var hash = new Hash();
            hash.Add("abc");
            Assert.Equal("ba7816bf8f01cfea414140de5dae2223b00361a396177a9cb410ff61f20015ad", hash.HashString());
        }
    }
}
