/*
 * Adds a lookup for a child element that tries an exact name match first, then falls back to
 * comparing local names case-insensitively.
 */
using System.Linq;
using System.Xml.Linq;

namespace Utility.Systems
{
    public static class XMLExtensions
    {
        public static XElement ElementCaseInsensitive(this XElement element,  XName name)
        {
            var fnd = element.Element(name);
            // The fallback ignores the namespace and returns the first match in document order, or
            // null if there is none.
            return fnd ?? (from e in element.Elements()
                    where e.Name.LocalName.ToString().ToLowerInvariant() == name.LocalName.ToLowerInvariant()
                    select e).FirstOrDefault();
        }
    }


}
