' Tests the management console in two ways. The web class requests pages from the running site
' with chosen Accept-Language headers and checks the localized expiry and not-found messages, the
' localized default domain written to the data file, and the caching headers. The logic class
' builds GMSUIResourceUtility and ReportFilterLogic directly over resource managers loaded from
' the Intl assembly. It checks how the culture is picked, the filter definitions and their packed
' string form, the comparator lists and the drop-down values.
Imports System.Resources
Imports System.Web.UI.WebControls
Imports Groove.Management.Server
Imports Microsoft.GrooveManagementServer.UI
Imports Microsoft.GrooveManagementServer.UI.Controls

''' <summary>
''' Joining the "Web" collection shares one WebSite fixture, so the server starts once for all web
''' tests, and xUnit runs the tests of one collection one after another.
''' </summary>
<Collection("Web")>
Public Class ConsoleWebTests

    Private ReadOnly m_Site As WebSite

    ''' <summary>
    ''' xUnit passes in the collection's shared WebSite instance.
    ''' </summary>
    Public Sub New(ByVal site As WebSite)
        m_Site = site
    End Sub

    <Fact>
    Public Sub AnyPageEndsOnTheExpiryMessageInTheBrowserLanguage()
        ' "de-DE" is the first language, and lower-cased it becomes "de-de"; the German expiry
        ' text below shows the console supports it.
        Dim German As HttpWebResponse = m_Site.Get(WebSite.ConsoleUrl & "default.aspx", "de-DE,en;q=0.5")
        ' Every page redirects to error.aspx while the beta counts as expired, and Get follows
        ' that redirect, so ResponseUri is the final error page.
        Assert.EndsWith("/GMS/error.aspx", German.ResponseUri.AbsolutePath)
        Assert.Contains("Diese Betaversion von Verwaltungskonsole ist abgelaufen.", WebSite.Body(German))
        ' A second page in an unsupported language, "fr", falls back to the default en-US text.
        Assert.Contains("This beta version of Management Console has expired.", WebSite.Body(m_Site.Get(WebSite.ConsoleUrl & "reports.aspx", "fr")))
        Assert.Contains("This beta version of Management Console has expired.", WebSite.Body(m_Site.Get(WebSite.ConsoleUrl & "default.aspx")))

        ' Application_Start localized the stand-in's default domain from the resources.
        Dim Data As String = File.ReadAllText(Path.Combine(WebSite.ConsoleRoot, "App_Data", "GMSData.xml"))
        ' The fixture deleted this file before startup, so this content was written when the site
        ' localized the first domain and saved its data.
        Assert.Contains("<Name>Default Domain</Name>", Data)
        ' The cleared flag keeps later starts from localizing the domain again.
        Assert.Contains("<NeedsLocalization>false</NeedsLocalization>", Data)
    End Sub

    ''' <summary>
    ''' %5C is the URL-encoded backslash; "de-DE" selects the German not-found text.
    ''' </summary>
    <Fact>
    Public Sub BackslashInThePathGivesTheLocalizedNotFoundText()
        ' "error.aspx" in the path lets the request past the expiry check to the path check.
        Assert.Contains("Die angeforderte Seite wurde nicht gefunden.", WebSite.Body(m_Site.Get(WebSite.ConsoleUrl & "x%5Cerror.aspx", "de-DE")))
    End Sub

    <Fact>
    Public Sub OnlyTheResponseThatStartsASessionForbidsCaching()
        ' One container for both requests carries the session cookie of the first response into
        ' the second, so both belong to the same session.
        Dim Cookies As New CookieContainer()
        Dim First As HttpWebResponse = m_Site.Get(WebSite.ConsoleUrl & "error.aspx", Nothing, Cookies)
        Assert.Equal("no-cache", First.Headers("Cache-Control"))
        Assert.Contains("no-cache", First.Headers("Pragma"))
        ' Closing each response frees its connection for the next request.
        First.Close()
        Dim Second As HttpWebResponse = m_Site.Get(WebSite.ConsoleUrl & "error.aspx", Nothing, Cookies)
        Assert.Null(Second.Headers("Pragma"))
        Second.Close()
    End Sub

End Class

