/*
 * A four-part version number paired with the processor architecture it applies to.
 */
namespace Utility.Processes
{
    public struct VersionNumber
    {
        public int Major;
        public int Minor;
        public int Build;
        public int Rebuild;
        public Architechture Architecture;
    }
}
