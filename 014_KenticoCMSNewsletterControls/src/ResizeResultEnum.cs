namespace Kentico.CMS.NewsletterControls
{
    /// <summary>
    /// Possible results of resizing.
    /// </summary>
    public enum ResizeResultEnum
    {
        /// <summary>
        /// Result is not defined (detected only when invalid ResizeEventArgs object is created).
        /// </summary>
        Unknown = 0,
        /// <summary>
        /// Control was collapsed.
        /// </summary>
        Collapsed = 1,
        /// <summary>
        /// Control was expanded.
        /// </summary>
        Expanded = 2
    }
}
