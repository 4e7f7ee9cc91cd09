''' <summary>
''' Summary of SQLServerAuthenticationModeEnum.
''' </summary>
Public Enum SQLServerAuthenticationModeEnum
    ''' <summary>
    ''' Value 0, so an unset field selects SQL Server login.
    ''' </summary>
    SQLServerAuthentication
    WindowsAuthentication
End Enum
