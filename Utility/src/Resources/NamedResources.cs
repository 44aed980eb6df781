/*
 * Resource name strings grouped by context. General holds context-free names that equal their own
 * identifiers, so General.Save is "Save". Folder names are prefixed with the folder base, giving
 * "Folder.Search" and "Folder.AddNew". File.Save is plain "Save".
 */
namespace Utility.Resources
{
    public static class NamedResources
    {
        /// <summary>
        /// General, context-free names. E.g. File.Save has a different context than Language.Save
        /// </summary>
        public static class General
        {
            #region General actions
            /// <summary>
            /// Each value comes from nameof, so renaming a field also changes the resource string
            /// it stands for.
            /// </summary>
            public static readonly string Cut = nameof(Cut);
            public static readonly string Copy = nameof(Copy);
            public static readonly string Paste = nameof(Paste);
            public static readonly string Delete = nameof(Delete);
            public static readonly string Remove = nameof(Remove);
            public static readonly string Add = nameof(Add);
            public static readonly string Import = nameof(Import);
            public static readonly string Back = nameof(Back);
            public static readonly string Forward = nameof(Forward);
            public static readonly string Undo = nameof(Undo);
            public static readonly string Redo = nameof(Redo);
            #endregion
            #region File actions
            public static readonly string Save = nameof(Save);
            public static readonly string SaveAll = nameof(SaveAll);
            public static readonly string Reload = nameof(Reload);
            #endregion
            #region Media actions
            public static readonly string Play = nameof(Play);
            public static readonly string Pause = nameof(Pause);
            #endregion
            #region Additional actions
            public static readonly string Search = nameof(Search);
            public static readonly string WebSearch = nameof(WebSearch);
            #endregion

        }

        /// <summary>
        /// Resource names associated with files
        /// </summary>
        public static class File
        {
            /// <summary>
            /// Interpolating a single nameof yields just "File", and Base holds that context
            /// prefix.
            /// </summary>
            public static readonly string Base = $"{nameof(File)}";
            /// <summary>
            /// This value has no prefix, so it equals General.Save and not "File.Save".
            /// </summary>
            public static readonly string Save = nameof(Save);

        }
        /// <summary>
        /// Resource names associated with folders
        /// </summary>
        public static class Folder
        {
            public static readonly string Base = $"{nameof(Folder)}";
            /// <summary>
            /// Static initializers run in textual order, so Base must stay above this line. If Base
            /// were placed below, it would still be null here and this name would become ".Search".
            /// </summary>
            public static readonly string Search = $"{Base}.{nameof(Search)}";
            public static readonly string AddNew = $"{Base}.{nameof(AddNew)}";
        }
    }
}
