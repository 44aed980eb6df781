/*
 * Lists the sources an external connection can use: a file system path, an environment variable or
 * S3.
 */
namespace Utility.Files
{
    public enum ExternalConnectionType
    {
        FileSystem,
        EnvironmentVariable,
        S3
    }
}
