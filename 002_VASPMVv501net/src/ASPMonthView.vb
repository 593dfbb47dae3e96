' Renders a month calendar as nested HTML tables, either straight to the page's HtmlTextWriter
' during Render or, through ViewSource, into a string kept in m_Source. Both paths resolve the
' wrapper style with RenderPosition, then Show writes two wrapper divs and calls CreateMonthView.
' CreateMonthView builds the navigation bar, the weekday header, the day grid padded with days of
' the neighbouring months, and a today link, raising BeforeMonthShow and AfterMonthShow around
' that work. The shown date travels in the query string under the ComponentID key and is read back
' on the next request, while an optional Circle date decides whether today's picture is used.
' Links take one of three forms chosen by ForceNavDHTML or ForceDHTML, AutoPostBack, or neither,
' and the DHTML templates take #PAGE#, #QUERYSTRING# and #MV# placeholders. Unless
' RunWithinSession is set, each render ends by dropping the request and writer references and
' disposing the control.
Option Explicit On

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.ComponentModel
Imports System.ComponentModel.Design

''' <summary>
''' Web Control Class for ASPMonthView v5.01net
''' </summary>
<Designer("VASPMVv501net.ASPMonthViewDesigner, VASPMVv501net"), ToolboxData("<{0}:ASPMonthView runat=server></{0}:ASPMonthView>")> Public Class ASPMonthView
    Inherits System.Web.UI.WebControls.WebControl

#Region "ASPMonthView v5.01 Enumerations"

    ''' <summary>
    ''' Chooses the month, weekday and today labels: mvDefault defers to the server culture through
    ''' MonthName and WeekdayName, while each other member selects a fixed table in ForceMonthName,
    ''' ForceDayName and ForceTodayName. Show switches mvDefault to mvEnglish when the user agent
    ''' contains Opera.
    ''' </summary>
    Public Enum ASPLanguageSetting
        mvDefault ' leave it to the server to use any settings (localized)
        mvFrench
        mvGerman
        mvDutch
        mvPortuguese
        mvSpanish
        mvSwedish
        mvEnglish
    End Enum
#End Region

    ''' <summary>
    ''' Raised by CreateMonthView once the last table markup has been written or appended. In
    ''' ViewSource mode m_Source then holds the full table but not yet the two closing wrapper divs,
    ''' which Show adds after CreateMonthView returns.
    ''' </summary>
    Event AfterMonthShow As System.EventHandler
    ''' <summary>
    ''' Raised after the colour, width, redirect and query string defaults are filled in and the
    ''' wrapper divs are already out, but before any table markup is built. Properties that
    ''' CreateMonthView reads later, such as colours and DHTML templates, therefore take effect in
    ''' the current render if a handler changes them.
    ''' </summary>
    Event BeforeMonthShow As System.EventHandler

    ''' <summary>
    ''' CreateMonthView raises AfterMonthShow with RaiseEvent directly, so an override of this
    ''' method is not reached during rendering; it runs only when called explicitly.
    ''' </summary>
    Protected Overridable Sub OnAfterMonthShow(ByVal e As System.EventArgs)
        RaiseEvent AfterMonthShow(Me, e)
    End Sub

    ''' <summary>
    ''' Like OnAfterMonthShow, this is bypassed by CreateMonthView, which raises BeforeMonthShow
    ''' itself.
    ''' </summary>
    Protected Overridable Sub OnBeforeMonthShow(ByVal e As System.EventArgs)
        RaiseEvent BeforeMonthShow(Me, e)
    End Sub

#Region "ASPMonthView v5.01 properties (private)"

    ' Height of render
    Private m_Height As Integer

    ' Background color of the month view
    Private m_MonthBackColor As String

    ' Show current date
    Private m_ShowToday As Boolean

    ' Highlight today's color
    Private m_HighlightTodayColor As String

    ' Week numbers tag color
    Private m_Tag As String

    ' Month title color
    Private m_TitleBackColor As String

    ' Month title foreground color
    Private m_TitleForeColor As String

    ' Trailing (forward and backward) days forecolor
    Private m_TrailingForeColor As String

    ' Width of render
    Private m_Width As Integer

    ' Redirect URL when month day is selected
    Private m_RedirectURL As String

    ' Redirect TARGET of month day is selected
    Private m_RedirectTarget As String

    ' Force use of Dynamic HTML extensions
    Private m_ForceDHTML As Boolean

    ' Javascript code in use with Current and Circle DATE variables
    Private m_DHTML As String

    ' DHTML for Navigation Arrow codes
    Private m_NavDHTML As String

    ' Force Navigation DHTML extensions
    Private m_ForceNavDHTML As Boolean

    ' ActiveServerMonthView Registered License Key
    Private m_LicenseKey As String

    ' Redirect URL when month back and forward navigation or today script is being used 
    Private m_URL As String

    ' CSS class for code
    Private m_Class As String

    ' QueryString argument to be included in the calendar URL
    Private m_QueryString As String

    ' Start showing month view for this date
    Private m_StartDate As String

    ' Multiple ASPMonthView controls are supported by providing a Key argument.
    Private m_ComponentID As String

    ' Location of the month view Images (MV_*.gif) (sometimes needed)
    Private m_ImagePath As String

    ' Replace the version control "Today" text by a user defined text
    Private m_LocalizedTodayName As String

    ' DEFAULT, FRENCH, GERMAN, SPANISH,... and possibly SERBOCROATIAN,...
    Dim m_LanguageSetting As ASPLanguageSetting

    ' define DATE strings here with their corresponding vbCOMPARE value
    Private Const sUKDate As String = "31/12/99"
    ''' <summary>
    ''' IsUS compares a formatted date against sUKDate, this pattern and sESDate; a match on any of
    ''' the three is read as a day-first server culture.
    ''' </summary>
    Private Const sDKDate As String = "31.12.99"
    Private Const sESDate As String = "31-12-99"
    Private Const sUSDate As String = "12/31/99"
    Private Const sSWDate As String = "1999-31-12"

#End Region

