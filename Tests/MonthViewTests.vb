' Tests the ASPMonthView control. One web test requests the example page through the shared site.
' The other tests render the control directly: they set HttpContext.Current to a hand-built
' request and call ViewSource. They check the wrapping divisions and the day links for the month
' in the MV query value, where a month is shorter than the day, and the fallback to StartDate or
' today.
Imports System.Globalization
Imports VASPMVv501net

<Collection("Web")>
Public Class ExamplePageTests

    Private ReadOnly m_Site As WebSite

    Public Sub New(ByVal site As WebSite)
        m_Site = site
    End Sub

    <Fact>
    Public Sub ExamplePageShowsTheMonthOfTheQueryAndTheStartDate()
        ' The MV value here is in ISO form, 2025-07-15.
        Dim Page As String = WebSite.Body(m_Site.Get(WebSite.ExampleUrl & "Example.aspx?MV=2025-07-15"))
        Assert.Contains(New Date(2025, 7, 1).ToString("MMMM"), Page)
        ' The next-month link keeps the day of the month: 15 July leads to 15 August.
        Assert.Contains("HREF=""/Example.aspx?MV=" & CStr(New Date(2025, 8, 15)), Page)
        ' The second calendar has no MV2 value, shows its StartDate and posts back through the form.
        Assert.Contains("javascript:document.Form1.action='/Example.aspx?MV2=" & CStr(New Date(2024, 3, 1)), Page)
    End Sub

End Class

Public Class MonthViewTests

    ' Renders the calendar to a string for a request with that query, as ViewSource does.
    Private Shared Function Source(ByVal query As String, Optional ByVal startDate As String = "") As String
        ' SimpleWorkerRequest gives the control a Request with this query and page path; the page
        ' output goes to a StringWriter that is never read.
        HttpContext.Current = New HttpContext(New Hosting.SimpleWorkerRequest("/", Path.GetTempPath(), "Example.aspx", query, New StringWriter()))
        ' The control is placed in a form with ID Form1, as on the example page.
        Dim Form As New System.Web.UI.HtmlControls.HtmlForm() With {.ID = "Form1"}
        ' An empty StartDate leaves the control with no start date to fall back on.
        Dim Calendar As New ASPMonthView() With {.StartDate = startDate}
        Form.Controls.Add(Calendar)
        Return Calendar.ViewSource()
    End Function

    ''' <summary>
    ''' The date is built with CStr, as in the control's links, so the expected text holds in
    ''' whatever culture the tests run.
    ''' </summary>
    Private Shared Function Link(ByVal day As Date) As String
        Return "HREF=""/Example.aspx?MV=" & CStr(day) & """"
    End Function

    <Fact>
    Public Sub ViewSourceShowsTheMonthOfTheQueryInsideItsDivisions()
        Dim Html As String = Source("MV=" & CStr(New Date(2025, 7, 15)))
        Assert.StartsWith("<div id=mv_vis ><div id=mv_pos ><TABLE", Html)
        Assert.EndsWith("</div></div>", Html)
        Assert.Contains(Link(New Date(2025, 7, 31)), Html)
        ' Swapping "&Circle=" for a quote lets a 15 June link that carries a Circle parameter
        ' still match Link's closing quote.
        Assert.Contains(Link(New Date(2025, 6, 15)), Html.Replace("&Circle=", """"))
        ' From the 31st, the days of a shorter month beside it link to their own dates.
        Assert.Contains(Link(New Date(2024, 2, 29)), Source("MV=" & CStr(New Date(2024, 3, 31))))
        Assert.Contains(Link(New Date(2024, 2, 3)), Source("MV=" & CStr(New Date(2024, 1, 31))))
    End Sub

    <Fact>
    Public Sub WithoutADateTheStartDateOrTodayIsShown()
        ' "notadate" does not parse, so StartDate 1 February 2024 is shown, and its last day is
        ' the 29th of that leap year.
        Assert.Contains(Link(New Date(2024, 2, 29)), Source("MV=notadate", CStr(New Date(2024, 2, 1))))
        ' Today's last day is computed at run time, so the test holds on any date.
        Dim LastDay As New Date(Today.Year, Today.Month, Date.DaysInMonth(Today.Year, Today.Month))
        Assert.Contains(Link(LastDay), Source("MV=notadate"))
    End Sub

End Class
