' STAND-IN for the management server backend's report API (see GMSServer.vb): report filters and
' drop-down values come from the stand-in's data set.
Public Enum GMSReportLevels
    GMSReportableLevel_Server
    GMSReportableLevel_Group
    GMSReportableLevel_Item
End Enum

Public Class GMSReportManager

    ''' <summary>
    ''' The filters of that report at that level; the view's Table holds just those rows.
    ''' </summary>
    Public Function ReportFilters(ByVal i_ReportType As Integer, ByVal i_Level As GMSReportLevels) As DataView
        Dim Source As DataTable = GMSServer.Instance().Data.Tables("ReportFilter")
        Dim Result As DataTable = Source.Clone()
        Dim Row As DataRow
        For Each Row In Source.Rows
            If CInt(Row("ReportType")) = i_ReportType And CInt(Row("Level")) = i_Level Then Result.ImportRow(Row)
        Next
        Return New DataView(Result)
    End Function

    ''' <summary>
    ''' The values of that drop-down type (the value in column 0) that belong to no domain or to the
    ''' given one; i_OtherGuid is not used by this stand-in.
    ''' </summary>
    Public Function GetPossibleValues(ByVal i_DropDownType As Integer, ByVal i_DomainGuid As String, ByVal i_OtherGuid As String, ByRef o_IsLocalizable As Boolean) As DataView
        Dim Source As DataTable = GMSServer.Instance().Data.Tables("PossibleValue")
        Dim Result As DataTable = Source.Clone()
        Dim Row As DataRow
        o_IsLocalizable = False
        For Each Row In Source.Rows
            If CInt(Row("DropDownType")) = i_DropDownType And (Row.IsNull("DomainGuid") OrElse CStr(Row("DomainGuid")) = i_DomainGuid) Then
                Result.ImportRow(Row)
                o_IsLocalizable = CBool(Row("IsLocalizable"))
            End If
        Next
        Return New DataView(Result)
    End Function

End Class
