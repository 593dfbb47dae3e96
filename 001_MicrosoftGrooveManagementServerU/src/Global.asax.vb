' Sets up and serves the console's per-application and per-request state. At start-up it builds a
' shared map of resource managers and a list of culture names taken from the subfolders of
' /GMS/Bin/, then, if the server asks for it, writes localized default names into the first
' domain. Every request rebuilds that map if it is missing, picks a culture from the browser's
' languages, applies it to the thread and runs the beta, browser and path checks. The shared
' helpers are used by pages: they escape strings for script or file names, disable form controls
' and read the Domain, Group and Item query values that decide the report level.
Imports System
Imports System.Web
Imports System.IO
Imports System.ComponentModel
Imports System.Reflection
Imports Groove.Management.Server
Imports System.Globalization
Imports Microsoft.GrooveManagementServer.UI.Controls
Imports System.Threading
Imports System.Resources

Public Class [Global]
    Inherits System.Web.HttpApplication

    ''' <summary>
    ''' Set only in Application_Start; each other HttpApplication instance leaves this field unset.
    ''' </summary>
    Private GMSServer As GMSServer

    ''' <summary>
    ''' Shared across all requests; nothing in this class assigns it, and the ServerGUID property
    ''' reads the SiteGuid value from the server instead.
    ''' </summary>
    Protected Shared m_ServerGUID As System.Guid
    ''' <summary>
    ''' Holds only the most recent unhandled error of the whole application, so each later error
    ''' overwrites it, whichever user or request raised it.
    ''' </summary>
    Protected Shared m_LastError As System.Exception

    ''' <summary>
    ''' Keyed by the short resource names listed in LoadResourceManagers (for example "Errors"),
    ''' each mapping to the manager for the matching resource set in the Intl assembly.
    ''' </summary>
    Public Shared ResourceManagerCollection As Hashtable
    ''' <summary>
    ''' Lower-cased folder names under /GMS/Bin/, used as the cultures the resource utility may
    ''' choose from.
    ''' </summary>
    Public Shared SupportedCultureCollection As ArrayList

    Private Const RESOURCE_ASSEMBLY As String = "Microsoft.GrooveManagementServer.UI.Intl"

    Private components As System.ComponentModel.IContainer

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    ''' <summary>
    ''' The numbers are not consecutive and three of them are negative or skip values (Deleted = -1,
    ''' PendingMigration = 5, Migrated = -3), so converting to or from integers depends on these
    ''' exact values.
    ''' </summary>
    Public Enum MemberStatus
        All = 0
        Pending = 1
        Active = 2
        Disabled = 3
        Deleted = -1
        PendingMigration = 5
        Migrated = -3
    End Enum

    Public Enum ModalDialogTypes
        PasswordReset = 0
        ServerProperties = 1
        AdministratorProperties = 2
        Policy_AdvancedInstall = 3
        Policy_CustomInstall = 4
        Member_Move = 5
        LicenseGroup_AddLicense = 6
        LicenseGroup_DeleteLicense = 7
        LicenseGroup_DeleteGroup = 8
        Policy_CustomPasswordReset = 9
        MoveDataRecoveryKeyToFileConfirmation = 10
        Policy_UsageItemDialog = 11
        ExportRecords = 12
        License_NonDomainMembersManagement = 13
        Policy_DataRecoveryForLegacyClients = 14
        Select_Group = 15
        DatePicker = 16
        EditReportFilter = 17
        AddOnsiteRelay = 18
        AddHostedRelay = 19
        AddXMPPProxy = 20
        AdministratorPreferences = 21
        ChangeDomainKeyPassword = 22
        MoveDataRecoveryKeyToServer = 23
        MigrateMember = 24
        StopMemberMigration = 25
        Relay_ExportKeyConfirm = 26
        Policy_AccountLockoutNotification = 27
        ChangeMasterKeyPassword = 28
    End Enum

    Public Enum RBACRoles
        ServerAdministrator = 1
        DomainAdministrator = 2
        MemberAdministrator = 3
        LicenseAdministrator = 4
        ReportAdministrator = 5
        SupportAdministrator = 6
    End Enum

    ''' <summary>
    ''' Each value is a distinct bit, so levels can be added together: 3 means ShowCultureInfo plus
    ''' ShowCurrentAdmin.
    ''' </summary>
    Public Enum DebugLevels
        Off = 0
        ShowCultureInfo = 1
        ShowCurrentAdmin = 2
        ShowRawPolicyButton = 4
        ShowGridExceptions = 8
    End Enum

    ''' <summary>
    ''' Runs once per application start, before any Application_BeginRequest, so the resource map is
    ''' normally ready for the first request.
    ''' </summary>
    Public Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the application is started
        GMSServer = GMSServer.Instance()

        ' Set up the hash table of resource managers.
        LoadResourceManagers()

        ' The localization step runs only when the server reports that the first domain still
        ' needs it, so the default names are written once and not on every start.
        If GMSServer.DoesFirstDomainNeedsLocalization() Then
            ' Built without browser languages because no user request decides the culture at
            ' start-up.
            Dim ResourceUtil As New GMSUIResourceUtility(ResourceManagerCollection, SupportedCultureCollection)
            Dim Administrator As GMSUIAdministrator
            Administrator = New GMSUIAdministrator(Nothing, "")

            '*****************
            'One time database update after the upgrade to version 4.0 to localize the default value for the default domain
            '*****************
            Call GMSServer.LocalizeDefaultDomain(Administrator.Name, ResourceUtil.GetString("Domains.DefaultValues_DefaultName"), ResourceUtil.GetString("Domains.DefaultValues_DefaultLGDesc"), ResourceUtil.GetString("Domains.DefaultValues_DefaultRSGDesc"), ResourceUtil.GetString("Domains.DefaultValues_DefaultIPGDesc"), ResourceUtil.GetString("Domains.DefaultValues_DefaultDPGDesc"))

            ResourceUtil = Nothing

        End If

    End Sub

    ''' <summary>
    ''' Replaces both shared collections with new ones, so calling it again discards any earlier
    ''' managers and culture list.
    ''' </summary>
    Private Sub LoadResourceManagers()
        ResourceManagerCollection = New Hashtable
        SupportedCultureCollection = New ArrayList(20)

        ' Sixteen base names, none repeated; Hashtable.Add throws on a duplicate key, so a new
        ' name added here must be unique.
        Dim ResourceNames As String() = New String() {"Site", "Data", "Common", "Errors", "Dialog", "Domains", "Email", "Groups", "LDAP", "Licenses", "Members", "Policy", "RBAC", "Relay", "Reports", "AuditLog"}
        Dim ResourceName As String
        For Each ResourceName In ResourceNames
            Dim rm As New ResourceManager("Microsoft.GrooveManagementServer.UI.Intl." & ResourceName, GetResourcesAssembly())
            ResourceManagerCollection.Add(ResourceName, rm)
        Next

        ' Follows the .NET layout in which satellite resource assemblies sit in culture-named
        ' subfolders; any other subfolder of Bin is also listed as a culture.
        Dim directory As DirectoryInfo = New DirectoryInfo(HttpContext.Current.Request.MapPath("/GMS/Bin/"))
        Dim directories As DirectoryInfo() = directory.GetDirectories
        Dim dirinfo As DirectoryInfo
        For Each dirinfo In directories
            ' Names are lower-cased here, so a folder "de-DE" is stored as "de-de".
            SupportedCultureCollection.Add(dirinfo.Name.ToLower)
        Next
    End Sub

    Private Function GetResourcesAssembly() As Assembly
        Return Assembly.Load(RESOURCE_ASSEMBLY)
    End Function


    ''' <summary>
    ''' Turns any failure of GMSServer.Instance into an ApplicationException with a fixed message,
    ''' dropping the original exception.
    ''' </summary>
    Private Sub CheckDatabaseIsAlive()
        Try
            Dim server As GMSServer = GMSServer.Instance
        Catch dbException As Exception
            Throw New ApplicationException("Database Connection Error")
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the shared resource map only when it is Nothing; otherwise each request reuses the
    ''' one built at start-up.
    ''' </summary>
    Public Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
        If ResourceManagerCollection Is Nothing Then
            LoadResourceManagers()
        End If

        Dim ResourceUtil As GMSUIResourceUtility = Nothing


        ' Without an Accept-Language header UserLanguages is Nothing, so the constructor that
        ' takes no language list is used.
        If (Request.UserLanguages Is Nothing) Then
            ResourceUtil = New GMSUIResourceUtility(ResourceManagerCollection, SupportedCultureCollection)
        Else
            ResourceUtil = New GMSUIResourceUtility(Request.UserLanguages, ResourceManagerCollection, SupportedCultureCollection)
        End If

        ' Both the UI culture and the formatting culture are set before the checks, so anything
        ' thrown by them and the page that follows run under the chosen culture.
        Thread.CurrentThread.CurrentUICulture = New CultureInfo(ResourceUtil.CultureName)
        Thread.CurrentThread.CurrentCulture = New CultureInfo(ResourceUtil.CultureName)

        ' Any exception thrown here ends the request before the page runs and is recorded by
        ' Application_Error.
        CheckApplicationRequirements(ResourceUtil)
    End Sub


    Public Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)
        'We disable the authentication logic for the time being
    End Sub


    ''' <summary>
    ''' Saves the error for LastError; it does not clear it, so normal error handling still goes on.
    ''' </summary>
    Public Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when an error occurs
        m_LastError = Server.GetLastError()
    End Sub

    ''' <summary>
    ''' After shutting down the server object and clearing the resource map it kills its own worker
    ''' process, so no code placed after Kill would run.
    ''' </summary>
    Public Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the application ends
        GMSServer.Shutdown()

        ResourceManagerCollection.Clear()

        Dim ProcessToKill As System.Diagnostics.Process

        ProcessToKill = System.Diagnostics.Process.GetCurrentProcess()

        ProcessToKill.Kill()
    End Sub


    ''' <summary>
    ''' These headers are added only on the response that starts a session, not on later responses.
    ''' </summary>
    Public Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        System.Web.HttpContext.Current.Response.Expires = 0
        System.Web.HttpContext.Current.Response.AddHeader("Cache-Control", "no-cache")
        System.Web.HttpContext.Current.Response.AddHeader("Pragma", "no-cache")
        ' Mono writes Cache-Control from the cache policy alone once Expires has made one.
        System.Web.HttpContext.Current.Response.Cache.SetCacheability(HttpCacheability.NoCache)

        ' Fires when the session is started
    End Sub

    Public Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the session ends
    End Sub

    ''' <summary>
    ''' Three checks in order: beta expiry, browser support, then request path; the first to fail
    ''' throws, so later checks do not run.
    ''' </summary>
    Public Sub CheckApplicationRequirements(ByVal GMSResourceUtil As GMSUIResourceUtility)
        Dim ErrorMessage As String = String.Empty

        ' Both the beta and browser checks are skipped when the path or query contains
        ' "error.aspx", so that page can still be shown under either condition.
        If GMSServer.Instance.IsBetaExpired() Then
            ' Make sure we are not already on that page, because if we are already on that page, we will have an infinate redirect loop.
            If (Request.Url.PathAndQuery.IndexOf("error.aspx") < 0) Then
                ErrorMessage = GMSResourceUtil.GetCultureFormattedString("Errors.ERROR_BETAEXPIRED", GMSResourceUtil.GetString("Common.ApplicationName"))
                Throw New Exception(ErrorMessage)
            End If
        End If

        ' A browser fails here unless IsSafeBrowser accepts it; see that function for the exact
        ' rule.
        If (IsSafeBrowser(Context.Request.Browser) = False) Then
            ' Make sure we are not already on that page, because if we are already on that page, we will have an infinate redirect loop.
            If (Request.Url.PathAndQuery.IndexOf("error.aspx") < 0) Then
                ErrorMessage = GMSResourceUtil.GetCultureFormattedString("Errors.ERROR_NOFRAMES", GMSResourceUtil.GetString("Common.ApplicationName"))
                Throw New Exception(ErrorMessage)
            End If
        End If

        ' Validate the user-provided path does not provide access to files outside the web site root directory.
        If ((Request.Path.IndexOf("\"c) >= 0) Or (Path.GetFullPath(Request.PhysicalPath) <> Request.PhysicalPath)) Then
            ' Reached when the path holds a backslash or when GetFullPath normalizes PhysicalPath
            ' into a different string; Or evaluates both parts, so GetFullPath runs even when a
            ' backslash was found.
            ErrorMessage = GMSResourceUtil.GetString("Errors.ERROR_404")
            Throw New HttpException(404, ErrorMessage)
        End If

    End Sub


    ''' <summary>
    ''' Returns the absolute URL up to, but not including, "ManagementServer.aspx"; if that text is
    ''' absent IndexOf gives -1 and Substring throws.
    ''' </summary>
    Private Function GetBaseHref() As String
        Dim UrlString As String = Context.Request.Url.AbsoluteUri
        UrlString = UrlString.Substring(0, UrlString.IndexOf("ManagementServer.aspx"))
        Return UrlString
    End Function

    Public Shared ReadOnly Property ServerURL() As String
        Get
            Dim GMSServer As GMSServer

            GMSServer = GMSServer.Instance()

            Return GMSServer.Item("SiteURL").ToString()
        End Get
    End Property

    Public Shared ReadOnly Property ActivationServer() As String
        Get
            Dim GMSServer As GMSServer
            Dim ActivationServerUrl As String

            GMSServer = GMSServer.Instance()

            ActivationServerUrl = GMSServer.Item("SiteURL").ToString()

            'The client registry strand needs the url to store in the MOD policy without the http and the /gms.dll. The Site has a url in the form
            'http://servername/gms/gms.dll
            ActivationServerUrl = ActivationServerUrl.Replace("http://", "")
            ActivationServerUrl = ActivationServerUrl.Replace("https://", "")
            ActivationServerUrl = ActivationServerUrl.Replace("/gms.dll", "")
            Return ActivationServerUrl
        End Get
    End Property

    ''' <summary>
    ''' Appends " - Server" to the stored SiteName, so a name "Main" gives "Main - Server".
    ''' </summary>
    Public Shared ReadOnly Property ServerName() As String
        Get
            Dim GMSServer As GMSServer

            GMSServer = GMSServer.Instance()

            Return GMSServer.StringValue("SiteName") + " - Server"
        End Get
    End Property

    Public Shared ReadOnly Property IsHosted() As Boolean
        Get
            Dim GMSServer As GMSServer

            GMSServer = GMSServer.Instance()

            Return GMSServer.BoolValue("GrooveHosted")
        End Get
    End Property

    ''' <summary>
    ''' Returns the error saved by Application_Error, or Nothing if none has been seen since
    ''' start-up.
    ''' </summary>
    Public Shared Function LastError() As Exception
        Return m_LastError
    End Function

    ''' <summary>
    ''' Returns True only for a browser named exactly "IE" with a version of at least 5.5 that
    ''' reports frames, ECMAScript 1 or later and cookies; every other combination returns False.
    ''' </summary>
    Public Shared Function IsSafeBrowser(ByVal Browser As System.Web.HttpBrowserCapabilities) As Boolean
        Dim Major As Double = -1
        Dim VersionParts() As String, VerStr As String

        Dim bool_frames As Boolean = Browser.Frames
        Dim bool_cookies As Boolean = Browser.Cookies 'True
        Dim bool_javascript As Boolean = (Browser.EcmaScriptVersion.Major >= 1) 'True
        Dim BrowserName As String = Browser.Browser

        VerStr = String.Empty
        Try
            ' Only the first two version parts are kept: "6.0.2800" becomes "6.0", and a single
            ' part such as "7" is used as is.
            VersionParts = Browser.Version.Split(".".ToCharArray)
            If VersionParts.Length > 1 Then
                VerStr = VersionParts(0) & "." & VersionParts(1)
            Else
                VerStr = VersionParts(0)
            End If
            ' Val reads leading digits and stops at the first other character, so "6.0b" gives 6
            ' and a non-numeric string gives 0.
            Major = Val(VerStr)
        Catch ex As Exception
            ' Reached only if the split fails; CDbl then throws on text it cannot parse, and that
            ' exception leaves this function.
            Major = CDbl(Browser.Version)
        End Try

        If BrowserName = "IE" Then
            If Major >= 5.5 Then
                If bool_frames Then
                    If bool_javascript Then
                        If bool_cookies Then
                            Return True
                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Escapes text for use inside a quoted script string; the order of the replacements matters.
    ''' </summary>
    Shared Function MakeJavaScriptSafeString(ByVal i_String As String) As String
        Dim ReturnString As String
        ReturnString = i_String

        ' Backslashes are doubled first so that later steps can add escapes without those being
        ' doubled too.
        ReturnString = ReturnString.Replace("\", "\\")

        ' Restores escape sequences the input already had: a literal "\n" becomes "\\n" above and
        ' is turned back into "\n" here, and "\'" is undone so the apostrophe step below escapes
        ' it once.
        ReturnString = ReturnString.Replace("\\n", "\n")
        ReturnString = ReturnString.Replace("\\r", "\r")
        ReturnString = ReturnString.Replace("\\f", "\f")
        ReturnString = ReturnString.Replace("\\t", "\t")

        ReturnString = ReturnString.Replace("\\'", "'")

        ' The CR LF pair is replaced before the single characters, so a Windows line break becomes
        ' one "\n" and not "\r" followed by another escape.
        ReturnString = ReturnString.Replace(vbCrLf, "\n")
        ReturnString = ReturnString.Replace(Chr(13), "\r")
        ReturnString = ReturnString.Replace(Chr(10), "\n")
        ReturnString = ReturnString.Replace(Chr(9), "\t")

        'Apostrophes need to be escaped because we put our quotes around javascript strings with apostrophes
        ReturnString = ReturnString.Replace("'", "\'")

        'Quotation marks need to be escaped because we put our quotes around javascript strings with quotation marks.
        ReturnString = ReturnString.Replace("""", "\""")

        'Make sure that open and close parens are escaped so that javascript does not think that it is a method call.
        ReturnString = ReturnString.Replace("(", "\(")
        ReturnString = ReturnString.Replace(")", "\)")

        Return ReturnString
    End Function

    ''' <summary>
    ''' Trims the input, replaces characters not allowed in file names with underscores, then
    ''' URL-encodes it: "My Report: Q1?" becomes "My Report_ Q1_".
    ''' </summary>
    Public Shared Function MakeFileSafeString(ByVal i_String As String) As String
        Dim ReturnString As String
        ReturnString = Trim(i_String)

        'Replace non file safe characters with underscores
        ReturnString = ReturnString.Replace("""", "_")    ' Replace a quotation mark with underscore
        ReturnString = ReturnString.Replace("*", "_")    ' Replace a star(asterisk) with underscore
        ReturnString = ReturnString.Replace("\", "_")    ' Replace a '\'(backslash) with underscore
        ReturnString = ReturnString.Replace("/", "_")    ' Replace a '/' (forwardslash) with underscore
        ReturnString = ReturnString.Replace("?", "_")    ' Replace a questionmark with underscore
        ReturnString = ReturnString.Replace("<", "_")    ' Replace a lessthan with underscore
        ReturnString = ReturnString.Replace(">", "_")    ' Replace a greaterthan with underscore
        ReturnString = ReturnString.Replace(":", "_")    ' Replace a colon with underscore
        ReturnString = ReturnString.Replace("|", "_")    ' Replace a pipe with underscore

        ' Safely convert any international characters that may force a "save as" dialog.
        ReturnString = HttpContext.Current.Server.UrlEncode(ReturnString)

        ' UrlEncode turns spaces into plus signs; turn them back into spaces so that
        ' the browser shows the phrase as it was.
        ReturnString = ReturnString.Replace("+", " ")

        ' A literal plus in the input was encoded as %2b by UrlEncode, so the replace above only
        ' turns encoded spaces back into spaces.
        Return ReturnString
    End Function

    ''' <summary>
    ''' Walks the control tree recursively; a control that has children is only searched, never
    ''' disabled itself, and only childless controls whose exact type name is in the list are
    ''' disabled.
    ''' </summary>
    Public Shared Sub DisableFormFields(ByVal ControlCollection As System.Collections.IEnumerable)
        Dim FormControl As System.Web.UI.Control
        Dim FormControlType As Type
        Dim IndividualControlType As Object

        For Each FormControl In ControlCollection
            If FormControl.HasControls Then
                DisableFormFields(FormControl.Controls)
            Else
                FormControlType = FormControl.GetType()
                ' Compares the full type name, so a subclass of one of these controls does not
                ' match and stays enabled.
                If (FormControlType.ToString() = "System.Web.UI.WebControls.Button" _
                    Or FormControlType.ToString() = "System.Web.UI.WebControls.CheckBox" _
                    Or FormControlType.ToString() = "System.Web.UI.WebControls.RadioButtonList" _
                    Or FormControlType.ToString() = "System.Web.UI.WebControls.RadioButton" _
                    Or FormControlType.ToString() = "System.Web.UI.WebControls.TextBox" _
                    Or FormControlType.ToString() = "System.Web.UI.WebControls.DropDownList" _
                    Or FormControlType.ToString() = "System.Web.UI.WebControls.CheckBoxList" _
                    Or FormControlType.ToString() = "System.Web.UI.WebControls.Label") Then
                    ' Assigning through an Object variable sets Enabled by late binding, since
                    ' Control itself has no Enabled property.
                    IndividualControlType = FormControl
                    IndividualControlType.Enabled = False
                End If
            End If
        Next
    End Sub

    ' Retrieve the transaction GUIDs from the URL
    Public Shared ReadOnly Property ServerGUID() As String
        Get
            Dim Server As GMSServer
            Server = Groove.Management.Server.GMSServer.Instance()
            ' Assigning to the property name sets its return value; a missing SiteGuid item
            ' converts to an empty string through CStr.
            ServerGUID = CStr(Server.Item("SiteGuid"))
        End Get
    End Property

    ''' <summary>
    ''' A missing Domain parameter yields Nothing, and in Visual Basic Nothing equals "", so both
    ''' missing and empty values return String.Empty.
    ''' </summary>
    Public Shared ReadOnly Property DomainGUID() As String
        Get
            Dim URLDomainGUID As String = System.Web.HttpContext.Current.Request.QueryString("Domain")
            If URLDomainGUID <> "" Then
                Return URLDomainGUID
            End If
            Return String.Empty
        End Get
    End Property

    Public Shared ReadOnly Property GroupGUID() As String
        Get
            Dim URLGroupGUID As String = System.Web.HttpContext.Current.Request.QueryString("Group")

            If URLGroupGUID <> "" Then
                Return URLGroupGUID
            End If
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Same rule as DomainGUID, for the Item parameter.
    ''' </summary>
    Public Shared ReadOnly Property ItemGUID() As String
        Get
            Dim URLItemGUID As String = System.Web.HttpContext.Current.Request.QueryString("Item")
            If URLItemGUID <> "" Then
                Return URLItemGUID
            End If
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' No Domain gives the server level; a Domain without a Group gives the group level; a Domain
    ''' with a Group gives the item level, and ItemGUID is not consulted.
    ''' </summary>
    Public Shared ReadOnly Property ReportLevel() As Groove.Management.Server.GMSReportLevels
        Get
            If DomainGUID = String.Empty Then
                Return GMSReportLevels.GMSReportableLevel_Server
            ElseIf GroupGUID = String.Empty Then
                Return GMSReportLevels.GMSReportableLevel_Group
            Else
                Return GMSReportLevels.GMSReportableLevel_Item
            End If

        End Get
    End Property

    ''' <summary>
    ''' Absent parameters become empty, so a bare request gives "Domain=&amp;Group=&amp;Item="; the
    ''' values are the decoded query values and are not encoded again.
    ''' </summary>
    Public Shared ReadOnly Property QueryString() As String
        Get
            Dim URLDomainGUID As String = System.Web.HttpContext.Current.Request.QueryString("Domain")
            Dim URLGroupGUID As String = System.Web.HttpContext.Current.Request.QueryString("Group")
            Dim URLItemGUID As String = System.Web.HttpContext.Current.Request.QueryString("Item")

            Return "Domain=" + URLDomainGUID + "&Group=" + URLGroupGUID + "&Item=" + URLItemGUID
        End Get
    End Property

End Class
