namespace Kentico.CMS.CMSDesk {
    
    
    public partial class menu_h {
    }
}
