namespace Kentico.CMS.CMSDesk
{
    /// <summary>
    /// SQL Server authentication mode.
    /// </summary>
    public enum SQLServerAuthenticationModeEnum : int
    {
        /// <summary>
        /// These values are numeric, so renumbering changes how any stored integer maps to a mode.
        /// </summary>
        SQLServerAuthentication = 0,
        WindowsAuthentication = 1
    }
}
