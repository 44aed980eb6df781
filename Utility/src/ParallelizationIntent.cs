/*
 * Marks whether work is meant to run serially or in parallel.
 */
namespace Utility
{
    public enum ParallelizationIntent
    {
        Serial,
        Parallel
    }
}
