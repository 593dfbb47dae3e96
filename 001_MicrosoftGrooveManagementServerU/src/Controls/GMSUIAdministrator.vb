' The administrator the console acts for.
Namespace Controls
Public Class GMSUIAdministrator

    Private m_Name As String

    Public Sub New(ByVal i_ResourceUtility As GMSUIResourceUtility, ByVal i_Name As String)
        m_Name = i_Name
    End Sub

    ''' <summary>
    ''' The given name, or where it is empty the identity the code runs under.
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            If m_Name = "" Then
                Return System.Security.Principal.WindowsIdentity.GetCurrent().Name
            End If
            Return m_Name
        End Get
    End Property

End Class
End Namespace
