' STAND-IN for the management server backend's client API, which cannot be had here. It keeps the
' server settings, the domains, the report filters and the drop-down values in a small XML data
' set (GMSData.xsd and GMSData.xml, shipped inside this assembly); the writable copy lives in
' App_Data under the application's base directory, outside Bin.
' IsBetaExpired is an expiry check: this stand-in always answers that the beta has expired.
Public Class GMSServer

    Private Shared m_Instance As GMSServer

    Private m_DataFile As String
    Friend Data As DataSet

    Public Shared Function Instance() As GMSServer
        SyncLock GetType(GMSServer)
            If m_Instance Is Nothing Then
                m_Instance = New GMSServer()
            End If
            Return m_Instance
        End SyncLock
    End Function

    Private Sub New()
        Data = New DataSet()
        Data.ReadXmlSchema(GetType(GMSServer).Assembly.GetManifestResourceStream("GMSData.xsd"))
        m_DataFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App_Data", "GMSData.xml")
        If File.Exists(m_DataFile) Then
            Data.ReadXml(m_DataFile)
        Else
            Data.ReadXml(GetType(GMSServer).Assembly.GetManifestResourceStream("GMSData.xml"))
        End If
    End Sub

    ''' <summary>
    ''' The server setting of that name, or Nothing when there is none.
    ''' </summary>
    Public ReadOnly Property Item(ByVal i_Name As String) As Object
        Get
            Dim Row As DataRow
            For Each Row In Data.Tables("Setting").Rows
                If CStr(Row("Name")) = i_Name Then Return Row("Value")
            Next
            Return Nothing
        End Get
    End Property

    Public Function StringValue(ByVal i_Name As String) As String
        Return CStr(Item(i_Name))
    End Function

    Public Function BoolValue(ByVal i_Name As String) As Boolean
        Return CBool(Item(i_Name))
    End Function

    Public Function IsBetaExpired() As Boolean
        Return True
    End Function

    Public Function DoesFirstDomainNeedsLocalization() As Boolean
        Return CBool(Data.Tables("Domain").Rows(0)("NeedsLocalization"))
    End Function

    ''' <summary>
    ''' Writes the localized defaults into the first domain and clears its flag, then saves.
    ''' </summary>
    Public Sub LocalizeDefaultDomain(ByVal i_AdminName As String, ByVal i_Name As String, ByVal i_LGDesc As String, ByVal i_RSGDesc As String, ByVal i_IPGDesc As String, ByVal i_DPGDesc As String)
        Dim Domain As DataRow = Data.Tables("Domain").Rows(0)
        Domain("Name") = i_Name
        Domain("LGDesc") = i_LGDesc
        Domain("RSGDesc") = i_RSGDesc
        Domain("IPGDesc") = i_IPGDesc
        Domain("DPGDesc") = i_DPGDesc
        Domain("LocalizedBy") = i_AdminName
        Domain("NeedsLocalization") = False
        Shutdown()
    End Sub

    ''' <summary>
    ''' Saves the data set of the instance, if one was made, to the writable copy.
    ''' </summary>
    Public Shared Sub Shutdown()
        If m_Instance Is Nothing Then Return
        Directory.CreateDirectory(Path.GetDirectoryName(m_Instance.m_DataFile))
        m_Instance.Data.WriteXml(m_Instance.m_DataFile)
    End Sub

End Class
