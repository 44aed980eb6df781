/*
 * Case-insensitive map from names to resources of one type that answers unknown names with a
 * default and merges maps so later entries win.
 */
using System;
using System.Collections.Generic;

namespace Utility.Resources
{
   public class NamedResourceMap<T> : IEnumerable<KeyValuePair<string, T>>
   {
      private readonly Dictionary<string, T> _res;
      public T DefaultResource { get; set; }
      public T this[string s]
      {
         get
         {
            if (_res.TryGetValue(s, out var res))
            {
               return res;
            }
            // A missing name returns DefaultResource instead of throwing.
            return DefaultResource;
         }
         set
         {
            _res[s] = value;
         }
      }
      public NamedResourceMap()
      {
         // Ordinal ignore-case, so "Icon" and "icon" are one entry.
         _res = new Dictionary<string, T>(StringComparer.OrdinalIgnoreCase);
      }
      public NamedResourceMap<T> Merge(NamedResourceMap<T> other)
      {
         var result = new NamedResourceMap<T>();
         // Import order makes other's entries overwrite this map's on equal names; the new map's
         // DefaultResource is not copied from either.
         result.Import(this);
         result.Import(other);
         return result;
      }
      public void Import(NamedResourceMap<T> other)
      {
         foreach (var kvp in other)
         {
            this[kvp.Key] = kvp.Value;
         }
      }
      public IEnumerator<KeyValuePair<string, T>> GetEnumerator()
      {
         return _res.GetEnumerator();
      }

      System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
      {
         return _res.GetEnumerator();
      }
   }
}
