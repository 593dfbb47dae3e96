' Picks the console's culture from the browser's languages and reads localized strings from the
' shared map of resource managers that [Global].LoadResourceManagers builds.
Imports System.Globalization
Imports System.Resources

Namespace Controls
Public Class GMSUIResourceUtility

    Private Const DEFAULT_CULTURE As String = "en-US"

    Private m_ResourceManagers As Hashtable
    Private m_CultureName As String

    ''' <summary>
    ''' Used where no browser languages are known; the culture is the default one.
    ''' </summary>
    Public Sub New(ByVal i_ResourceManagers As Hashtable, ByVal i_SupportedCultures As ArrayList)
        m_ResourceManagers = i_ResourceManagers
        m_CultureName = DEFAULT_CULTURE
    End Sub

    ''' <summary>
    ''' Takes the first browser language, without its ";q=" weight and lower-cased, that is in the
    ''' supported list; without one the culture is the default one.
    ''' </summary>
    Public Sub New(ByVal i_UserLanguages As String(), ByVal i_ResourceManagers As Hashtable, ByVal i_SupportedCultures As ArrayList)
        Me.New(i_ResourceManagers, i_SupportedCultures)
        Dim Language As String
        For Each Language In i_UserLanguages
            Language = Language.Split(";"c)(0).Trim().ToLower()
            If i_SupportedCultures.Contains(Language) Then
                m_CultureName = Language
                Exit For
            End If
        Next
    End Sub

    Public ReadOnly Property CultureName() As String
        Get
            Return m_CultureName
        End Get
    End Property

    ''' <summary>
    ''' "Errors.ERROR_404" reads the key ERROR_404 from the manager stored under "Errors".
    ''' </summary>
    Public Function GetString(ByVal i_Key As String) As String
        Dim Dot As Integer = i_Key.IndexOf("."c)
        Dim Manager As ResourceManager = CType(m_ResourceManagers(i_Key.Substring(0, Dot)), ResourceManager)
        Return Manager.GetString(i_Key.Substring(Dot + 1), New CultureInfo(m_CultureName))
    End Function

    Public Function GetCultureFormattedString(ByVal i_Key As String, ByVal i_Argument As Object) As String
        Return String.Format(New CultureInfo(m_CultureName), GetString(i_Key), i_Argument)
    End Function

End Class
End Namespace
