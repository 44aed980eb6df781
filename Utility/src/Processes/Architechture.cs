/*
 * Processor architecture tag, where Unknown is the zero and default value.
 */
namespace Utility.Processes
{
    public enum Architechture
    {
        Unknown,
        x86,
        x64
    }
}
