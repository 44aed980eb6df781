/*
 * Pairs a resource name with a handler to run on interaction; each constructor sets only the
 * synchronous or only the asynchronous handler, and HasInteraction is true when either is set.
 */
using System;
using System.Threading.Tasks;

namespace Utility.Search
{
   public class SearchInteraction
   {
      public Func<Task> OnInteractAsync { get; set; }
      public Action OnInteract { get; set; }
      public bool HasInteraction => this.OnInteractAsync != null
         || this.OnInteract != null;
      public string Resource { get; set; }

      public SearchInteraction(string resourceName, Action onClick)
      {
         this.Resource = resourceName;
         this.OnInteract = onClick;
      }

      public SearchInteraction(string resourceName, Func<Task> onClickAsync)
      {
         this.Resource = resourceName;
         this.OnInteractAsync = onClickAsync;
      }

   }
}
