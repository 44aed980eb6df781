/*
 * Target languages for generated code, where VB is an alias of VisualBasic.
 */
namespace Utility.Systems
{
    public enum Language
    {
        VisualBasic,
        CSharp,
        VB = VisualBasic
    }
}
