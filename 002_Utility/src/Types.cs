namespace Utility
{
    public static class Types
    {
        /// <summary>
        /// Returns true if and only if "other" is an instance of
        /// T, or an instance of its subclass.
        /// Returns false is other is null.
        /// </summary>
        public static bool Matches<T>(System.Type other)
        {
            // The is test applies to the Type object passed in; a null argument gives false.
            return ((object)other is T);
        }
    }
}
