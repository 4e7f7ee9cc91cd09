/*
 * Numeric codes for the two provider kinds: SQL and OLE DB.
 */
using Microsoft.VisualBasic;

namespace Kentico.CMS.DataEngine {
    public enum ProviderTypeEnum {
        SQLProvider = 1,
        OLEDBProvider = 2
    }
}
