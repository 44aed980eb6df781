namespace Utility.ContextActions
{
    /// <summary>
    /// Creates a visualized non-selectable element.
    /// </summary>
    public class ContextLabel : ContextBase
    {
        /// <summary>
        /// Always created disabled.
        /// </summary>
        public ContextLabel(string name) : base(name, false)
        {
        }
    }
}
