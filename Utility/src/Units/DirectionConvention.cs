/*
 * Says whether a direction value means where something goes or where it comes from.
 */
namespace Utility.Units
{
    public enum DirectionConvention
    {
        GoingToward,
        ComingFrom
    }
}
