namespace Kentico.CMS.CMSDesk {
    
    
    public partial class AdministrationTreeData {
        protected System.Web.UI.WebControls.Literal ltlRender;
    }
}
