/*
 * Names whether an external connection points at a file or a directory.
 */
namespace Utility.Files
{
    public enum ExternalConnectionTarget
    {
        File,
        Directory
    }
}
