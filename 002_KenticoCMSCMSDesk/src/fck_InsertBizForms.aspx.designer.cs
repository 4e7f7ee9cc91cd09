namespace Kentico.CMS.CMSDesk {
    
    
    public partial class fck_InsertBizForms {

        protected Kentico.CMS.CMSControls.QueryDataGrid QueryDataGrid1;
    }
}