#Region "ASPMonthView v5.01 Methods and Properties (public)"

    ''' <summary>
    ''' Set by ViewSource and not cleared afterwards. It switches Show and CreateMonthView from
    ''' writing to the HtmlTextWriter to appending to m_Source, and while it is set, Render writes
    ''' nothing.
    ''' </summary>
    Private m_ViewSource As Boolean
    ''' <summary>
    ''' Accumulates markup in ViewSource mode. Show resets it with the opening wrapper div, so each
    ''' ViewSource call starts from a fresh buffer.
    ''' </summary>
    Private m_Source As String
    ''' <summary>
    ''' Starts True from Class_Initialize. False wraps the calendar in a div with display:none, so
    ''' the markup is still produced, only hidden.
    ''' </summary>
    Private m_Visible As Boolean
    ''' <summary>
    ''' CSS text for the mv_pos div. When it is empty at render time, RenderPosition fills it from
    ''' the control's Style, and that derived text is then kept and reused on later renders of the
    ''' same instance.
    ''' </summary>
    Private m_Position As String
    ''' <summary>
    ''' Adds previous-year and next-year arrows beside the month arrows in every navigation mode.
    ''' </summary>
    Private m_NavigateYears As Boolean
    ''' <summary>
    ''' Turns arrows, neighbouring-month days and day links into javascript that sets the form
    ''' action and triggers a postback. ForceNavDHTML takes precedence over it for arrows and
    ''' neighbouring days, and ForceDHTML does so for day cells.
    ''' </summary>
    Private m_AutoPostBack As Boolean
    ''' <summary>
    ''' When False, Render and ViewSource finish with Drop, which disposes the control after one
    ''' render.
    ''' </summary>
    Private m_RunWithinSession As Boolean
    ' ====================================================================
    Public Property RunWithinSession() As Boolean
        Get
            RunWithinSession = m_RunWithinSession
        End Get
        Set(ByVal Value As Boolean)
            m_RunWithinSession = Value
        End Set
    End Property
    ' ====================================================================
    Public Property AutoPostBack() As Boolean
        Get
            AutoPostBack = m_AutoPostBack
        End Get
        Set(ByVal Value As Boolean)
            m_AutoPostBack = Value
        End Set
    End Property
    ' ====================================================================
    Public Property NavigateYears() As Boolean
        Get
            NavigateYears = m_NavigateYears
        End Get
        Set(ByVal Value As Boolean)
            m_NavigateYears = Value
        End Set
    End Property
    ' ====================================================================
    Public Property Position() As String
        Get
            Position = m_Position
        End Get
        Set(ByVal Value As String)
            m_Position = Value
        End Set
    End Property
    ' ====================================================================
    Public Property MonthVisible() As Boolean
        Get
            ' Kept apart from the inherited Visible: hiding through this property still renders
            ' the markup, inside a display:none div.
            MonthVisible = m_Visible
        End Get
        Set(ByVal Value As Boolean)
            m_Visible = Value
        End Set
    End Property
    ' ====================================================================
    Public Property LanguageSetting() As ASPLanguageSetting
        Get
            LanguageSetting = Me.m_LanguageSetting
        End Get
        Set(ByVal Value As ASPLanguageSetting)
            Me.m_LanguageSetting = Value
        End Set
    End Property
    ' ====================================================================
    Public WriteOnly Property QueryString() As String
        Set(ByVal Value As String)
            ' Each non-blank assignment is appended with a leading &, so setting a=1 and then b=2
            ' yields &a=1&b=2. Blank values are ignored, and with no getter the stored text can
            ' only grow.
            If Not (Trim(Value) = "") Then
                Me.m_QueryString = Me.m_QueryString & "&" & Value
            End If
        End Set
    End Property
    ' ====================================================================
    Public WriteOnly Property LocalizedTodayName() As String
        Set(ByVal Value As String)
            ' Blank values are ignored, so once a name is set it cannot be reset to fall back on
            ' the language table.
            If Not (Trim(Value) = "") Then
                Me.m_LocalizedTodayName = Value
            End If
        End Set
    End Property
    ' ====================================================================
    Public Property ImagePath() As String
        Get
            ImagePath = Me.m_ImagePath
        End Get
        Set(ByVal Value As String)
            Me.m_ImagePath = Value
            ' Guarantees a trailing slash so the picture file name can be concatenated: images
            ' becomes images/. An empty path stays empty, and mv_today.gif is then referenced
            ' relative to the page.
            If (Len(m_ImagePath) > 0) Then If (Right$(m_ImagePath, 1) <> "/") Then m_ImagePath = m_ImagePath & "/"
        End Set
    End Property
    ' ====================================================================
    Public Property ComponentID() As String
        Get
            ' Key under which the shown date travels in the query string. CreateMonthView
            ' substitutes MV when it is empty, so calendars sharing a key read and write the same
            ' date parameter.
            ComponentID = Me.m_ComponentID
        End Get
        Set(ByVal Value As String)
            Me.m_ComponentID = Value
        End Set
    End Property
    ' ====================================================================
    Public Property HighlightTodayColor() As String
        Get
            ' Today's cell gets a BGCOLOR attribute only when this is non-blank; the ShowToday
            ' picture is added separately.
            HighlightTodayColor = Me.m_HighlightTodayColor
        End Get
        Set(ByVal Value As String)
            Me.m_HighlightTodayColor = Value
        End Set
    End Property
    ' ====================================================================
    Public Property ForceDHTML() As Boolean
        Get
            ' When True, day cells carry only the text from DHTML, with no HREF or TARGET, and the
            ' highlight test uses the date captured by the ShowToday block.
            ForceDHTML = Me.m_ForceDHTML
        End Get
        Set(ByVal Value As Boolean)
            Me.m_ForceDHTML = Value
        End Set
    End Property
    ' ====================================================================
    Public Property DHTML() As String
        Get
            ' Attribute text placed inside each day anchor: #MV# becomes that day's date string,
            ' #PAGE# the page path, and #QUERYSTRING# the query that selects that day.
            DHTML = Me.m_DHTML
        End Get
        Set(ByVal Value As String)
            Me.m_DHTML = Value
        End Set
    End Property
    ' ====================================================================
    Public Property ForceNavDHTML() As Boolean
        Get
            ' When True, arrow and neighbouring-month links rely on NavDHTML alone, with no HREF
            ' on the arrows.
            ForceNavDHTML = Me.m_ForceNavDHTML
        End Get
        Set(ByVal Value As Boolean)
            Me.m_ForceNavDHTML = Value
        End Set
    End Property
    ' ====================================================================
    Public Property NavDHTML() As String
        Get
            ' Attribute text placed inside every arrow anchor, with #PAGE# and #QUERYSTRING#
            ' filled in. It is appended in the href and postback modes as well, not only when
            ' ForceNavDHTML is set.
            NavDHTML = Me.m_NavDHTML
        End Get
        Set(ByVal Value As String)
            Me.m_NavDHTML = Value
        End Set
    End Property
    ' ====================================================================
    Public Property RedirectURL() As String
        Get
            ' Target page for day links only. Arrows, neighbouring-month days and the today link
            ' always use the current page path, and an empty value falls back to that path at
            ' render time.
            RedirectURL = Me.m_RedirectURL
        End Get
        Set(ByVal Value As String)
            Me.m_RedirectURL = Value
        End Set
    End Property
    ' ====================================================================
    Public Property RedirectTarget() As String
        Get
            ' Emitted as a TARGET attribute on day links in the href and postback modes; no other
            ' link receives it.
            RedirectTarget = Me.m_RedirectTarget
        End Get
        Set(ByVal Value As String)
            Me.m_RedirectTarget = Value
        End Set
    End Property
    ' ====================================================================
    Public Overrides Property CssClass() As String
        Get
            ' Stored in this class's own field instead of being passed to the inherited property,
            ' and written into the CLASS attribute of cells and anchors.
            CssClass = Me.m_Class
        End Get
        Set(ByVal Value As String)
            Me.m_Class = Value
        End Set
    End Property
    ' ====================================================================
    Public Property LicenseKey() As String
        Get
            LicenseKey = Me.m_LicenseKey
        End Get
        Set(ByVal Value As String)
            Me.m_LicenseKey = Value
        End Set
    End Property
    ' ====================================================================
    Public Property MonthWidth() As Integer
        Get
            ' Outer table width in pixels. A value of 0 becomes 180 at render, and the title cell
            ' takes this width minus 65, for example 115 for 180.
            MonthWidth = Me.m_Width
        End Get
        Set(ByVal Value As Integer)
            Me.m_Width = Value
        End Set
    End Property
    ' ====================================================================
    Public Property TrailingForeColor() As String
        Get
            TrailingForeColor = Me.m_TrailingForeColor
        End Get
        Set(ByVal Value As String)
            Me.m_TrailingForeColor = Value
        End Set
    End Property
    ' ====================================================================
    Public Property TitleForeColor() As String
        Get
            ' Colour of the title text and of the arrow glyphs.
            TitleForeColor = Me.m_TitleForeColor
        End Get
        Set(ByVal Value As String)
            Me.m_TitleForeColor = Value
        End Set
    End Property
    ' ====================================================================
    Public Property TitleBackColor() As String
        Get
            ' Also used as the font colour of the weekday header letters, not only as the
            ' background of the title row.
            TitleBackColor = Me.m_TitleBackColor
        End Get
        Set(ByVal Value As String)
            Me.m_TitleBackColor = Value
        End Set
    End Property
    ' ====================================================================
    Public Property Tag() As String
        Get
            Tag = Me.m_Tag
        End Get
        Set(ByVal Value As String)
            Me.m_Tag = Value
        End Set
    End Property
    ' ====================================================================
    Public Property ShowToday() As Boolean
        Get
            ' Adds the mv_today.gif background to today's cell. CreateMonthView switches it off
            ' for the instance when the Circle date lies in a different month from the one shown.
            ShowToday = Me.m_ShowToday
        End Get
        Set(ByVal Value As Boolean)
            Me.m_ShowToday = Value
        End Set
    End Property
    ' ====================================================================
    Public Property MonthBackColor() As String
        Get
            ' Background of the day grid and the today footer; it defaults to white when empty.
            MonthBackColor = Me.m_MonthBackColor
        End Get
        Set(ByVal Value As String)
            Me.m_MonthBackColor = Value
        End Set
    End Property
    ' ====================================================================
    Public Property MonthHeight() As Integer
        Get
            ' Written into the outer table HEIGHT and, minus 50, into the day grid HEIGHT.
            MonthHeight = Me.m_Height
        End Get
        Set(ByVal Value As Integer)
            Me.m_Height = Value
        End Set
    End Property

    ' ====================================================================
    Public Property StartDate() As String
        Get
            ' Used only when the request carries no parsable date under ComponentID, and only if
            ' IsDate accepts it; otherwise today is shown.
            StartDate = Me.m_StartDate
        End Get
        Set(ByVal Value As String)
            Me.m_StartDate = Value
        End Set
    End Property

