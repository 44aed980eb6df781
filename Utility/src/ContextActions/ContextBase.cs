/*
 * Shared base for context entries, holding the display name and the enabled flag, both set at
 * construction.
 */
namespace Utility.ContextActions
{
    public abstract class ContextBase : IContextBase
    {
        public string Name { get; set; }
        public bool Enabled { get; set; }

        public ContextBase(string name, bool enabled)
        {
            Name = name;
            Enabled = enabled;
        }
    }
}
