Imports System.Web
Imports Kentico.CMS.DataEngine
Imports Kentico.CMS.TreeEngine

''' <summary>
''' Shared helpers for pages built on the Kentico CMS engine: they read application settings, build
''' a TreeProvider bound to the current session's CMS user ID, and wrap TreeSecurityProvider
''' permission checks. GetUserID fills the session value "CMSUserID" on demand through
''' SetCurrentUserID, so every provider and permission call needs an HttpContext with session state.
''' The title and meta tag functions take an alias path from the query string or a default, and look
''' up the menu item row through GetPageInfoDR. GetPageInfoDR caches each found row under its
''' lowercased alias path, so repeated tag calls for one page share a single database query.
''' </summary>
Public Class Functions
    ''' <summary>
    ''' Gets current connection string from configuration.
    ''' </summary>
    Public Shared Function GetConnectionString() As String

        Return System.Configuration.ConfigurationSettings.AppSettings("CMSConnectionString")

    End Function


    ''' <summary>
    ''' Gets new instance of the TreeProvider.
    ''' </summary>
    Public Shared Function GetTreeProvider() As TreeProvider

        Dim providerObject As New TreeProvider

        ' The connection string is set before UserID is read because GetUserID may call
        ' SetCurrentUserID, which runs its own query.
        providerObject.Connection.ConnectionString = GetConnectionString()
        providerObject.UserID = GetUserID()

        Return providerObject
    End Function


    ''' <summary>
    ''' Gets CMSUserID from session.
    ''' </summary>
    ''' <remarks>
    ''' Following function automaticaly sets session variable
    ''' if this variable doesn't exist or contains bad value.
    ''' </remarks>
    Public Shared Function GetUserID() As Integer

        ' Or evaluates both sides. When the user name is empty, the lookup runs on every call with
        ' an empty user name.
        If (HttpContext.Current.Session("CMSUserID") Is Nothing) Or (HttpContext.Current.User.Identity.Name = "") Then
            ' set current CMSUserID
            SetCurrentUserID(HttpContext.Current.User.Identity.Name)
        End If

        ' If the lookup found no row, the session value is still Nothing, and CType turns it into
        ' 0.
        Return CType(HttpContext.Current.Session("CMSUserID"), Integer)
    End Function


    ''' <summary>
    ''' Returns path to FilesFolder.
    ''' </summary>
    Public Shared Function GetFilesPath() As String

        ' MapPath turns the configured virtual folder into a physical path on the server.
        Return HttpContext.Current.Server.MapPath(System.Configuration.ConfigurationSettings.AppSettings("CMSFilesFolder"))
    End Function


    ''' <summary>
    ''' Check current user's Per-Resource permissions.
    ''' </summary>
    ''' <param name="resourceName">Codename of resource</param>
    ''' <param name="permissionName">Permission codename</param>
    Public Shared Function IsAuthorizedPerResource(ByVal resourceName As String, ByVal permissionName As String) As Boolean

        ' Each check builds a new TreeProvider, so the session user ID is read again on every
        ' call.
        Dim securityProvider As New TreeSecurityProvider(GetTreeProvider)
        Return securityProvider.IsAuthorizedPerResource(resourceName, permissionName)

    End Function


    ''' <summary>
    ''' Check current user's Per-Node permissions.
    ''' </summary>
    ''' <param name="path">Node path</param>
    ''' <param name="permission">Permission</param>
    Public Shared Function IsAuthorizedPerNode(ByVal path As String, ByVal pathType As TreePathTypeEnum, ByVal permission As NodePermissionsEnum) As Boolean

        Dim securityProvider As New TreeSecurityProvider(GetTreeProvider)
        Return securityProvider.IsAuthorizedPerNode(path, pathType, permission)

    End Function


    ''' <summary>
    ''' Check current user's Per-Class permissions.
    ''' </summary>
    ''' <param name="className">Class name</param>
    ''' <param name="permissionName">Permission codename</param>
    Public Shared Function IsAuthorizedPerClass(ByVal className As String, ByVal permissionName As String) As Boolean

        Dim securityProvider As New TreeSecurityProvider(GetTreeProvider)
        Return securityProvider.IsAuthorizedPerClass(className, permissionName)

    End Function


    ''' <summary>
    ''' Sets selected CMSUserID to current Session object.
    ''' </summary>
    ''' <param name="userName">Current user name from Membership</param>
    Public Shared Sub SetCurrentUserID(ByVal userName As String)

        Dim generalConn As New GeneralConnection(GetConnectionString)

        ' The array is one row by three slots: the name goes in slot 0, the value in slot 1, and
        ' slot 2 is left empty.
        Dim parameters(0, 2) As Object
        parameters(0, 0) = "@UserName"
        parameters(0, 1) = userName

        Dim ds As DataSet = generalConn.ExecuteQuery("CMS.User.selectbyusername", parameters)

        ' When no user matches, the session is left unchanged, so any earlier value remains.
        If ds.Tables(0).Rows.Count > 0 Then
            HttpContext.Current.Session("CMSUserID") = ds.Tables(0).Rows(0)("UserID")
        End If

    End Sub


    ''' <summary>
    ''' Redirects to Access Denied page.
    ''' </summary>
    ''' <param name="resourceName">Resource name</param>
    ''' <param name="permissionName">Permission name</param>
    Public Shared Sub RedirectToAccessDenied(ByVal resourceName As String, ByVal permissionName As String)

        ' The one-argument Redirect also ends the current response, so code after this call does
        ' not run. The names are joined into the query string as given.
        HttpContext.Current.Response.Redirect(String.Concat("~/cmsdesk/accessdenied.aspx?resource=", resourceName, "&permission=", permissionName))

    End Sub

    Public Shared Function GetAliasPath() As String
        ' The configured base alias path is a plain prefix. For example, base "/site" and
        ' aliaspath "/news" give "/site/news".
        Return System.Configuration.ConfigurationSettings.AppSettings("CMSWebSiteBaseAliasPath") & HttpContext.Current.Request.QueryString("aliaspath")
    End Function

    Public Shared Function GetPageTitleTag(ByVal defaultAliasPath As String) As String
        Dim dr As DataRow
        Dim title As String
        ' Appending "" turns a missing query value (Nothing) into "", so a missing value and an
        ' empty one both fall back to the default path.
        If HttpContext.Current.Request.QueryString("aliaspath") & "" = "" Then
            dr = GetPageInfoDR(defaultAliasPath)
        Else
            dr = GetPageInfoDR(HttpContext.Current.Request.QueryString("aliaspath") & "")
        End If
        ' AndAlso stops before indexing a missing row. A missing row or a null column both give an
        ' empty title.
        If Not dr Is Nothing AndAlso Not dr("MenuItemPageTitle") Is DBNull.Value Then
            title = CType(dr("MenuItemPageTitle"), String)
        Else
            title = ""
        End If
        ' HtmlEncode escapes markup characters in the stored title before it is wrapped in the
        ' tag.
        Return "<title>" + HttpContext.Current.Server.HtmlEncode(title) + "</title>"
    End Function

    Public Shared Function GetPageMetaDescriptionTag(ByVal defaultAliasPath As String) As String
        Dim dr As DataRow
        Dim desc As String
        If HttpContext.Current.Request.QueryString("aliaspath") & "" = "" Then
            dr = GetPageInfoDR(defaultAliasPath)
        Else
            dr = GetPageInfoDR(HttpContext.Current.Request.QueryString("aliaspath") & "")
        End If
        If Not dr Is Nothing AndAlso Not dr("MenuItemPageDescription") Is DBNull.Value Then
            desc = CType(dr("MenuItemPageDescription"), String)
        Else
            desc = ""
        End If
        ' Doubled quotes inside the VB literal emit the attribute's quote characters.
        Return "<meta name=""description"" content=""" + HttpContext.Current.Server.HtmlEncode(desc) + """/>"
    End Function

    Public Shared Function GetPageMetaKeyWordsTag(ByVal defaultAliasPath As String) As String
        Dim dr As DataRow
        Dim kw As String
        If HttpContext.Current.Request.QueryString("aliaspath") & "" = "" Then
            dr = GetPageInfoDR(defaultAliasPath)
        Else
            dr = GetPageInfoDR(HttpContext.Current.Request.QueryString("aliaspath") & "")
        End If
        If Not dr Is Nothing AndAlso Not dr("MenuItemPageKeyWords") Is DBNull.Value Then
            kw = CType(dr("MenuItemPageKeyWords"), String)
        Else
            kw = ""
        End If
        Return "<meta name=""keywords"" content=""" + HttpContext.Current.Server.HtmlEncode(kw) + """/>"
    End Function

    Public Shared Function GetPageTags(ByVal defaultAliasPath As String) As String
        ' The output is title, keywords, then description, separated by CRLF. Each part does its
        ' own lookup, but once the first finds and caches a row, the other two read it from the
        ' cache.
        Return GetPageTitleTag(defaultAliasPath) + vbCrLf + GetPageMetaKeyWordsTag(defaultAliasPath) + vbCrLf + GetPageMetaDescriptionTag(defaultAliasPath)
    End Function

    Private Shared Function GetPageInfoDR(ByVal aliasPath As String) As DataRow
        Dim dr As DataRow
        ' The key is lowercased, so paths that differ only in case share one entry. The query
        ' still uses the path as passed, with the base alias path prefixed here.
        If HttpContext.Current.Cache("cmspageinfo_" + aliasPath.ToLower) Is Nothing Then
            Dim gc As New GeneralConnection(Functions.GetConnectionString())
            Dim miParams(0, 2) As Object
            miParams(0, 0) = "@AliasPath"
            miParams(0, 1) = System.Configuration.ConfigurationSettings.AppSettings("CMSWebSiteBaseAliasPath") & aliasPath
            Dim ds As DataSet = gc.ExecuteQuery("cms.menuitem.selectmenuitemfromaliaspath", miParams)
            If ds.Tables(0).Rows.Count > 0 Then
                Dim cacheminutes As String
                Dim nocacheminutes As Integer
                ' A missing setting means 0 minutes, so the entry expires at once. A non-numeric
                ' value makes CInt throw.
                cacheminutes = System.Configuration.ConfigurationSettings.AppSettings("CMSCachePageInfoMinutes")
                If Not cacheminutes Is Nothing Then
                    nocacheminutes = CInt(cacheminutes)
                Else
                    nocacheminutes = 0
                End If

                ' The absolute expiry is now plus the configured minutes. TimeSpan(0) means no
                ' sliding expiration.
                HttpContext.Current.Cache.Insert("cmspageinfo_" + aliasPath.ToLower, ds.Tables(0).Rows(0), Nothing, Now.AddMinutes(nocacheminutes), New TimeSpan(0))
            End If
            ' A path with no matching row is not cached, so it is queried again on every request,
            ' and Nothing is returned.
            If ds.Tables(0).Rows.Count > 0 Then
                dr = ds.Tables(0).Rows(0)
            End If
        Else
            ' The cached DataRow object itself is returned to every request that hits this key.
            dr = CType(HttpContext.Current.Cache("cmspageinfo_" + aliasPath.ToLower()), DataRow)
        End If
        Return dr
    End Function

    ''' <summary>
    ''' Returns path without first folder (it's used for mutilingual support)
    ''' </summary>
    ''' <param name="path"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function RemoveCultureFromPath(ByVal path As String) As String
        ' Appending "" turns Nothing into "", so the code below never receives a null path.
        path = path & ""
        ' The setting is trimmed and lowercased, so " True " also turns the stripping on.
        If Trim(LCase(System.Configuration.ConfigurationSettings.AppSettings("CMSUseMultilingualSupport") & "")) = "true" Then
            ' Example: "/en-us/home" splits into "", "en-us" and "home". The length of "en-us" is
            ' 5, plus 1 gives 6, and Substring(6) returns "/home". A path with no "/" has no
            ' element 1 and raises an exception.
            Return path.Substring(path.Split("/"c)(1).Length + 1)
        Else
            Return path
        End If
    End Function
End Class
