using System;
using System.Data;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;

namespace Kentico.CMS.Form
{
    /// <summary>
    /// Base for custom field controls. The defaults hold no value, offer no other values and always
    /// pass validation.
    /// </summary>
    public class SeldaTiaUserControl : System.Web.UI.UserControl
    {
        #region "Public properties"

        public virtual object Value
        {
            get
            {
                return null;
            }
            set
            {
            }
        }

        private System.Data.DataRow mDataDR = null;

        public virtual System.Data.DataRow DataDR
        {
            get
            {
                // Held for the current request only, as a data row cannot be serialized; a missing
                // value gives null.
                return this.mDataDR;
            }
            set
            {
                this.mDataDR = value;
            }
        }

        public virtual bool Enabled
        {
            get
            {
                // Reads false when never set, so a control is disabled until Enabled is assigned.
                return Convert.ToBoolean(this.ViewState["Enabled"]);
            }
            set
            {
                this.ViewState["Enabled"] = value;
            }
        }

        #endregion


        #region "Methods"

        /// <summary>
        /// Returns the values from other fields.
        /// </summary>
        public virtual object[,] GetOtherValues()
        {
            // Null means the control supplies no extra values for other fields.
            return null;
        }


        /// <summary>
        /// Validates the control.
        /// </summary>
        public virtual bool IsValid()
        {
            return true;
        }

        #endregion
    }

}
