/*
 * Static helpers that compare two arrays element by element and find the smallest and largest of a
 * list of doubles in one pass.
 */
using System;
using System.Collections.Generic;

namespace Utility.Collections
{
   public static class Array
   {
      public static bool Matches(byte[] arr1, byte[] arr2)
      {
         // Reference equality runs first, so two nulls or the same array match without a loop.
         if (arr1 == arr2) return true;
         if (arr1 == null) return false;
         if (arr2 == null) return false;
         if (arr1.Length != arr2.Length) return false;
         for (int i = 0; i < arr1.Length; i++)
         {
            if (arr1[i] != arr2[i])
               return false;
         }
         return true;
      }
      public static bool Matches<T>(T[] arr1, T[] arr2) where T : struct
      {
         if (arr1 == null && arr2 == null) return true;
         if (arr1 == null) return false;
         if (arr2 == null) return false;
         if (arr1.Length != arr2.Length) return false;
         // The default comparer uses IEquatable<T> when T implements it, otherwise Equals.
         var comparer = EqualityComparer<T>.Default;
         for (var i = 0; i < arr1.Length; i++)
         {
            if (!comparer.Equals(arr1[i], arr2[i])) return false;
         }
         return true;
      }
      public static void MinMax(IList<double> arr, ref double min, ref double max)
      {
         // An empty list leaves min and max as passed in; otherwise both are reset first. Example:
         // {3, -1, 7} gives -1 and 7.
         if (arr.Count == 0) return;
         min = double.MaxValue;
         max = double.MinValue;
         for (int i = 0; i < arr.Count; i++)
         {
            var elm = arr[i];
            if (elm < min)
            {
               min = elm;
            }
            if (elm > max)
            {
               max = elm;
            }
         }
      }
   }
}
