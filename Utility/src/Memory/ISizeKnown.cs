/*
 * Contract for objects that report a stored Size and can also compute it afresh.
 */
using Utility.Units;

namespace Utility.Memory
{
    public interface ISizeKnown
    {
        long Size { get; }
        long CalculateSize();
    }
}
