namespace Kentico.CMS.Form
{
    /// <summary>
    /// Information about a form. CMSForm.LoadForm declares a variable of this type and uses no
    /// member of it, so the class has none.
    /// </summary>
    public class FormInfo
    {
    }
}
