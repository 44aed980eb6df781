namespace Utility
{
    /// <summary>
    /// Used to describe how we expect to handle a native resource (e.g. file)
    /// </summary>
    public enum NativeResourceMode
    {
        /// <summary>
        /// I expect to receive this resource, use it, and return it, typically very quickly
        /// </summary>
        OnLoan,

        /// <summary>
        /// I expect to open the resource when I need it, and close it as soon as I'm finished with it
        /// </summary>
        OpenOnDemand,

        /// <summary>
        /// I expect to open it, use it for an extended period, and only close it when I'm finished
        /// </summary>
        KeepOpen
    }
}
