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
            // The test applies to the type described by "other"; a null argument gives false.
            return other != null && typeof(T).IsAssignableFrom(other);
        }
    }
}
