namespace Kentico.CMS.CMSDesk {
    
    
    public partial class defaultBrowse {
    }
}
