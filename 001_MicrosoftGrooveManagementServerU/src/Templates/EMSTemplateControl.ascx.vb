' A user-control base that, on init, builds a resource utility from the browser's languages and
' the shared collections in [Global], creates an administrator object with it and works out two
' paths. BasePath is a run of "../" that climbs from the current page back up the site tree, and
' the localized path is the chosen culture name, which LocalizePath puts in front of a tag's link
' attribute.
Imports System.Web.UI.HtmlControls
Imports System.Web
Imports System.Globalization.CultureInfo
Imports System.Web.HttpRequest
Imports System.Resources
Imports Microsoft.GrooveManagementServer.UI.Controls
Imports Groove.Management.Server

Namespace Templates
Public Class EMSTemplateControl
    Inherits System.Web.UI.UserControl

    Private Const DEFAULT_CULTURE As String = "en-US"

    ''' <summary>
    ''' Holds the culture name chosen in OnInit, not a full folder path.
    ''' </summary>
    Private m_LocalizedPath As String
    Private m_BasePath As String

    Public GMSResource As GMSUIResourceUtility
    Public GMSAdmin As GMSUIAdministrator

    Public Function GetLocalePath() As String
        Return m_LocalizedPath
    End Function

    ''' <summary>
    ''' Uses the same language choice as Application_BeginRequest, so the control and the thread get
    ''' the same culture for a given request.
    ''' </summary>
    Protected Overloads Overrides Sub OnInit(ByVal e As EventArgs)
        If Request.UserLanguages Is Nothing Then
            GMSResource = New GMSUIResourceUtility([Global].ResourceManagerCollection, [Global].SupportedCultureCollection)
        Else
            GMSResource = New GMSUIResourceUtility(Request.UserLanguages, [Global].ResourceManagerCollection, [Global].SupportedCultureCollection)
        End If
        GMSAdmin = New GMSUIAdministrator(GMSResource, "")

        'determine the relative path to get back the the GMS directory
        m_BasePath = CalculateRelativePath()

        'get the localized file path for the page
        m_LocalizedPath = GMSResource.CultureName
        MyBase.OnInit(e)
    End Sub

    ''' <summary>
    ''' Plain concatenation with no separator; if the attribute is missing, the result is the
    ''' culture name alone.
    ''' </summary>
    Public Sub LocalizePath(ByRef ctl As HtmlGenericControl, Optional ByVal PathAttribute As String = "href")
        'add localized path
        ctl.Attributes(PathAttribute) = m_LocalizedPath + ctl.Attributes(PathAttribute)
    End Sub

    Public Property BasePath() As String
        Get
            Return m_BasePath
        End Get
        Set(ByVal Value As String)
            m_BasePath = Value
        End Set
    End Property

    ''' <summary>
    ''' Adds one "../" for each path part past the third: "/GMS/Domains/x.aspx" splits into four
    ''' parts, giving "../", while "/GMS/x.aspx" has three and gives "".
    ''' </summary>
    Private Function CalculateRelativePath() As String
        Dim i As Integer
        Dim strRelativePath As String = ""

        Dim strPath As String = Request.Path
        Dim rgPathParts As String() = strPath.Split(New [Char]() {"/"c})
        For i = 4 To rgPathParts.Length
            strRelativePath += "../"
        Next i

        Return strRelativePath
    End Function

End Class
End Namespace
