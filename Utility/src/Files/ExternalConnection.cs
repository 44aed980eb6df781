/*
 * Records a link to an external file or directory as an optional path relative to a base directory
 * plus an absolute path, and round-trips it through an XML element. The factory methods and
 * SetConnectedPathname fill both paths from one fully-qualified pathname. TryGetExistingPathname
 * then resolves them against the file system, trying the relative form first so that a base
 * directory moved together with its files still resolves. SaveXML can rewrite the stored paths
 * from that resolved location, and LoadXML reads back the same names held in Keys. Only the
 * FileSystem connection type can be resolved; other types are stored and serialized but not looked
 * up.
 */
using System;
using System.IO;
using Utility;
using System.Xml.Linq;
using System.Linq;
using Utility.Extensions;

namespace Utility.Files
{
    public class ExternalConnection
    {
        public static readonly string XmlElementName = "Connection";

        /// <summary>
        /// Base directory for relative paths, set only in the constructor. A null or empty value
        /// turns relative paths off everywhere through SupportsRelativePaths.
        /// </summary>
        string _pathRelativeSourceDirectory;

        public string PathRelativeSourceDirectory => _pathRelativeSourceDirectory;
        public bool SupportsRelativePaths => !string.IsNullOrEmpty(_pathRelativeSourceDirectory);
        public string RelativePath { get; private set; }
        public string AbsolutePath { get; private set; }
        public ExternalConnectionTarget TargetType { get; private set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public ExternalConnectionType ConnectionType {get; set; }
        /// <summary>
        /// Maps a serialized type name to the enum by RoughlyEquals. Any unmatched name yields
        /// FileSystem, which also covers the "FileSystem" string that Serialize writes, so that
        /// value round-trips.
        /// </summary>
        public static ExternalConnectionType ParseConnectionType(string name)
        {
            if (name.RoughlyEquals("File"))
            {
                return ExternalConnectionType.FileSystem;
            }
            if (name.RoughlyEquals("EnvVar") ||
                name.RoughlyEquals("EnvironmentVariable"))
            {
                return ExternalConnectionType.EnvironmentVariable;
            }
            if (name.RoughlyEquals("S3"))
            {
                return ExternalConnectionType.S3;
            }
            // default to file system to add robustness for cases of bad serial input
            return ExternalConnectionType.FileSystem;
        }

        /// <summary>
        /// Uses the same scheme for the target: any unmatched name, including the empty string
        /// LoadXML passes for a missing attribute, comes back as File.
        /// </summary>
        public static ExternalConnectionTarget ParseConnectionTarget(string name)
        {
            if (name.RoughlyEquals("File"))
            {
                return ExternalConnectionTarget.File;
            }
            if (name.RoughlyEquals("Directory"))
            {
                return ExternalConnectionTarget.Directory;
            }
            // default to file to add robustness for cases of bad serial input
            return ExternalConnectionTarget.File;
        }
        /// <summary>
        /// Writes the value stored in the Type attribute; any enum value not listed falls back to
        /// "FileSystem".
        /// </summary>
        public static string Serialize(ExternalConnectionType connType)
        {
            if (connType == ExternalConnectionType.FileSystem)
            {
                return "FileSystem";
            }
            if (connType == ExternalConnectionType.EnvironmentVariable)
            {
                return "EnvironmentVariable";
            }
            if (connType == ExternalConnectionType.S3)
            {
                return "S3";
            }
            return "FileSystem";
        }
        /// <summary>
        /// Writes the value stored in the Target attribute; values other than File and Directory
        /// serialize as "File".
        /// </summary>
        public static string Serialize(ExternalConnectionTarget connTarget)
        {
            if (connTarget == ExternalConnectionTarget.File)
            {
                return "File";
            }
            if (connTarget == ExternalConnectionTarget.Directory)
            {
                return "Directory";
            }
            return "File";
        }

        /// <summary>
        /// custom name e.g. FTP/local etc... with the base connection type
        /// being one of the ExternalConnection types of S3/File etc...
        /// </summary>
        public string ConnectionSubTypeName { get; set; }
        /// <summary>
        /// When true and the type is FileSystem, SaveXML stores the location found on disk at save
        /// time instead of the stored paths.
        /// </summary>
        public bool AutoCorrectPathnamesOnSave { get; set; } = true;

        /// <summary>
        /// Element and attribute names shared by SaveXML and LoadXML; renaming one stops previously
        /// saved XML from loading that field.
        /// </summary>
        private static class Keys
        {
            public const string NameAttr = "Name";
            public const string SourceTag = "Source";
            public const string SourceTargetAttr = "Target";
            public const string SourceTypeAttr = "Type";
            public const string SourceSubTypeAttr = "SubType"; 

            public const string RelPathTag = "RelativePath";
            public const string AbsPathTag = "AbsolutePath";
            public const string DescTag = "Description";
        }
        /// <summary>
        /// Starts as a FileSystem connection to a File. Passing null or an empty string disables
        /// relative paths.
        /// </summary>
        public ExternalConnection(string pathRelativeDirectory)
        {
            _pathRelativeSourceDirectory = pathRelativeDirectory;
            ConnectionType = ExternalConnectionType.FileSystem;
            TargetType = ExternalConnectionTarget.File;
        }
        /// <summary>
        /// Builds a file connection whose relative path is computed against pathRelativeDirectory.
        /// connectingFilename must be fully qualified or SetConnectedPathname throws
        /// ArgumentException.
        /// </summary>
        public static ExternalConnection CreateFileConnection(string name, string connectingFilename, string pathRelativeDirectory)
        {
            var outInstance = new ExternalConnection(pathRelativeDirectory);
            {
                outInstance.TargetType = ExternalConnectionTarget.File;
                outInstance.ConnectionType = ExternalConnectionType.FileSystem;
                outInstance.Name = name;
            }
            outInstance.SetConnectedPathname(connectingFilename);
            return outInstance;
        }
        /// <summary>
        /// Passes an empty base directory, so RelativePath stays empty and only AbsolutePath is
        /// stored.
        /// </summary>
        public static ExternalConnection CreateAbsoluteFileConnection(string name, string connectingFilename)
        {
            var outInstance = new ExternalConnection("");
            {
                outInstance.TargetType = ExternalConnectionTarget.File;
                outInstance.ConnectionType = ExternalConnectionType.FileSystem;
                outInstance.Name = name;
            }
            outInstance.SetConnectedPathname(connectingFilename);
            return outInstance;
        }
        /// <summary>
        /// Rejects input that is not fully qualified, then always stores the absolute path. It also
        /// stores the relative path when a base exists and FileHelpers.MakeRelative reports
        /// success. An empty RelativePath is the marker that TryGetExistingPathname and SaveXML
        /// treat as having no relative path.
        /// </summary>
        public void SetConnectedPathname(string pathname)
        {
            if (!FileHelpers.IsFullyQualified(pathname))
            {
                throw new ArgumentException(pathname.InDoubleQuotes() + " is not a fully-qualified path.");
            }
            if (this.SupportsRelativePaths)
            {
                var relPath = FileHelpers.MakeRelative(_pathRelativeSourceDirectory, pathname, out var success);
                if (success)
                {
                    RelativePath = relPath;
                }
                else
                {
                    RelativePath = "";
                }
            }
            else
            {
                // if there's no base, then I deem that relpath to be invalid

                RelativePath = "";
            }
            
            this.AbsolutePath = pathname;
        }

        /// <summary>
        /// Resolves the stored paths for FileSystem connections; other connection types throw
        /// NotImplementedException. The relative path, made absolute against the base, wins if it
        /// exists; otherwise an existing AbsolutePath is used. On failure, pathname still carries a
        /// best guess: AbsolutePath when there is no relative path, else the resolved relative
        /// candidate left from the first check. Example: with a relative path present and neither
        /// location existing, it returns false with the relative candidate, not AbsolutePath.
        /// </summary>
        public bool TryGetExistingPathname(out string pathname)
        {
            pathname = "";
            // A RelativePath loaded from XML is ignored when this instance has no base directory.
            bool hasRelPath = !string.IsNullOrEmpty(this.RelativePath) && this.SupportsRelativePaths;
            bool hasAbsPath = !string.IsNullOrEmpty(this.AbsolutePath);
            if (this.ConnectionType == ExternalConnectionType.FileSystem)
            {
                if (!hasRelPath && !hasAbsPath)
                {
                    pathname = "";
                    return false;
                }
                else
                {
                    if (hasRelPath)
                    {
                        pathname = FileHelpers.MakeAbsolute(_pathRelativeSourceDirectory, this.RelativePath);
                        if (FSExistsAs(pathname))
                        {
                            return true;
                        }
                    }
                    if (hasAbsPath)
                    {
                        if (FSExistsAs(this.AbsolutePath))
                        {
                            pathname = this.AbsolutePath;
                            return true;
                        }
                        else if (!hasRelPath)
                        {
                            // the relpath is invalid, so use absolute
                            // and return it even if no actual file is present

                            pathname = this.AbsolutePath;
                            return false;
                        }    
                    }
                    return false;
                }
            }
            throw new NotImplementedException();
        }
        /// <summary>
        /// Checks existence according to TargetType: FileExistsLong for files, Directory.Exists for
        /// directories. Any other target throws NotSupportedException.
        /// </summary>
        bool FSExistsAs(string path)
        {
            if (this.TargetType == ExternalConnectionTarget.File)
            {
                return Paths.FileExistsLong(path);
            }
            else if (this.TargetType == ExternalConnectionTarget.Directory)
            {
                return System.IO.Directory.Exists(path);
            }
            throw new NotSupportedException();
        }
        
        /// <summary>
        /// Produces a Connection element with a Name attribute, holding a Source element with
        /// Target, Type and an optional SubType. Source contains RelativePath and AbsolutePath
        /// children, and the root gets a Description child. Empty values are left out rather than
        /// written as empty tags.
        /// </summary>
        public XElement SaveXML()
        {
            var thisX = new XElement(XmlElementName);
            thisX.SetAttributeValue(Keys.NameAttr, this.Name);
            var srcX = new XElement(Keys.SourceTag);
            thisX.Add(srcX);
            srcX.SetAttributeValue(Keys.SourceTargetAttr, Serialize(this.TargetType));
            srcX.SetAttributeValue(Keys.SourceTypeAttr, Serialize(this.ConnectionType));
            if (!string.IsNullOrEmpty(ConnectionSubTypeName))
            {
                srcX.SetAttributeValue(Keys.SourceSubTypeAttr, ConnectionSubTypeName);
            }

            // Writes the stored paths unchanged; used when auto-correction is off, when the type
            // is not FileSystem, or when no existing location was found.
            Action saveDefault = () =>
            {
                if (this.SupportsRelativePaths && !string.IsNullOrEmpty(this.RelativePath))
                {
                    var relPathX = new XElement(Keys.RelPathTag);
                    srcX.Add(relPathX);
                    relPathX.Value = this.RelativePath;
                }
                if (!string.IsNullOrEmpty(this.AbsolutePath))
                {
                    var absPathX = new XElement(Keys.AbsPathTag);
                    srcX.Add(absPathX);
                    absPathX.Value = this.AbsolutePath;
                }
            };

            // The FileSystem check here is also what keeps TryGetExistingPathname from throwing.
            if (this.AutoCorrectPathnamesOnSave && this.ConnectionType == ExternalConnectionType.FileSystem)
            {
                // we are only going to support file system if we're doing any sort of auto correction.
                if (this.TryGetExistingPathname(out var pathname))
                {
                    // Both paths are regenerated from the found location, so a file found through
                    // its relative path gets an updated AbsolutePath in the output. This object's
                    // own properties are left as they were.
                    if (this.SupportsRelativePaths)
                    {
                        var relPathX = new XElement(Keys.RelPathTag);
                        srcX.Add(relPathX);
                        relPathX.Value = FileHelpers.MakeRelative(_pathRelativeSourceDirectory, pathname);
                    }
                    var absPathX = new XElement(Keys.AbsPathTag);
                    srcX.Add(absPathX);
                    absPathX.Value = pathname;
                }
                else
                {
                    // we failed to find any file so we'll just fallback on default save
                    saveDefault();
                }
            }
            else
            {
                saveDefault();
            }


            // Description goes under the root element, not under Source.
            if (!string.IsNullOrEmpty(this.Description))
            {
                var descriptionX = new XElement(Keys.DescTag);
                thisX.Add(descriptionX);
                descriptionX.Value = this.Description;
            }

            return thisX;

        }

        /// <summary>
        /// Reads an element written by SaveXML into this instance. Missing attributes become empty
        /// strings and fall through to the Parse defaults. If no Source element is found, the type,
        /// target and paths keep their current values. The base directory is not part of the XML
        /// and comes from the constructor.
        /// </summary>
        public void LoadXML(XElement rootX)
        {
            // Searches all descendants, not only direct children, and returns the first whose name
            // matches the key by RoughlyEquals, or null.
            XElement GetChild(XElement x, string key)
            {
                return x.Descendants()
                    .FirstOrDefault(n => n.Name.ToString().RoughlyEquals(key));
            }

            this.Name = rootX.Attribute(Keys.NameAttr)?.Value ?? "";

            var sourceX = GetChild(rootX, Keys.SourceTag);
            if (sourceX != null)
            {
                this.TargetType = ParseConnectionTarget(sourceX.Attribute(Keys.SourceTargetAttr)?.Value ?? "");
                this.ConnectionType = ParseConnectionType(sourceX.Attribute(Keys.SourceTypeAttr)?.Value ?? "");
                this.ConnectionSubTypeName = sourceX.Attribute(Keys.SourceSubTypeAttr)?.Value ?? "";

                this.RelativePath = GetChild(sourceX, Keys.RelPathTag)?.Value ?? "";
                this.AbsolutePath = GetChild(sourceX, Keys.AbsPathTag)?.Value ?? "";
            }

            this.Description = GetChild(rootX, Keys.DescTag)?.Value ?? "";
        }

    }
}