#End Region


    ' Private
    '''<exclude />
    Private Response As HtmlTextWriter
    ''' <summary>
    ''' Both fields are assigned at the start of each render path and cleared by Drop. Show and
    ''' CreateMonthView read them, so they hold values only during rendering.
    ''' </summary>
    Private Request As HttpRequest

    ''' <exclude />
    Protected Overloads Overrides Sub Render(ByVal output As System.Web.UI.HtmlTextWriter)
        ' Kept in a field because Show and CreateMonthView write through Response instead of
        ' receiving the writer as an argument.
        Response = output
        Request = HttpContext.Current.Request
        ' After ViewSource has run on this instance, this branch writes nothing, and the markup is
        ' available only from the string that ViewSource returned.
        If m_ViewSource Then
        Else
            ' An explicitly set Position wins; only an empty one is derived from Style.
            If m_Position = "" Then RenderPosition()
            Show()
            ' Must come after Show, since Drop clears the Response and Request that Show uses.
            If Not m_RunWithinSession Then Drop()
        End If
    End Sub


    ' ====================================================================
    Private Sub RenderPosition()
        ' Builds the mv_pos style from the control's Style entries, trying the upper-case key
        ' first and then the lower-case one for position, left, top and z-index.
        Dim lStyle As String
        Dim lLeft As String
        Dim lTop As String
        Dim lZindex As String
        lStyle = Me.Style("POSITION")
        If lStyle = "" Then lStyle = Me.Style("position")
        lLeft = Me.Style("LEFT")
        If lLeft = "" Then lLeft = Me.Style("left")
        lTop = Me.Style("TOP")
        If lTop = "" Then lTop = Me.Style("top")
        lZindex = Me.Style("Z-INDEX")
        If lZindex = "" Then lZindex = Me.Style("z-index")

        ' Provision the old asp way to manipulate position
        m_Position = ""
        ' Nothing is emitted unless position or z-index is set, and left and top are added only
        ' alongside position. For z-index 5, position absolute, left 10px and top 20px the result
        ' is z-index:5; position:absolute; left:10px; top:20px.
        If ((Not lStyle = "") Or (Not lZindex = "")) Then
            ' prepare style to recognize z-index
            If (Not lZindex = "") Then m_Position = m_Position & "z-index:" & lZindex
            ' prepare style to recognize position
            If Not (lStyle = "") Then
                ' The separator is needed only when z-index has already been written.
                If Not (lZindex = "") Then m_Position = m_Position & "; "
                m_Position = m_Position & "position:" & lStyle
            End If
            ' prepare style to recognize left % 
            If (Not (lLeft = "") And Not (lStyle = "")) Then m_Position = m_Position & "; left:" & lLeft
            ' prepare style to recognize top % 
            If (Not (lTop = "") And Not (lStyle = "")) Then m_Position = m_Position & "; top:" & lTop
        End If
    End Sub

    ' ====================================================================
    Private Function GetFormName() As String
        ' Returns the parent's ID, which the postback links use as document.<name> when rewriting
        ' the form action; _ctl0 is returned when the parent has no ID.
        If Me.Parent.ID = "" Then
            ' when using code behind, the default form name is wrong ... !!
            GetFormName = "_ctl0"
        Else
            GetFormName = Me.Parent.ID
        End If
    End Function
    ' ====================================================================
    ' Allow to copy the rendered content of the month view
    Public Function ViewSource() As String
        ' Renders into m_Source instead of the writer. Response is never assigned here, so every
        ' write on this path goes through the m_ViewSource branches.
        m_ViewSource = True
        Request = HttpContext.Current.Request
        If m_Position = "" Then RenderPosition()
        Show()
        ' Read after Show, so it includes the closing wrapper divs.
        ViewSource = Me.m_Source
        If Not m_RunWithinSession Then Drop()
    End Function
    ' ====================================================================
    ' Draw the Month view control
    Private Sub Show()
        ' Opens two nested divs, mv_vis for visibility and mv_pos for position, in the same output
        ' that CreateMonthView will use, and closes both after it returns.
        If m_ViewSource Then
            ' Render to string
            If Not m_Visible Then
                ' Assigning instead of appending discards any markup left from an earlier
                ' ViewSource call.
                m_Source = "<div id=mv_vis style=""display:none"">"
            Else
                m_Source = "<div id=mv_vis >"
            End If
            If m_Position <> "" Then
                m_Source = m_Source & "<div id=mv_pos style=""" & m_Position & """>"
            Else
                m_Source = m_Source & "<div id=mv_pos >"
            End If
        Else
            ' Render to get optimal performance to run within session/application variables 
            ' (so a ASPMonthView instance must be used for every single page, 
            ' else it is necessary to drop the instance when no further processing is required)
            ' The preferred method is to use the RUNWITHINSESSION property set to TRUE
            ' Setting the correct position and visibility:
            If Not m_Visible Then
                Response.Write("<div id=mv_vis style=""display:none"">")
            Else
                Response.Write("<div id=mv_vis >")
            End If
            If m_Position <> "" Then
                Response.Write("<div id=mv_pos style=""" & m_Position & """>")
            Else
                Response.Write("<div id=mv_pos >")
            End If

        End If

        ' auto assign a URL when not provided
        m_URL = Request.Url.AbsolutePath

        ' Opera needs at least the language to be set
        Dim inOpera As Integer
        ' InStr gives 0 when the agent string lacks Opera, and any positive position counts as
        ' True. Only mvDefault is replaced, and the change stays on the instance for later
        ' renders.
        inOpera = InStr(1, Request.ServerVariables("HTTP_USER_AGENT"), "Opera")
        If inOpera Then
            If m_LanguageSetting = ASPLanguageSetting.mvDefault Then m_LanguageSetting = ASPLanguageSetting.mvEnglish
        End If

        ' Relies on m_URL, set just above to the page path without its query string; every arrow,
        ' neighbouring-month day and today link appends its own query to it.
        CreateMonthView()
        If m_ViewSource Then
            m_Source = m_Source & "</div>"
            ' Two closes match the mv_vis and mv_pos divs opened at the top.
            m_Source = m_Source & "</div>"
        Else
            Response.Write("</div>")
            Response.Write("</div>")
        End If

    End Sub

    ' ====================================================================
    Private Function GetDaysInMonth(ByRef lMonth As Integer, ByRef lYear As Integer) As Integer
        ' Returns 0 for a month outside 1 to 12, since no case matches. February is 29 when the
        ' text month name, 29, year parses as a date, so 2024 gives 29 and 2023 gives 28.
        Select Case lMonth
            Case 1, 3, 5, 7, 8, 10, 12
                GetDaysInMonth = 31
            Case 4, 6, 9, 11
                GetDaysInMonth = 30
            Case 2
                If IsDate(MonthName(2) & " 29, " & lYear) Then
                    GetDaysInMonth = 29
                Else
                    GetDaysInMonth = 28
                End If
        End Select
    End Function


    ' ====================================================================
    Private Function SubtractOneMonth(ByRef dDate As Date, Optional ByRef vDay As Integer = 0) As String
        Dim i As Integer
        If vDay <> 0 Then
            i = vDay - Day(DateAdd(DateInterval.Month, -1, dDate))
        Else
            i = 0
        End If
        ' Shifts one month back and then moves to day vDay of that month. For 15 March 2024 with
        ' vDay 28: 15 February + (28 - 15) days = 28 February; 31 March gives 29 February + (28 - 29)
        ' days. With vDay 0 only the month changes.
        ' The result is returned as a string in the server culture's format.
        SubtractOneMonth = DateAdd(DateInterval.Day, i, DateAdd(DateInterval.Month, -1, dDate))
    End Function

    ' ====================================================================
    Private Function AddOneMonth(ByRef dDate As Date, Optional ByRef vDay As Integer = 0) As String
        ' Mirror of SubtractOneMonth, one month forward: 20 January 2024 with vDay 3 gives 20
        ' February + (3 - 20) days = 3 February. Month-end dates clamp first, so 31 January with
        ' vDay 1 gives 29 February + (1 - 29) days = 1 February.
        Dim i As Integer
        If vDay <> 0 Then
            i = vDay - Day(DateAdd(DateInterval.Month, 1, dDate))
        Else
            i = 0
        End If
        ' Returned as a string in the server's date format, which is the form in which dates enter
        ' URLs and anchor IDs.
        AddOneMonth = DateAdd(DateInterval.Day, i, DateAdd(DateInterval.Month, 1, dDate))
    End Function

    ' ====================================================================
    Private Function SubtractOneYear(ByRef dDate As Date) As String
        ' Year steps clamp a leap day, so 29 February 2024 gives 28 February 2023; the result is
        ' again a culture-formatted string.
        SubtractOneYear = DateAdd(DateInterval.Year, -1, dDate)
    End Function

    ' ====================================================================
    Private Function AddOneYear(ByRef dDate As Date) As String
        AddOneYear = DateAdd(DateInterval.Year, 1, dDate)
    End Function

#Region "ASPMonthView v5.01 Core"

    ' ====================================================================
    ' CREATE MONTH VIEW
    ' Core subroutine that draws the calendar on the Response object
    Private Sub CreateMonthView()
        ' Builds the markup in lHtml and flushes it in three chunks: after the weekday header,
        ' after the current month's days, and after the closing tables. Each flush goes to
        ' m_Source or Response depending on m_ViewSource.
        Dim dDate As Date
        Dim dCurrent As Date
        Dim dPreviousMonth As Date
        Dim dToday As Date
        Dim iDay As Integer
        Dim iCurrentDay As Integer
        Dim iDaysInMonth As Integer
        Dim iTrailingDay As Integer
        Dim lNavigation As String
        Dim lStartDay As Integer
        Dim lTag As String
        ' lTarget and lHighlight start empty so that, when no target or colour is set, the
        ' concatenations into the cells add nothing.
        Dim lTarget As String = String.Empty
        Dim lHtml As String
        Dim lDhtml As String
        Dim lHighlight As String = String.Empty
        Dim inNavigator As Integer

        ' Make sure the 'ComponentID' for autonomous site controls is assigned
        If m_ComponentID = "" Then m_ComponentID = "MV"

        ' Set current date. The Date is taken from the "MV" parameter from the query string or
        ' the calendar will revert to a specific START DATE or today's Date when not provided.
        If IsDate(Request.QueryString(m_ComponentID)) Then
            ' The date arrives as the links wrote it, in the server's short date format, and is
            ' parsed with CDate, so the round trip depends on the same culture writing and reading
            ' it.
            dCurrent = CDate(Request.QueryString(m_ComponentID))
            Dim dCircle As Date
            ' Circle is set to today's date by the today link and carried along by the month
            ' arrows in plain href mode. While it is present, viewing any other month switches
            ' m_ShowToday off for this instance.
            If IsDate(Request.QueryString("Circle")) Then
                dCircle = CDate(Request.QueryString("Circle"))
                If Not (dCircle.Month = dCurrent.Month And dCircle.Year = dCurrent.Year) Then m_ShowToday = False
            End If
        Else
            ' StartDate counts only when no valid date is in the query string, so it no longer
            ' applies after the first navigation.
            If IsDate(m_StartDate) Then
                dCurrent = CDate(m_StartDate)
            Else
                dCurrent = Today
            End If
        End If

        ' Determine the days in this month
        iDaysInMonth = GetDaysInMonth(Month(dCurrent), Year(dCurrent))

        ' Get start day of visible calendar
        With New Date(Year(dCurrent), Month(dCurrent), 1)
            ' DayOfWeek is 0 for Sunday, so lStartDay runs from 1 (Sunday) to 7 (Saturday) and
            ' equals the grid column of the 1st; 1 March 2024 is a Friday, giving 6.
            lStartDay = .DayOfWeek + 1
        End With

        ' Assign defaults if needed
        If m_MonthBackColor = "" Then m_MonthBackColor = "#FFFFFF"
        If m_TitleBackColor = "" Then m_TitleBackColor = "#C0C0C0"
        If m_TitleForeColor = "" Then m_TitleForeColor = "#000000"
        If m_TrailingForeColor = "" Then m_TrailingForeColor = "#C0C0C0"
        ' Day links fall back to the current page path.
        If m_RedirectURL = "" Then m_RedirectURL = m_URL
        If m_RedirectTarget <> "" Then lTarget = "TARGET=""" & m_RedirectTarget & """"
        ' Covers a width explicitly set to 0 after construction.
        If m_Width = 0 Then m_Width = 180

        ' Add '&' to Query string when not provided
        If (m_QueryString <> "") Then If Left(m_QueryString, 1) <> "&" Then m_QueryString = "&" & m_QueryString

        ' Fire 'BeforeMonthShow' Event
        RaiseEvent BeforeMonthShow(Me, System.EventArgs.Empty)

        ' Start rendering the table
        lHtml = "<TABLE WIDTH=""" & m_Width & """ HEIGHT=""" & m_Height & """ BORDER=1 CELLPADDING=0 CELLSPACING=0 " & _
            " BORDERCOLOR=#C0C0C0>"
        ' Render the table
        lHtml = lHtml & "<TR><TD>"
        ' Nested: render the navigation bar
        lHtml = lHtml & "<TABLE WIDTH=100% BORDER=0 HEIGHT=28 CELLPADDING=0 CELLSPACING=0 >"

        ' Navigation row: backward arrows, the title, then forward arrows, with each arrow cell 30
        ' wide.
        lHtml = lHtml & "<TR BGCOLOR=""" & m_TitleBackColor & """>"
        ' lNavigation is the NavDHTML template with #PAGE# set to the page path and #QUERYSTRING#
        ' to ?<ComponentID>=<previous month date><query>.
        lDhtml = Replace(m_NavDHTML, "#PAGE#", m_URL)
        lNavigation = Replace(lDhtml, "#QUERYSTRING#", "?" & m_ComponentID & "=" & SubtractOneMonth(dCurrent) & _
            m_QueryString)

        ' Three arrow modes: ForceNavDHTML wins over AutoPostBack, and plain links are used when
        ' neither is set.
        If m_ForceNavDHTML Then
            ' Force Dynamic HTML
            lHtml = lHtml & "<TD ALIGN=CENTER WIDTH=30>"
            ' Translating 'Fire and Forget' Navigation Code For 'Previous Month Year, Previous Month' 
            If m_NavigateYears Then
                ' In this mode the anchors have no HREF, so navigation happens only through the
                ' NavDHTML text; each ID embeds the target date string.
                lHtml = lHtml & "<A ID=mv_nav_" & SubtractOneYear(dCurrent) & " CLASS=""" & m_Class & """ " & _
                    lNavigation & " >" & _
                    "<FONT COLOR=""" & m_TitleForeColor & """>" & _
                    "<B>&nbsp;<&nbsp;</B></FONT></A>"
            End If
            ' Written after the year anchor, so the cell reads year-back and then month-back.
            lHtml = lHtml & "<A ID=mv_nav_" & SubtractOneMonth(dCurrent) & " CLASS=""" & m_Class & """ " & _
                lNavigation & " >" & _
                "<FONT COLOR=""" & m_TitleForeColor & """>" & _
                "<B>&nbsp;<&nbsp;</B></FONT></A>"
            lHtml = lHtml & "</TD>"
        Else
            ' Backward Navigation
            If m_AutoPostBack Then
                ' Each href rewrites the form's action to the page path plus the new date and
                ' query string, then runs the postback reference with argument Click, so the form
                ' posts to that new URL.
                lHtml = lHtml & "<TD ALIGN=CENTER WIDTH=30>"
                ' Using the invisible postback button to refetch with improved result
                If m_NavigateYears Then
                    lHtml = lHtml & "<A ID=mv_nav_" & SubtractOneYear(dCurrent) & " CLASS=""" & m_Class & """ " & _
                        "HREF=""javascript:document." & GetFormName() & ".action='" & m_URL & "?" & _
                        m_ComponentID & "=" & SubtractOneYear(dCurrent) & m_QueryString & "';" & _
                        Page.ClientScript.GetPostBackEventReference(Me, "Click") & """ " & _
                        lNavigation & " >" & _
                        "<FONT COLOR=""" & m_TitleForeColor & """>" & _
                        "<B>&nbsp;<&nbsp;</B></FONT></A>"
                End If
                lHtml = lHtml & "<A ID=mv_nav_" & SubtractOneMonth(dCurrent) & " CLASS=""" & m_Class & """ " & _
                    "HREF=""javascript:document." & GetFormName() & ".action='" & m_URL & "?" & _
                    m_ComponentID & "=" & SubtractOneMonth(dCurrent) & m_QueryString & "';" & _
                    Page.ClientScript.GetPostBackEventReference(Me, "Click") & """ " & _
                    lNavigation & " >" & _
                    "<FONT COLOR=""" & m_TitleForeColor & """>" & _
                    "<B>&nbsp;<&nbsp;</B></FONT></A>"
                lHtml = lHtml & "</TD>"
            Else
                ' Plain links: a GET to the page path with the new date in the query string.
                lHtml = lHtml & "<TD ALIGN=CENTER WIDTH=30>"
                ' Using pure 'Fire and forget' HTML code
                If m_NavigateYears Then
                    lHtml = lHtml & "<A ID=mv_nav_" & SubtractOneYear(dCurrent) & " CLASS=""" & m_Class & """ " & _
                        "HREF=""" & m_URL & "?" & m_ComponentID & "=" & SubtractOneYear(dCurrent) & m_QueryString & """ " & _
                        lNavigation & " >" & _
                        "<FONT COLOR=""" & m_TitleForeColor & """>" & _
                        "<B>&nbsp;<&nbsp;</B></FONT></A>"
                End If
                ' In this mode only the month arrows forward the request's Circle value,
                ' URL-encoded, which keeps the ShowToday check active while paging through months;
                ' the year arrows leave it out.
                lHtml = lHtml & "<A ID=mv_nav_" & SubtractOneMonth(dCurrent) & " CLASS=""" & m_Class & """ " & _
                    "HREF=""" & m_URL & "?" & m_ComponentID & "=" & SubtractOneMonth(dCurrent) & "&Circle=" & _
                    HttpUtility.UrlEncode(Request.QueryString("Circle")) & m_QueryString & """ " & _
                    lNavigation & " >" & _
                    "<FONT COLOR=""" & m_TitleForeColor & """>" & _
                    "<B>&nbsp;<&nbsp;</B></FONT></A>"
                lHtml = lHtml & "</TD>"
            End If
        End If

        ' Render the Year/Month display
        lHtml = lHtml & "<TD CLASS=""" & m_Class & """ ALIGN=CENTER WIDTH=""" & (m_Width - 65) & """>" & _
            "<B><FONT COLOR=""" & m_TitleForeColor & """>" & dCurrent.ToString(System.Globalization.DateTimeFormatInfo.CurrentInfo.YearMonthPattern) & "</FONT></B></TD>"

        ' The title cell just written uses the server culture's YearMonthPattern rather than
        ' ForceMonthName. lNavigation is now rebuilt so that #QUERYSTRING# selects the next month.
        lDhtml = Replace(m_NavDHTML, "#PAGE#", m_URL)
        lNavigation = Replace(lDhtml, "#QUERYSTRING#", "?" & m_ComponentID & "=" & AddOneMonth(dCurrent) & _
            m_QueryString)

        ' Forward Navigation
        If m_ForceNavDHTML Then
            ' Forward cells mirror the backward ones in reverse order: next month first, then next
            ' year.
            lHtml = lHtml & "<TD ALIGN=CENTER WIDTH=30>"
            ' Translating 'Fire and Forget' Navigation Code For 'Next Month, Next Month Year' 
            lHtml = lHtml & "<A ID=mv_nav_" & AddOneMonth(dCurrent) & " CLASS=""" & m_Class & """ " & lNavigation & " >" & _
                "<FONT COLOR=""" & m_TitleForeColor & """>" & _
                "<B>&nbsp;>&nbsp;</B></FONT></A>"
            If m_NavigateYears Then
                lHtml = lHtml & "<A ID=mv_nav_" & AddOneYear(dCurrent) & " CLASS=""" & m_Class & """ " & lNavigation & " >" & _
                 "<FONT COLOR=""" & m_TitleForeColor & """>" & _
                 "<B>&nbsp;>&nbsp;</B></FONT></A>"
            End If
            lHtml = lHtml & "</TD>"
        ElseIf m_AutoPostBack Then
            ' Same form-action rewrite and postback as the backward arrows, pointed at the next
            ' month or year.
            lHtml = lHtml & "<TD ALIGN=CENTER WIDTH=30>"
            lHtml = lHtml & "<A ID=mv_nav_" & AddOneMonth(dCurrent) & " CLASS=""" & m_Class & """ " & _
                "HREF=""javascript:document." & GetFormName() & ".action='" & m_URL & "?" & _
                m_ComponentID & "=" & AddOneMonth(dCurrent) & m_QueryString & "';" & _
                Page.ClientScript.GetPostBackEventReference(Me, "Click") & """ " & _
                lNavigation & " >" & _
                "<FONT COLOR=""" & m_TitleForeColor & """>" & _
                "<B>&nbsp;>&nbsp;</B></FONT></A>"
            If m_NavigateYears Then
                lHtml = lHtml & "<A ID=mv_nav_" & AddOneYear(dCurrent) & " CLASS=""" & m_Class & """ " & _
                    "HREF=""javascript:document." & GetFormName() & ".action='" & m_URL & "?" & _
                    m_ComponentID & "=" & AddOneYear(dCurrent) & m_QueryString & "';" & _
                    Page.ClientScript.GetPostBackEventReference(Me, "Click") & """ " & _
                    lNavigation & " >" & _
                    "<FONT COLOR=""" & m_TitleForeColor & """>" & _
                    "<B>&nbsp;>&nbsp;</B></FONT></A>"
            End If
            lHtml = lHtml & "</TD>"
        Else
            lHtml = lHtml & "<TD ALIGN=CENTER WIDTH=30>"
            ' As on the backward side, only the month arrow forwards Circle.
            lHtml = lHtml & "<A ID=mv_nav_" & AddOneMonth(dCurrent) & " CLASS=""" & m_Class & """ " & _
                "HREF=""" & m_URL & "?" & m_ComponentID & "=" & AddOneMonth(dCurrent) & "&Circle=" & _
                HttpUtility.UrlEncode(Request.QueryString("Circle")) & m_QueryString & """ " & _
                lNavigation & " >" & _
                "<FONT COLOR=""" & m_TitleForeColor & """>" & _
                "<B>&nbsp;>&nbsp;</B></FONT></A>"
            If m_NavigateYears Then
                lHtml = lHtml & "<A ID=mv_nav_" & AddOneYear(dCurrent) & " CLASS=""" & m_Class & """ " & _
                    "HREF=""" & m_URL & "?" & m_ComponentID & "=" & AddOneYear(dCurrent) & m_QueryString & """ " & _
                    lNavigation & " >" & _
                    "<FONT COLOR=""" & m_TitleForeColor & """>" & _
                    "<B>&nbsp;>&nbsp;</B></FONT></A>"
            End If
            lHtml = lHtml & "</TD>"
        End If
        ' Closes the navigation table before the day grid table opens inside the same outer cell.
        lHtml = lHtml & "</TR></TABLE>"

        ' Nested: render the day names and render the days
        lHtml = lHtml & "<TABLE BGCOLOR=" & m_MonthBackColor & " WIDTH=100% HEIGHT=""" & m_Height - 50 & """ BORDER=0 CELLPADDING=0 CELLSPACING=1 >"
        ' Weekday header: ForceDayName(1) to (7), matching the Sunday-first column numbering of
        ' lStartDay for the fixed language tables.
        lHtml = lHtml & "<TR>"
        lHtml = lHtml & "<TD CLASS=""" & m_Class & """ ALIGN=CENTER><FONT COLOR=""" & m_TitleBackColor & """>" & _
            ForceDayName(1) & "</FONT></TD>"
        lHtml = lHtml & "<TD CLASS=""" & m_Class & """ ALIGN=CENTER><FONT COLOR=""" & m_TitleBackColor & """>" & _
            ForceDayName(2) & "</FONT></TD>"
        lHtml = lHtml & "<TD CLASS=""" & m_Class & """ ALIGN=CENTER><FONT COLOR=""" & m_TitleBackColor & """>" & _
            ForceDayName(3) & "</FONT></TD>"
        lHtml = lHtml & "<TD CLASS=""" & m_Class & """ ALIGN=CENTER><FONT COLOR=""" & m_TitleBackColor & """>" & _
            ForceDayName(4) & "</FONT></TD>"
        lHtml = lHtml & "<TD CLASS=""" & m_Class & """ ALIGN=CENTER><FONT COLOR=""" & m_TitleBackColor & """>" & _
            ForceDayName(5) & "</FONT></TD>"
        lHtml = lHtml & "<TD CLASS=""" & m_Class & """ ALIGN=CENTER><FONT COLOR=""" & m_TitleBackColor & """>" & _
            ForceDayName(6) & "</FONT></TD>"
        lHtml = lHtml & "<TD CLASS=""" & m_Class & """ ALIGN=CENTER><FONT COLOR=""" & m_TitleBackColor & """>" & _
            ForceDayName(7) & "</FONT></TD>"
        lHtml = lHtml & "</TR>"

        ' Start writing to Response OBJECT
        lHtml = lHtml & "<TR>"

        ' First flush: everything up to the opening row of the first week. lHtml is then cleared
        ' so the next chunk starts empty.
        If m_ViewSource Then
            m_Source = m_Source & lHtml
        Else
            Response.Write(lHtml)
        End If
        lHtml = ""


        ' Define starting date to start writing days in month
        If (lStartDay <> 1) Then
            ' Prepare overlapping values for first week
            iCurrentDay = 1
            ' Only the month and year of dPreviousMonth are read here.
            dPreviousMonth = SubtractOneMonth(dCurrent)
            ' Days in the previous month, taken from dPreviousMonth.
            iTrailingDay = GetDaysInMonth(Month(dPreviousMonth), Year(dPreviousMonth))
            ' First previous-month day shown: its length minus the lStartDay - 1 leading cells,
            ' plus one. For March 2024, 29 - 6 + 2 = 25, so 25 to 29 February fill columns 1 to 5.
            iTrailingDay = iTrailingDay - lStartDay + 2

            ' Runs lStartDay - 1 times; when the 1st is a Sunday the whole block is skipped.
            Do Until iCurrentDay >= lStartDay
                ' Only ForceNavDHTML disables postback here; ForceDHTML has no effect on these
                ' cells.
                If m_AutoPostBack And Not m_ForceNavDHTML Then
                    ' Render trailing days of last month on 
                    ' Respective position for current FIRST WEEK OF MONTH
                    lHtml = lHtml & "<TD CLASS=""" & m_Class & """ ALIGN=CENTER><A STYLE=""text-decoration:none"" " & _
                        "HREF=""javascript:document." & GetFormName() & ".action='" & m_URL & "?" & _
                        m_ComponentID & "=" & _
                        SubtractOneMonth(dCurrent, iTrailingDay) & m_QueryString & "';" & _
                        Page.ClientScript.GetPostBackEventReference(Me, "Click") & """>" & _
                        "<FONT COLOR=""" & m_TrailingForeColor & """>" & iTrailingDay & "</FONT></A></TD>"
                Else
                    ' SubtractOneMonth(dCurrent, iTrailingDay) gives that exact day of the
                    ' previous month: from 15 March 2024 with 25 it is 15 February + 10 days = 25
                    ' February. These links go to the page path, not RedirectURL.
                    lHtml = lHtml & "<TD CLASS=""" & m_Class & """ ALIGN=CENTER><A STYLE=""text-decoration:none"" " & _
                        "HREF=""" & m_URL & "?" & m_ComponentID & "=" & _
                        SubtractOneMonth(dCurrent, iTrailingDay) & m_QueryString & """>" & _
                        "<FONT COLOR=""" & m_TrailingForeColor & """>" & iTrailingDay & "</FONT></A></TD>"
                End If
                ' The column and the previous-month day advance together.
                iCurrentDay = iCurrentDay + 1
                iTrailingDay = iTrailingDay + 1
            Loop
        End If

        ' HighlightToday Color must be assigned!!
        If (Trim(m_HighlightTodayColor) <> "") Then lHighlight = " BGCOLOR=" & m_HighlightTodayColor

        ' Adds the picture to lHighlight and captures dToday; without this block the highlight
        ' attributes carry at most the BGCOLOR.
        If m_ShowToday Then
            ' Highlight Today's day when applicable
            ' INCLUDEPICTURE STYLE IS SUPPORTED BY ALL BROWSERS EXCEPT NETSCAPE
            ' but it is safe to cancel out NS browsers!
            inNavigator = InStr(1, Request.ServerVariables("HTTP_USER_AGENT"), "Nav")
            ' Skipped when the agent string contains Nav anywhere, which leaves dToday at its
            ' default value.
            If inNavigator = 0 Then
                dToday = Today
                ' Apply a picture 'mv_today.gif' available in location indicated by 'ImagePath' property. 
                ' This gif should have the same width/height as the DayXX.Gif images. 
                lHighlight = lHighlight & " WIDTH=26 BACKGROUND=" & _
                    m_ImagePath & "mv_today.gif "
            End If
        End If

        ' Prepare first day of the viewable month
        dDate = DateAdd(DateInterval.Day, (1 - Day(dCurrent)), dCurrent)

        ' Start writing CURRENT DAYS of month to render
        ' BEWARE: ABUSE of GLOBAL VARIABLES!
        iDay = 1
        ' iCurrentDay is the column of the day being written, 1 to 7, continuing from the leading
        ' cells.
        iCurrentDay = lStartDay
        Do Until iDay > iDaysInMonth
            ' Open the row of each later week; the first week's row is already open
            If iCurrentDay = 1 And iDay > 1 Then
                ' Opens each later week's row. The first week's row was opened before the first
                ' flush.
                lHtml = lHtml & "<TR>"
            End If
            ' Assign current day to replace in DHTML code for current day of month being rendered
            lTag = dDate
            ' lTag keeps the day being written, as a short date string, for the ID, the link and
            ' #MV#, while dDate moves on to the next day.
            dDate = DateAdd(DateInterval.Day, 1, dDate)
            ' Create DHTML for DAYS OF MONTH
            ' The #MV# placeholder in DHTML becomes this day's date string, while #PAGE# and
            ' #QUERYSTRING# are replaced as for NavDHTML.
            lDhtml = _
                Replace(m_DHTML, "#MV#", lTag)
            lDhtml = _
                Replace(lDhtml, "#PAGE#", m_URL)
            ' For day links #QUERYSTRING# selects that day itself.
            lNavigation = Replace(lDhtml, "#QUERYSTRING#", "?" & m_ComponentID & "=" & lTag & m_QueryString)

            ' This branch compares with dToday, which holds today's date only when the ShowToday block
            ' above assigned it. Otherwise dToday keeps the Date default and no cell here takes
            ' lHighlight.
            If m_ForceDHTML Then
                ' Force Dynamic HTML
                If (iDay = Day(dToday)) And _
                        (Month(dCurrent) = Month(dToday)) And _
                        (Year(dCurrent) = Year(dToday)) Then
                    ' Show different BACKCOLOR for CURRENT DAY
                    lHtml = lHtml & "<TD " & lHighlight & " ALIGN=CENTER>" & _
                        "<A ID=mv_" & lTag & " CLASS=""" & m_Class & """ " & lNavigation & " >" & _
                        iDay & "</A></TD>"
                Else
                    ' Days other than today get plain cells without lHighlight.
                    lHtml = lHtml & "<TD ALIGN=CENTER>" & _
                        "<A ID=mv_" & lTag & " CLASS=""" & m_Class & """ " & lNavigation & " >" & _
                        iDay & "</A></TD>"
                End If
            Else
                ' Postback day links set the form action to RedirectURL instead of the page path,
                ' so the post goes to the redirect page with the chosen day.
                If m_AutoPostBack Then
                    ' Using pure 'Fire and forget' HTML code + postback
                    ' Show different BACKCOLOR for CURRENT DAY
                    If (iDay = Day(Today)) And _
                            (Month(dCurrent) = Month(Today)) And _
                            (Year(dCurrent) = Year(Today)) Then
                        ' In this mode and the next, today's cell is found by comparing with Today
                        ' directly, so any non-empty lHighlight applies whenever the shown month
                        ' is the current one.
                        lHtml = lHtml & "<TD " & lHighlight & " ALIGN=CENTER>" & _
                            "<A ID=mv_" & lTag & " CLASS=""" & m_Class & """ " & lTarget & " " & _
                            "HREF=""javascript:document." & GetFormName() & ".action='" & m_RedirectURL & "?" & _
                            m_ComponentID & "=" & lTag & m_QueryString & "';" & _
                            Page.ClientScript.GetPostBackEventReference(Me, "Click") & """ " & lNavigation & " >" & _
                            iDay & "</A></TD>"
                    Else
                        lHtml = lHtml & "<TD ALIGN=CENTER>" & _
                            "<A ID=mv_" & lTag & " CLASS=""" & m_Class & """ " & lTarget & " " & _
                            "HREF=""javascript:document." & GetFormName() & ".action='" & m_RedirectURL & "?" & _
                            m_ComponentID & "=" & lTag & m_QueryString & "';" & _
                            Page.ClientScript.GetPostBackEventReference(Me, "Click") & """ " & lNavigation & " >" & _
                            iDay & "</A></TD>"
                    End If
                Else
                    ' Using pure 'Fire and forget' HTML code
                    ' Show different BACKCOLOR for CURRENT DAY
                    If (iDay = Day(Today)) And _
                            (Month(dCurrent) = Month(Today)) And _
                            (Year(dCurrent) = Year(Today)) Then
                        ' Plain day links: a GET to RedirectURL with the day under ComponentID,
                        ' plus TARGET when set.
                        lHtml = lHtml & "<TD " & lHighlight & " ALIGN=CENTER>" & _
                            "<A ID=mv_" & lTag & " CLASS=""" & m_Class & """ " & lTarget & " " & _
                            "HREF=""" & m_RedirectURL & "?" & m_ComponentID & "=" & lTag & m_QueryString & """ " & lNavigation & " >" & _
                            iDay & "</A></TD>"
                    Else
                        lHtml = lHtml & "<TD ALIGN=CENTER>" & _
                            "<A ID=mv_" & lTag & " CLASS=""" & m_Class & """ " & lTarget & " " & _
                            "HREF=""" & m_RedirectURL & "?" & m_ComponentID & "=" & lTag & m_QueryString & """ " & lNavigation & " >" & _
                            iDay & "</A></TD>"
                    End If
                End If
            End If

            ' Close the week after the seventh day
            If iCurrentDay = 7 Then
                ' Closing after column 7 and resetting to 0 makes the increment below land on 1,
                ' which opens the next row; for March 2024 the 2nd closes the first row and the
                ' 3rd opens the second.
                lHtml = lHtml & "</TR>"
                iCurrentDay = 0
            End If

            iDay = iDay + 1
            iCurrentDay = iCurrentDay + 1
        Loop

        ' Second flush: all days of the current month.
        If m_ViewSource Then
            m_Source = m_Source & lHtml
        Else
            Response.Write(lHtml)
        End If
        lHtml = ""

        ' Write trailing days of next month
        If (iCurrentDay <> 1) Then
            ' Runs only when the last week is unfilled; iCurrentDay is one past the last day's
            ' column. March 2024's 31st falls in column 1, so iCurrentDay is 2 and 1 to 6 April
            ' fill columns 2 to 7.
            iDay = 1
            Do Until iCurrentDay > 7
                ' As for the leading cells, only ForceNavDHTML turns off the postback form here.
                If m_AutoPostBack And Not m_ForceNavDHTML Then
                    ' Render trailing days of next month on 
                    ' Respective position for current LAST WEEK OF MONTH
                    lHtml = lHtml & "<TD CLASS=""" & m_Class & """ ALIGN=CENTER><A STYLE=""text-decoration:none"" " & _
                        "HREF=""javascript:document." & GetFormName() & ".action='" & m_URL & "?" & _
                        m_ComponentID & "=" & _
                        AddOneMonth(dCurrent, iDay) & m_QueryString & "';" & _
                        Page.ClientScript.GetPostBackEventReference(Me, "Click") & """>" & _
                        "<FONT COLOR=""" & m_TrailingForeColor & """>" & iDay & "</FONT></A></TD>"
                Else
                    ' AddOneMonth(dCurrent, iDay) gives day iDay of the next month, so 15 March
                    ' 2024 with 1 yields 1 April.
                    lHtml = lHtml & "<TD CLASS=""" & m_Class & """ ALIGN=CENTER><A STYLE=""text-decoration:none"" " & _
                        "HREF=""" & m_URL & "?" & m_ComponentID & "=" & _
                        AddOneMonth(dCurrent, iDay) & m_QueryString & """>" & _
                        "<FONT COLOR=""" & m_TrailingForeColor & """>" & iDay & "</FONT></A></TD>"
                End If
                iCurrentDay = iCurrentDay + 1
                iDay = iDay + 1
            Loop
            ' Closes the last week's row; when the month ends in column 7, the loop already closed
            ' it.
            lHtml = lHtml & "</TR>"
        End If
        lHtml = lHtml & "</TABLE>"

        ' Nested: Render the date values of Today
        lHtml = lHtml & "<TABLE BGCOLOR=" & m_MonthBackColor & " WIDTH=100% BORDER=0 CELLPADDING=0 CELLSPACING=2 >"
        lHtml = lHtml & "<TR>"
        ' The today link is always a plain href to the page path, with both the ComponentID date
        ' and Circle set to today and the dates not URL-encoded, regardless of the AutoPostBack or
        ' DHTML settings.
        lHtml = lHtml & "<TD CLASS=""" & m_Class & """ ALIGN=RIGHT><A STYLE=""text-decoration:none"" HREF=""" & m_URL & "?" & _
            m_ComponentID & "=" & Today() & "&Circle=" & Today() & m_QueryString & """>" & _
            "<FONT COLOR=""#000000""><B>" & ForceTodayName() & ":&nbsp;" & Today() & "&nbsp;</B></FONT></A></TD>"
        lHtml = lHtml & "</TR>"
        lHtml = lHtml & "</TABLE>"

        lHtml = lHtml & "</TD></TR>"
        lHtml = lHtml & "</TABLE>"

        ' Write Ending Table and Flush response.
        If m_ViewSource Then
            ' Third flush: the remaining cells, the today footer and the closing tags, after which
            ' AfterMonthShow is raised.
            m_Source = m_Source & lHtml
        Else
            Response.Write(lHtml)
        End If
        lHtml = ""

        ' We're all done. Time to fire 'AfterMonthShow' Event
        RaiseEvent AfterMonthShow(Me, System.EventArgs.Empty)

    End Sub ' CreateMonthView
#End Region


#Region "ASPMonthView v5.01 Localization by detection"

    ' ====================================================================
    Private Function YearFirst() As Boolean
        ' True when today's short date starts with the four-digit year, as in 2024-03-15;
        ' 15/03/2024 gives False.
        Dim sToday As String
        Dim sYear As String
        sToday = Today.ToShortDateString
        sYear = Today.Year.ToString
        YearFirst = sToday.StartsWith(sYear)
    End Function

    ' ====================================================================
    Private Function IsUS() As Boolean
        ' Parses the fixed string sUKDate, formats it back with CStr and checks whether the text
        ' matches one of the day-first patterns; a match gives False.
        Dim d As Date
        Dim s As String
        d = CDate(sUKDate)
        s = CStr(d)
        Select Case s
            Case sUKDate, sDKDate, sESDate
                IsUS = False
            Case Else
                ' Converting to yyyy to yy
                ' (needed when server uses any differently formatted date)
                If (Len(Year(d)) = 4) Then s = Left(s, Len(s) - 4) & Right(CStr(Year(d)), 2)
                ' Second comparison after the last four characters are replaced with the two-digit
                ' year, so 31/12/1999 becomes 31/12/99 and matches sUKDate.
                Select Case s
                    Case sUKDate, sDKDate, sESDate
                        IsUS = False
                    Case Else
                        ' Anything that matches none of the day-first patterns is treated as US
                        ' order.
                        IsUS = True
                End Select
        End Select
    End Function

#End Region


    ' ====================================================================
    Private Function ForceMonthName(ByRef lMonth As Integer) As String
        ' Due to IE bug, DefaultLocale and DefaultCharset does not set the default MonthName Correctly
        ' BUT therefore this fact allows us to implement localized Monthname triggers
        ' Note the DEFAULTLANGUAGE property for changing functionality other than just the name's
        Select Case m_LanguageSetting
            ' mvDefault uses MonthName in the server culture. Every other member maps 1 to 12
            ' through its own table, and a month outside that range returns Nothing.
            Case ASPLanguageSetting.mvDefault
                ForceMonthName = MonthName(lMonth)
            Case ASPLanguageSetting.mvFrench
                Select Case lMonth
                    Case 1 : ForceMonthName = "Janvier"
                    Case 2 : ForceMonthName = "Février"
                    Case 3 : ForceMonthName = "Mars"
                    Case 4 : ForceMonthName = "Avril"
                    Case 5 : ForceMonthName = "Mai"
                    Case 6 : ForceMonthName = "Juin"
                    Case 7 : ForceMonthName = "Juillet"
                    Case 8 : ForceMonthName = "Août"
                    Case 9 : ForceMonthName = "Septembre"
                    Case 10 : ForceMonthName = "Octobre"
                    Case 11 : ForceMonthName = "Novembre"
                    Case 12 : ForceMonthName = "Décembre"
                End Select
            Case ASPLanguageSetting.mvGerman
                Select Case lMonth
                    Case 1 : ForceMonthName = "Januar"
                    Case 2 : ForceMonthName = "Febuar"
                    Case 3 : ForceMonthName = "März"
                    Case 4 : ForceMonthName = "April"
                    Case 5 : ForceMonthName = "Mai"
                    Case 6 : ForceMonthName = "Juni"
                    Case 7 : ForceMonthName = "Juli"
                    Case 8 : ForceMonthName = "August"
                    Case 9 : ForceMonthName = "September"
                    Case 10 : ForceMonthName = "Oktober"
                    Case 11 : ForceMonthName = "November"
                    Case 12 : ForceMonthName = "Dezember"
                End Select
            Case ASPLanguageSetting.mvDutch
                Select Case lMonth
                    Case 1 : ForceMonthName = "Januari"
                    Case 2 : ForceMonthName = "Febuari"
                    Case 3 : ForceMonthName = "Maart"
                    Case 4 : ForceMonthName = "April"
                    Case 5 : ForceMonthName = "Mei"
                    Case 6 : ForceMonthName = "Juni"
                    Case 7 : ForceMonthName = "Juli"
                    Case 8 : ForceMonthName = "Augustus"
                    Case 9 : ForceMonthName = "September"
                    Case 10 : ForceMonthName = "Oktober"
                    Case 11 : ForceMonthName = "November"
                    Case 12 : ForceMonthName = "December"
                End Select
            Case ASPLanguageSetting.mvPortuguese
                Select Case lMonth
                    Case 1 : ForceMonthName = "Janeiro"
                    Case 2 : ForceMonthName = "Fevereiro"
                    Case 3 : ForceMonthName = "Março"
                    Case 4 : ForceMonthName = "Abril"
                    Case 5 : ForceMonthName = "Maio"
                    Case 6 : ForceMonthName = "Junho"
                    Case 7 : ForceMonthName = "Julho"
                    Case 8 : ForceMonthName = "Agosto"
                    Case 9 : ForceMonthName = "Setembro"
                    Case 10 : ForceMonthName = "Outubro"
                    Case 11 : ForceMonthName = "Novembro"
                    Case 12 : ForceMonthName = "Dezembro"
                End Select
            Case ASPLanguageSetting.mvSpanish
                Select Case lMonth
                    Case 1 : ForceMonthName = "Enero"
                    Case 2 : ForceMonthName = "Febrero"
                    Case 3 : ForceMonthName = "Marzo"
                    Case 4 : ForceMonthName = "Abril"
                    Case 5 : ForceMonthName = "Mayo"
                    Case 6 : ForceMonthName = "Junio"
                    Case 7 : ForceMonthName = "Julio"
                    Case 8 : ForceMonthName = "Agosto"
                    Case 9 : ForceMonthName = "Septiembre"
                    Case 10 : ForceMonthName = "Outubre"
                    Case 11 : ForceMonthName = "Noviembre"
                    Case 12 : ForceMonthName = "Diciembre"
                End Select
            Case ASPLanguageSetting.mvSwedish
                Select Case lMonth
                    Case 1 : ForceMonthName = "Januari"
                    Case 2 : ForceMonthName = "Februari"
                    Case 3 : ForceMonthName = "Mars"
                    Case 4 : ForceMonthName = "April"
                    Case 5 : ForceMonthName = "Maj"
                    Case 6 : ForceMonthName = "Juni"
                    Case 7 : ForceMonthName = "Juli"
                    Case 8 : ForceMonthName = "Augusti"
                    Case 9 : ForceMonthName = "September"
                    Case 10 : ForceMonthName = "Oktober"
                    Case 11 : ForceMonthName = "November"
                    Case 12 : ForceMonthName = "December"
                End Select
            Case ASPLanguageSetting.mvEnglish
                Select Case lMonth
                    Case 1 : ForceMonthName = "January"
                    Case 2 : ForceMonthName = "February"
                    Case 3 : ForceMonthName = "March"
                    Case 4 : ForceMonthName = "April"
                    Case 5 : ForceMonthName = "May"
                    Case 6 : ForceMonthName = "June"
                    Case 7 : ForceMonthName = "July"
                    Case 8 : ForceMonthName = "August"
                    Case 9 : ForceMonthName = "September"
                    Case 10 : ForceMonthName = "October"
                    Case 11 : ForceMonthName = "November"
                    Case 12 : ForceMonthName = "December"
                End Select
        End Select
    End Function


    ' ====================================================================
    Private Function ForceDayName(ByRef lDay As Integer) As String
        ' The fixed tables follow WeekdayName numbering, 1 = Sunday to 7 = Saturday, with one
        ' letter per day.
        Select Case m_LanguageSetting
            Case ASPLanguageSetting.mvDefault
                ' Abbreviated names counted from the system's first day of the week.
                ForceDayName = WeekdayName(lDay, True, Microsoft.VisualBasic.FirstDayOfWeek.System)
            Case ASPLanguageSetting.mvEnglish
                Select Case lDay
                    Case 2 : ForceDayName = "M"
                    Case 3 : ForceDayName = "T"
                    Case 4 : ForceDayName = "W"
                    Case 5 : ForceDayName = "T"
                    Case 6 : ForceDayName = "F"
                    Case 7 : ForceDayName = "S"
                    Case 1 : ForceDayName = "S"
                End Select
            Case ASPLanguageSetting.mvFrench, ASPLanguageSetting.mvSpanish
                Select Case lDay
                    Case 2 : ForceDayName = "L"
                    Case 3 : ForceDayName = "M"
                    Case 4 : ForceDayName = "M"
                    Case 5 : ForceDayName = "J"
                    Case 6 : ForceDayName = "V"
                    Case 7 : ForceDayName = "S"
                    Case 1 : ForceDayName = "D"
                End Select
            Case ASPLanguageSetting.mvGerman
                Select Case lDay
                    Case 2 : ForceDayName = "M"
                    Case 3 : ForceDayName = "D"
                    Case 4 : ForceDayName = "M"
                    Case 5 : ForceDayName = "D"
                    Case 6 : ForceDayName = "F"
                    Case 7 : ForceDayName = "S"
                    Case 1 : ForceDayName = "S"
                End Select
            Case ASPLanguageSetting.mvDutch
                Select Case lDay
                    Case 2 : ForceDayName = "M"
                    Case 3 : ForceDayName = "D"
                    Case 4 : ForceDayName = "W"
                    Case 5 : ForceDayName = "D"
                    Case 6 : ForceDayName = "V"
                    Case 7 : ForceDayName = "Z"
                    Case 1 : ForceDayName = "Z"
                End Select
            Case ASPLanguageSetting.mvPortuguese
                Select Case lDay
                    Case 2 : ForceDayName = "S"
                    Case 3 : ForceDayName = "T"
                    Case 4 : ForceDayName = "Q"
                    Case 5 : ForceDayName = "Q"
                    Case 6 : ForceDayName = "S"
                    Case 7 : ForceDayName = "S"
                    Case 1 : ForceDayName = "D"
                End Select
            Case ASPLanguageSetting.mvSwedish
                Select Case lDay
                    Case 2 : ForceDayName = "M"
                    Case 3 : ForceDayName = "T"
                    Case 4 : ForceDayName = "O"
                    Case 5 : ForceDayName = "T"
                    Case 6 : ForceDayName = "F"
                    Case 7 : ForceDayName = "L"
                    Case 1 : ForceDayName = "S"
                End Select
        End Select
    End Function

    ' Render today explicitly bold. Than we know for sure which day shows the 'today' background
    Private Function ForceTodayName() As String
        ' A non-blank LocalizedTodayName wins over the language table.
        If m_LocalizedTodayName <> "" Then
            ForceTodayName = m_LocalizedTodayName
        Else
            Select Case m_LanguageSetting
                Case ASPLanguageSetting.mvDefault, ASPLanguageSetting.mvEnglish
                    ForceTodayName = "Today"
                Case ASPLanguageSetting.mvFrench
                    ForceTodayName = "Aujourd 'hui"
                Case ASPLanguageSetting.mvSpanish
                    ForceTodayName = "Hoy"
                Case ASPLanguageSetting.mvGerman
                    ForceTodayName = "Heute"
                Case ASPLanguageSetting.mvDutch
                    ForceTodayName = "Vandaag"
                Case ASPLanguageSetting.mvPortuguese
                    ForceTodayName = "Hoje"
                Case ASPLanguageSetting.mvSwedish
                    ForceTodayName = "Idag"
            End Select
        End If
    End Function

    ' ====================================================================
    ' To keep mutliple MonthView propertys (page, datevalue, Circle and Querystring) that already exist intact,
    ' Automatically adding them instead of assigning a new instance.
    ' Else the navigation between mothview controls on a page would reset all arguments
    Public Sub KeepComponent(ByRef ComponentID As String)
        ' Appends another calendar's key and its current request value to m_QueryString, so this
        ' calendar's links carry that value along. With &a=1 stored and MV2 holding 1/3/2024, the
        ' result is &a=1&MV2=1%2f3%2f2024.
        Dim sID As String
        sID = ComponentID
        ' Reads the request before any render has assigned Request, so it fetches the request
        ' here.
        Request = HttpContext.Current.Request
        If Trim(sID) = "" Then Exit Sub
        ' A separator is added only when text exists and does not already end with &. An empty
        ' value gets none here, and CreateMonthView later prefixes the &.
        If Trim(m_QueryString) <> "" Then If Right(m_QueryString, 1) <> "&" Then m_QueryString = m_QueryString & "&"
        m_QueryString = m_QueryString & sID & "=" & HttpUtility.UrlEncode(Request.QueryString(sID))
    End Sub

    ' ====================================================================
    ' Clean up object
    Private Sub Drop()
        ' Runs at the end of each render unless RunWithinSession is True, after which the instance
        ' is disposed.
        Response = Nothing
        Request = Nothing
        Me.Dispose()
    End Sub

    ' ====================================================================
    ' DEFAULT INITIALIZER Routine
    Private Sub Class_Initialize()
        ' ASPMonthView v5.01 improved parameters
        m_Visible = True
        ' Width starts at 180 and height at 0, and the calendar is visible by default.
        m_Width = 180
        m_Height = 0
    End Sub

    ' ====================================================================
    Public Sub New()
        ' Sets the visibility and size defaults before any property assignment from markup or
        ' code.
        Class_Initialize()
    End Sub ' INITIALIZER Routine

End Class