Public Class ConsoleLogicTests

    ''' <summary>
    ''' The keys are the prefixes that GetString splits off at the first dot, such as "Errors" in
    ''' "Errors.ERROR_BETAEXPIRED".
    ''' </summary>
    Private Shared Function Resources() As Hashtable
        Dim Managers As New Hashtable()
        For Each Name As String In New String() {"Common", "Errors", "Data"}
            Managers.Add(Name, New ResourceManager("Microsoft.GrooveManagementServer.UI.Intl." & Name, Reflection.Assembly.Load("Microsoft.GrooveManagementServer.UI.Intl")))
        Next
        Return Managers
    End Function

    ''' <summary>
    ''' The entries are lower-case because the constructor lower-cases each browser tag before
    ''' looking it up.
    ''' </summary>
    Private Shared ReadOnly Cultures As New ArrayList(New String() {"de-de"})

    <Fact>
    Public Sub ResourceUtilityTakesTheFirstSupportedBrowserLanguage()
        ' "fr-FR" becomes "fr-fr", which is not listed; "de-DE;q=0.8" loses its weight and becomes
        ' "de-de", which is listed, so the loop stops there.
        Dim German As New GMSUIResourceUtility(New String() {"fr-FR", "de-DE;q=0.8"}, Resources(), Cultures)
        Assert.Equal("de-de", German.CultureName)
        ' The application name is the single argument placed into the expiry message.
        Assert.Equal("Diese Betaversion von Verwaltungskonsole ist abgelaufen.", German.GetCultureFormattedString("Errors.ERROR_BETAEXPIRED", German.GetString("Common.ApplicationName")))
        ' With no listed language the culture stays at the en-US default.
        Assert.Equal("en-US", New GMSUIResourceUtility(New String() {"fr-FR"}, Resources(), Cultures).CultureName)
        Assert.Equal("en-US", New GMSUIResourceUtility(Resources(), Cultures).CultureName)
    End Sub

    <Fact>
    Public Sub FilterDefinitionsOrderRequiredFiltersAndSurviveTheirPackedForm()
        Dim Logic As New ReportFilterLogic(New GMSReportManager(), New GMSUIResourceUtility(Resources(), Cultures))
        ' This loads report type 1 at server level, whose rows GMSReportManager.ReportFilters
        ' selects from the ReportFilter table; the returned packed text is reused below.
        Dim Packed As String = Logic.LoadFilterDefinitionsFromSQL(1, GMSReportLevels.GMSReportableLevel_Server)
        Assert.Equal(6, Logic.FilterDefs.Length)
        Assert.Equal(New String() {"Domain Name", "Member Status"}, Array.ConvertAll(Logic.RequiredFilterDefs, Function(f) f.SQLName))
        Assert.Equal(1, Logic.GetDependentRequiredFilter(0))
        ' A RequiredOrder of -1 is what the test expects for a filter outside the required list.
        Assert.Equal(-1, Logic.FilterDefs(2).RequiredOrder)

        ' A fresh instance rebuilt only from the packed text has to reproduce the names, the
        ' dependencies and the required order.
        Dim Unpacked As New ReportFilterLogic(New GMSReportManager(), New GMSUIResourceUtility(Resources(), Cultures))
        Unpacked.LoadFilterDefinitionsFromString(Packed)
        Assert.Equal(6, Unpacked.FilterDefs.Length)
        Assert.Equal(Logic.FilterDefs(1).LocalizedName, Unpacked.FilterDefs(1).LocalizedName)
        Assert.Equal(Logic.FilterDefs(1).DependsOn, Unpacked.FilterDefs(1).DependsOn)
        Assert.Equal(1, Unpacked.GetDependentRequiredFilter(0))

        ' A report whose filters are all required leaves the field selector empty.
        Dim RequiredOnly As New ReportFilterLogic(New GMSReportManager(), New GMSUIResourceUtility(Resources(), Cultures))
        ' The text is kept up to and including its first semicolon.
        RequiredOnly.LoadFilterDefinitionsFromString(Packed.Substring(0, Packed.IndexOf(";"c) + 1))
        Assert.Equal(ReportFilterLogic.FilterTypes.NotDefined, RequiredOnly.LoadFieldSelector(New DropDownList()))
    End Sub

    <Fact>
    Public Sub ComparatorsFollowTheFieldType()
        Dim Logic As New ReportFilterLogic(New GMSReportManager(), New GMSUIResourceUtility(Resources(), Cultures))
        ' The same list is refilled three times; the count of 5 after the Int load shows that each
        ' load replaces the items instead of appending to them.
        Dim List As New DropDownList()
        Logic.LoadComparatorSelector(List, ReportFilterLogic.FilterTypes.DateTimeWithNulls)
        Assert.Equal(5, List.Items.Count)
        ' Each comparator value is a pattern: {0} takes the field name and xxx marks where the
        ' entered value goes.
        Assert.Equal("(({0} IS NOT NULL) AND ({0} < 'xxx 00:00:00'))", List.Items(1).Value)
        Assert.Equal("{0} IS NULL", List.Items(4).Value)
        Logic.LoadComparatorSelector(List, ReportFilterLogic.FilterTypes.Text)
        Assert.Equal("LIKE 'xxx%'", List.Items(1).Value)
        Logic.LoadComparatorSelector(List, ReportFilterLogic.FilterTypes.Int)
        Assert.Equal(5, List.Items.Count)
        Logic.LoadComparatorSelector(List, ReportFilterLogic.FilterTypes.DropDown)
        Assert.Equal("= 'xxx'", List.Items.Item(0).Value)
    End Sub

    <Fact>
    Public Sub CodedDropDownValuesAreLocalizedAndNamesAreNot()
        Dim Logic As New ReportFilterLogic(New GMSReportManager(), New GMSUIResourceUtility(Resources(), Cultures))
        ' Domain "" keeps the rows that have no DomainGuid, plus any whose DomainGuid is an empty
        ' string.
        Dim Status As DataView = Logic.GetDropDownFilterValues(ReportFilterLogic.DropDownTypes.MemberStatus, "")
        Dim Values As New Collections.Generic.List(Of String)
        For Each Row As DataRow In Status.Table.Rows
            Values.Add(CStr(Row(0)))
        Next
        ' No browser languages were given, so the culture is en-US and the coded values come back
        ' in English.
        Assert.Contains("Deleted", Values)
        Assert.Contains("Migrated", Values)
        Assert.Contains("Active", Values)
        ' Row 1, the second domain name, comes back as stored.
        Assert.Equal("Sales", Logic.GetDropDownFilterValues(ReportFilterLogic.DropDownTypes.DomainNames, "").Table.Rows(1)(0))
    End Sub

End Class
