/*
 * Holds a search entry's title, subheading and payload, and pairs an entry with a float score.
 */
namespace Utility.Search
{
   public class SearchItem<T>
   {
      public string Title { get; set; }
      public string Subheading { get; set; }
      public T Payload { get; set; }
   }
   public class SearchResult<T>
   {
      public SearchItem<T> Item { get; set; }
      public float Score { get; set; }
   }
}
