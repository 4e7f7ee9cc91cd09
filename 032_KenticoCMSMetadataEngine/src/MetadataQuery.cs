/*
 * Holds one stored query: its SQL text, whether it runs as a plain query or a stored procedure,
 * and whether it must run in a transaction. Clone copies these three values into a new instance.
 */
namespace Kentico.CMS.MetadataEngine
{
    /// <summary>
    /// Metadata query
    /// </summary>
    public class MetadataQuery
    {
        #region "Variables"

        protected string mQueryText = null;
        /// <summary>
        /// Left unset, this is the enum's default (zero) value.
        /// </summary>
        protected MetadataQueryTypeEnum mQueryType;
        /// <summary>
        /// False unless set, so a query runs outside a transaction by default.
        /// </summary>
        protected bool mRequiresTransaction = false;

        #endregion


        #region "Properties"

        public string QueryText
        {
            get
            {
                return this.mQueryText;
            }
            set
            {
                this.mQueryText = value;
            }
        }

        public MetadataQueryTypeEnum QueryType
        {
            get
            {
                return this.mQueryType;
            }
            set
            {
                this.mQueryType = value;
            }
        }

        public bool RequiresTransaction
        {
            get
            {
                return this.mRequiresTransaction;
            }
            set
            {
                this.mRequiresTransaction = value;
            }
        }
        #endregion


        #region "Methods"

        /// <summary>
        /// Clone the query
        /// </summary>
        public MetadataQuery Clone()
        {
            // The copy shares the same text string, which is fine because .NET strings are
            // immutable.
            MetadataQuery newColumn = new MetadataQuery();

            newColumn.QueryText = this.QueryText;
            newColumn.QueryType = this.QueryType;
            newColumn.RequiresTransaction = this.RequiresTransaction;

            return newColumn;
        }
        #endregion
    }
}
