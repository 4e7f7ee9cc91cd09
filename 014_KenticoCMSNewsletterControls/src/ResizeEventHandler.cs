namespace Kentico.CMS.NewsletterControls
{
    /// <summary>
    /// Handles events of the dialog resizing (expanding or collapsing).
    /// </summary>
    public delegate void ResizeEventHandler(object sender, ResizeEventArgs e);
}
