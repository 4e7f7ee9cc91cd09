namespace Kentico.CMS.CMSDesk {
    
    
    public partial class AbstractCustomFormControl {
    }
}
