' Reads report filter definitions, either from the report manager's filter view or from a packed
' text form, into an array of FilterDefinition. It also builds an array of required filters
' ordered by RequiredOrder and a small map from each required position to the required filter that
' depends on it. LoadFilterDefinitionsFromSQL returns the same nine-field, colon and semicolon
' packed string that LoadFilterDefinitionsFromString parses, so definitions can be rebuilt without
' querying again. After a load, the drop-down helpers fill ASP.NET lists with selectable fields,
' comparator SQL templates and possible values. A load must run first, because m_FilterDefs stays
' Nothing until then.
Option Explicit On 
Option Strict On

Imports System.Collections.Generic
Imports System.Text
Imports System.Web.UI.WebControls
Imports Groove.Management.Server

Imports Microsoft.GrooveManagementServer.UI.Controls

Public Class ReportFilterLogic

    Public Enum FilterTypes
        NotDefined
        Text
        DateTime
        [Group]
        DropDown
        Int
        YesNo
        SuccessFailure
        Icon
        DateTimeWithNulls
        TrueFalse
        TextTypeAhead
    End Enum

    Public Enum DateComparatorIndex
        OnDate
        Before
        After
        Between
        Never
    End Enum

    Public Enum DefaultValueTypes
        NotDefined = 0
        LastSevenDays = 1
    End Enum

    Public Enum DropDownTypes
        NotDefined
        AuditLogEvents
        DomainNames
        DirectoryNames
        RelayServers
        LicenseSetNames
        MemberTypes
        MemberStatus
        ToolsInDomain
        LicenseNames
    End Enum

    ''' <summary>
    ''' One row of filter metadata. RequiredOrder and DependsOn use -1 to mean "not set", which is
    ''' also what MakeSafeInt returns for a database null. DependsOn holds the RequiredOrder of
    ''' another required filter.
    ''' </summary>
    Structure FilterDefinition
        Dim SQLName As String
        Dim LocalizedName As String
        Dim Type As FilterTypes
        Dim DropDownType As DropDownTypes
        Dim ValueColumnName As String
        Dim ValueColumnType As FilterTypes
        Dim IsRequired As Boolean
        Dim RequiredOrder As Integer
        Dim DependsOn As Integer
        Dim DefaultValueType As DefaultValueTypes
    End Structure

    Public ReportManager As GMSReportManager

#Region "SQL Enum -> String Conversion"
    Private GMSResource As GMSUIResourceUtility
#End Region

#Region "Function to find the values "
    ''' <summary>
    ''' Stays Nothing until one of the Load methods runs, so FilterDefs and LoadFieldSelector depend
    ''' on a prior load.
    ''' </summary>
    Dim m_FilterDefs() As FilterDefinition
    ''' <summary>
    ''' Indexed by RequiredOrder, so position n holds the required filter whose RequiredOrder is n.
    ''' </summary>
    Dim m_OrderedRequiredFilterDefs() As FilterDefinition = New FilterDefinition() {}
    ''' <summary>
    ''' Indexed by a DependsOn value and holds the RequiredOrder of the filter that depends on it,
    ''' or -1 for none. Only DependsOn values 0 to 2 fit in its three slots.
    ''' </summary>
    Dim m_HasDependentsMap() As Integer = New Integer() {-1, -1, -1}
#End Region

#Region "Variables to hold filter values that are selected for report execution"
    Dim m_CurrentNumberOfFilters As Integer = 0
#End Region

    ''' <summary>
    ''' Passed to ReportManager.GetPossibleValues when drop-down values are fetched. It is Nothing
    ''' when the constructor gets no domain GUID.
    ''' </summary>
    Private m_DomainGuid As String

    ''' <summary>
    ''' Column names read from each row of the filter view returned by ReportManager.ReportFilters.
    ''' </summary>
    Public FilterName As String = "FilterName"
    Public FilterType As String = "FilterType"
    Public DropDownType As String = "DropDownType"
    Public ValueColumnName As String = "ValueColumnName"
    Public ValueColumnType As String = "ValueColumnType"
    Public IsRequired As String = "IsRequired"
    Public RequiredOrder As String = "RequiredOrder"
    Public DependsOn As String = "DependsOn"
    Public DefaultValueType As String = "DefaultValueType"

    Public Sub New(ByRef i_ReportMgr As GMSReportManager, ByRef i_RU As GMSUIResourceUtility, Optional ByVal i_DomainGuid As String = Nothing)
        ReportManager = i_ReportMgr
        GMSResource = i_RU
        m_DomainGuid = i_DomainGuid
    End Sub

    Public ReadOnly Property FilterDefs() As FilterDefinition()
        Get
            Return m_FilterDefs
        End Get
    End Property

    Public ReadOnly Property RequiredFilterDefs() As FilterDefinition()
        Get
            Return m_OrderedRequiredFilterDefs
        End Get
    End Property

#Region "Load Filters"

    ''' <summary>
    ''' Loads one FilterDefinition per row and then places each required one at its RequiredOrder
    ''' slot. The returned string packs every field so that LoadFilterDefinitionsFromString can
    ''' restore the set. If there are no rows, ret is never assigned and Nothing is returned.
    ''' </summary>
    Public Function LoadFilterDefinitionsFromSQL(ByVal i_ReportType As Integer, ByVal i_CurrentLevel As GMSReportLevels) As String

        Dim Row As DataRow

        Dim view As DataView = ReportManager.ReportFilters(i_ReportType, i_CurrentLevel)
        ' With zero rows this creates an empty array, not Nothing.
        ReDim m_FilterDefs(view.Table.Rows.Count - 1)

        Dim i As Integer
        Dim ret As String
        Dim iLastRequiredIndexFound As Integer = -1

        i = 0
        For Each Row In view.Table.Rows

            m_FilterDefs(i).SQLName = CType(Row(FilterName), String)
            ' The resource key is "Data." plus the name with spaces turned to underscores. For
            ' example, "Member Status" gives "Data.Member_Status".
            m_FilterDefs(i).LocalizedName = GMSResource.GetString("Data." & CleanSpaces(CType(Row(FilterName), String)))
            m_FilterDefs(i).Type = MakeSafeFilterType(Row(FilterType))
            m_FilterDefs(i).DropDownType = MakeSafeDDType(Row(DropDownType))
            m_FilterDefs(i).ValueColumnName = CType(Row(ValueColumnName), String)
            m_FilterDefs(i).ValueColumnType = MakeSafeFilterType(Row(ValueColumnType))
            m_FilterDefs(i).IsRequired = CType(Row(IsRequired), Boolean)
            m_FilterDefs(i).RequiredOrder = MakeSafeInt(Row(RequiredOrder))
            If m_FilterDefs(i).RequiredOrder > -1 Then
                iLastRequiredIndexFound += 1
            End If
            m_FilterDefs(i).DependsOn = MakeSafeInt(Row(DependsOn))
            m_FilterDefs(i).DefaultValueType = MakeSafeDefaultValueType(Row(DefaultValueType))

            ' Fields are joined by ':' and each definition ends with ';'. Enums are written as
            ' integers, and the order of the fields must match the indexes 0 to 8 read in
            ' LoadFilterDefinitionsFromString.
            ret &= m_FilterDefs(i).SQLName + ":"
            ret &= CType(m_FilterDefs(i).Type, Integer) & ":"
            ret &= CType(m_FilterDefs(i).DropDownType, Integer) & ":"
            ret &= m_FilterDefs(i).ValueColumnName & ":"
            ret &= CType(m_FilterDefs(i).ValueColumnType, Integer) & ":"
            ' The Boolean is written as "True" or "False", which CType(..., Boolean) parses back
            ' when the string is loaded.
            ret &= CType(m_FilterDefs(i).IsRequired, String) & ":"
            ret &= CType(m_FilterDefs(i).RequiredOrder, String) & ":"
            ret &= CType(m_FilterDefs(i).DependsOn, String) & ":"
            ret &= CType(m_FilterDefs(i).DefaultValueType, Integer) & ";"

            i += 1
        Next Row

        Dim filt As FilterDefinition
        If iLastRequiredIndexFound > -1 Then
            ReDim m_OrderedRequiredFilterDefs(iLastRequiredIndexFound)
            For i = 0 To m_FilterDefs.Length - 1
                filt = m_FilterDefs(i)
                If filt.IsRequired Then
                    ' For example, rows with RequiredOrder 1 and 0 end up at slots 1 and 0,
                    ' whatever their order in the view.
                    m_OrderedRequiredFilterDefs(filt.RequiredOrder) = filt '' copy over
                    If filt.DependsOn > -1 Then
                        ' A filter with RequiredOrder 1 and DependsOn 0 sets m_HasDependentsMap(0)
                        ' = 1. Entries are not reset here, so values from an earlier load on this
                        ' instance remain.
                        m_HasDependentsMap(filt.DependsOn) = filt.RequiredOrder
                    End If
                End If
            Next i
        Else
            ' No required rows were found, so the ordered array becomes empty.
            ReDim m_OrderedRequiredFilterDefs(-1)
        End If

        Return ret
    End Function

    Private Function CleanSpaces(ByVal i_String As String) As String
        Return i_String.Replace(" ", "_")
    End Function

    ''' <summary>
    ''' Returns the RequiredOrder of the required filter that depends on i_ReqOrder, or -1. An index
    ''' outside 0 to 2 throws.
    ''' </summary>
    Public Function GetDependentRequiredFilter(ByVal i_ReqOrder As Integer) As Integer
        Return m_HasDependentsMap(i_ReqOrder)
    End Function

    Public Sub LoadFilterDefinitionsFromString(ByVal i_PackedData As String)
        Dim FilterDefsStr() As String
        Dim FilterDefStr() As String

        ' RemoveEmptyEntries drops the empty piece after the final ';' that the packer always
        ' writes.
        FilterDefsStr = i_PackedData.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
        ReDim m_FilterDefs(FilterDefsStr.Length - 1)

        Dim FilterDef As FilterDefinition

        Dim i As Integer
        For i = 0 To FilterDefsStr.Length - 1
            If FilterDefsStr(i) <> String.Empty Then
                ' Expects exactly the nine fields written by LoadFilterDefinitionsFromSQL, in that
                ' order.
                FilterDefStr = FilterDefsStr(i).Split(":"c)
                m_FilterDefs(i).SQLName = FilterDefStr(0)
                m_FilterDefs(i).LocalizedName = GMSResource.GetString("Data." + CleanSpaces(FilterDefStr(0)))
                m_FilterDefs(i).Type = CType(CInt(FilterDefStr(1)), FilterTypes)
                m_FilterDefs(i).DropDownType = CType(CInt(FilterDefStr(2)), DropDownTypes)
                m_FilterDefs(i).ValueColumnName = FilterDefStr(3)
                m_FilterDefs(i).ValueColumnType = CType(CInt(FilterDefStr(4)), FilterTypes)
                m_FilterDefs(i).IsRequired = CType(FilterDefStr(5), Boolean)
                m_FilterDefs(i).RequiredOrder = CInt(FilterDefStr(6))
                m_FilterDefs(i).DependsOn = CInt(FilterDefStr(7))
                m_FilterDefs(i).DefaultValueType = CType(CInt(FilterDefStr(8)), DefaultValueTypes)
            End If
        Next

        ' Unlike the SQL loader, this grows the ordered array with ReDim Preserve only when
        ' needed. Entries from an earlier load stay, and with orders 0 and 2 the array reaches
        ' length 3 and slot 1 keeps its default value.
        For i = 0 To m_FilterDefs.Length - 1
            FilterDef = m_FilterDefs(i)
            If FilterDef.IsRequired Then
                If FilterDef.RequiredOrder >= m_OrderedRequiredFilterDefs.Length Then
                    ReDim Preserve m_OrderedRequiredFilterDefs(FilterDef.RequiredOrder)
                End If
                m_OrderedRequiredFilterDefs(FilterDef.RequiredOrder) = FilterDef
                If FilterDef.DependsOn > -1 Then
                    m_HasDependentsMap(FilterDef.DependsOn) = FilterDef.RequiredOrder
                End If
            End If
        Next i
    End Sub

#End Region

#Region "Dropdown list loading"

    ''' <summary>
    ''' Clears the list and adds the fixed AND/OR connectors, enabled or disabled according to
    ''' i_Enable.
    ''' </summary>
    Public Sub LoadBinarySelector(ByRef i_DDL As DropDownList, ByVal i_Enable As Boolean)
        i_DDL.Items.Clear()

        If i_Enable Then
            i_DDL.Enabled = True
        Else
            i_DDL.Enabled = False
        End If

        i_DDL.Items.Add("AND") '' not localized
        i_DDL.Items.Add("OR") '' not localized

    End Sub

    ''' <summary>
    ''' Each item's Value is an SQL fragment template. {0} is the column, and xxx, yyy and zzz are
    ''' placeholders the caller replaces with the entered values. The item text is localized.
    ''' </summary>
    Public Sub LoadComparatorSelector(ByRef i_DDL As DropDownList, ByVal i_FieldType As FilterTypes)
        i_DDL.AutoPostBack = True
        i_DDL.Items.Clear()

        Select Case i_FieldType
            Case FilterTypes.DateTime, FilterTypes.DateTimeWithNulls

                '' DateTime Types -----------------------------------------------------------------------------------------

                '' The format below is formulated to be passed to a SQL query where "xxx" represents {1} and "yyy"
                '' represents {2} of a string of the format used by string.format(". . .", v1, v2).
                '' Cast into a DateTime {0}.

                i_DDL.Items.Add(New ListItem(GMSResource.GetString("Data.Comparator_On"), "{0} <= 'zzz 23:59:59' AND {0} >= 'xxx 00:00:00'"))
                ' In "On", zzz is the upper bound and xxx the lower one, so both can be the same
                ' date to cover a whole day. In "Between", yyy is the end date.
                i_DDL.Items.Add(New ListItem(GMSResource.GetString("Data.Comparator_Before"), "{0} < 'xxx 00:00:00'"))
                i_DDL.Items.Add(New ListItem(GMSResource.GetString("Data.Comparator_After"), "{0} > 'xxx 23:59:59'"))
                i_DDL.Items.Add(New ListItem(GMSResource.GetString("Data.Comparator_Between"), "{0} <= 'yyy 23:59:59' AND {0} >= 'xxx 00:00:00'"))

                ' For nullable dates, "Before" also excludes NULLs, and "Never" is added fifth.
                ' This keeps the item index equal to DateComparatorIndex.Never, which is 4.
                If i_FieldType = FilterTypes.DateTimeWithNulls Then
                    '' this list follows the order of DateComparatorIndex
                    Dim BeforeItem As System.Web.UI.WebControls.ListItem = i_DDL.Items.FindByText(GMSResource.GetString("Data.Comparator_Before"))
                    ' FindByText matches on the localized text, so the first item with that text
                    ' is the one whose value is replaced.
                    BeforeItem.Value = "(({0} IS NOT NULL) AND ({0} < 'xxx 00:00:00'))"
                    i_DDL.Items.Add(New ListItem(GMSResource.GetString("Data.Comparator_Never"), "{0} IS NULL"))
                End If

                i_DDL.AutoPostBack = True

            Case FilterTypes.Text

                '' String Types -----------------------------------------------------------------------------------------

                '' The format below is formulated to be passed to a SQL query where "xxx" represents {1} of a string in the format 
                '' used by string.format(". . .", value).
                '' Cast into a String {0}.

                i_DDL.Items.Add(New ListItem(GMSResource.GetString("Data.Comparator_Is"), "= 'xxx'"))
                i_DDL.Items.Add(New ListItem(GMSResource.GetString("Data.Comparator_BeginsWith"), "LIKE 'xxx%'"))
                i_DDL.Items.Add(New ListItem(GMSResource.GetString("Data.Comparator_EndsWith"), "LIKE '%xxx'"))
                i_DDL.Items.Add(New ListItem(GMSResource.GetString("Data.Comparator_Contains"), "LIKE '%xxx%'"))

            Case FilterTypes.Int

                '' Int Types -----------------------------------------------------------------------------------------

                '' The format below is formulated to be passed to a SQL query where "xxx" represents {1} of a string in the format 
                '' used by string.format(". . .", value)
                '' Cast into an Int {0}

                i_DDL.Items.Add(New ListItem("=", "= xxx"))
                i_DDL.Items.Add(New ListItem("<", "< xxx"))
                i_DDL.Items.Add(New ListItem(">", "> xxx"))
                i_DDL.Items.Add(New ListItem("<=", "<= xxx"))
                i_DDL.Items.Add(New ListItem(">=", ">= xxx"))

            ' Boolean-style fields compare against an unquoted value.
            Case FilterTypes.YesNo, FilterTypes.SuccessFailure, FilterTypes.TrueFalse

                '' Boolean Types -----------------------------------------------------------------------------------------

                i_DDL.Items.Add(New ListItem(GMSResource.GetString("Data.Comparator_Is"), "= xxx"))

            ' This handles DropDown, Group, Icon, TextTypeAhead and NotDefined, all as a quoted
            ' equality.
            Case Else

                '' Default covers dropdown values where user enters an int value -----------------------------------------

                i_DDL.Items.Add(New ListItem(GMSResource.GetString("Data.Comparator_Is"), "= 'xxx'"))

        End Select

    End Sub

    ''' <summary>
    ''' Return a DataView to be bound by the appropriate UI element
    ''' </summary>
    Public Function GetDropDownFilterValues(ByVal i_DropDownType As Integer, ByVal i_OtherGuid As String) As DataView

        Dim Row As DataRow
        Dim view As DataView

        Dim bIsLocalizable As Boolean
        ' When bIsLocalizable is True after this call, the first column of each row is replaced in
        ' place by a resource string keyed on the drop-down type and the raw value.
        view = ReportManager.GetPossibleValues(i_DropDownType, m_DomainGuid, i_OtherGuid, bIsLocalizable)

        For Each Row In view.Table.Rows
            If bIsLocalizable Then
                ' MemberStatus is 7, so the codes -1 and -3 are remapped to 0 and 4 before lookup.
                ' For example, -3 becomes the key "Data.DropDownType7_4".
                If i_DropDownType = CType(DropDownTypes.MemberStatus, Integer) Then
                    If CType(Row(0), String) = "-1" Then
                        Row(0) = "0"
                    ElseIf CType(Row(0), String) = "-3" Then
                        Row(0) = "4"
                    End If
                End If
                Row(0) = GMSResource.GetString("Data.DropDownType" & i_DropDownType & "_" & CType(Row(0), String))
            End If
        Next Row

        Return view
    End Function

    Private Function IfDropDownValueExists(ByVal i_DropDownType As Integer) As Boolean
        ' Runs a full value query on each call and reports only whether any row came back.
        Dim view As DataView = GetDropDownFilterValues(i_DropDownType, [Global].ItemGUID) '' ItemGuid can be the domainguid or the labelguid
        Return (view.Table.Rows.Count > 0)
    End Function

    ''' <summary>
    ''' Lists only the non-required filters. Each item's value is the filter's index in
    ''' m_FilterDefs, not its position in the list. A DropDown filter is shown only if it has at
    ''' least one possible value, which costs one query per such filter.
    ''' </summary>
    Public Function LoadFieldSelector(ByRef i_DDL As DropDownList, Optional ByVal i_selectedindex As Integer = -1, Optional ByVal i_SelectedItemText As String = "") As FilterTypes
        i_DDL.Items.Clear()
        Dim i, j As Integer
        For i = 0 To m_FilterDefs.Length - 1
            If Not m_FilterDefs(i).IsRequired Then
                If m_FilterDefs(i).Type = FilterTypes.DropDown Then   ''need to handle the case where there is no data for any of the dropdown columns
                    If IfDropDownValueExists(CType(m_FilterDefs(i).DropDownType, Integer)) Then
                        i_DDL.Items.Add(New System.Web.UI.WebControls.ListItem(m_FilterDefs(i).LocalizedName, CType(i, String)))
                    End If
                Else
                    i_DDL.Items.Add(New System.Web.UI.WebControls.ListItem(m_FilterDefs(i).LocalizedName, CType(i, String)))
                End If
            End If
        Next i
        ' When no items are listed, NotDefined is returned before any selection is made.
        If i_DDL.Items.Count = 0 Then Return FilterTypes.NotDefined
        ' An explicit index takes precedence, then a text match. If the text matches no item, the
        ' list keeps its default selection.
        If i_selectedindex <> -1 Then
            i_DDL.SelectedIndex = i_selectedindex
        ElseIf i_SelectedItemText <> String.Empty Then
            For j = 0 To i_DDL.Items.Count - 1
                If i_DDL.Items(j).Text = i_SelectedItemText Then
                    i_DDL.SelectedIndex = j
                    Exit For
                End If
            Next
        Else
            i_DDL.SelectedIndex = 0 '' defaults to the first value if only one item is seen
        End If

        ' SelectedValue maps back to m_FilterDefs. For example, if filter 0 is required and
        ' skipped, the first list item has the value "1".
        Return m_FilterDefs(CType(i_DDL.SelectedValue, Integer)).Type
    End Function

    ''' <summary>
    ''' Returns the localized "Between" text so a caller can pick that comparator by text for the
    ''' last-seven-days default. Any other type gives an empty string.
    ''' </summary>
    Public Function GetComparatorForDefaultType(ByVal i_Type As DefaultValueTypes) As String
        Select Case i_Type
            Case DefaultValueTypes.LastSevenDays
                Return GMSResource.GetString("Data.Comparator_Between")
            Case Else
                Return ""
        End Select
    End Function

#End Region

#Region "Internal Functions"

    ''' <summary>
    ''' The argument is a RequiredOrder. A value outside the loaded ordered array throws.
    ''' </summary>
    Public Function LookupRequiredFilterDefinition(ByVal i_Order As Integer) As FilterDefinition
        Return m_OrderedRequiredFilterDefs(i_Order)
    End Function

    ''' <summary>
    ''' A database null becomes an empty string, and any other value is converted with CType.
    ''' </summary>
    Public Function MakeSafeString(ByRef i_String As Object) As String
        If i_String Is System.DBNull.Value Then
            Return String.Empty
        Else
            Return CType(i_String, String)
        End If
    End Function

    ''' <summary>
    ''' A database null maps to NotDefined, and any other value is cast to the enum.
    ''' </summary>
    Private Function MakeSafeDDType(ByRef i_DDT As Object) As DropDownTypes
        If i_DDT Is System.DBNull.Value Then
            Return DropDownTypes.NotDefined
        Else
            Return CType(i_DDT, DropDownTypes)
        End If
    End Function

    Private Function MakeSafeFilterType(ByRef i_Type As Object) As FilterTypes
        If i_Type Is System.DBNull.Value Then
            Return FilterTypes.NotDefined
        Else
            Return CType(i_Type, FilterTypes)
        End If
    End Function

    Private Function MakeSafeDefaultValueType(ByRef i_Type As Object) As DefaultValueTypes
        If i_Type Is System.DBNull.Value Then
            Return DefaultValueTypes.NotDefined
        Else
            Return CType(i_Type, DefaultValueTypes)
        End If
    End Function

    ''' <summary>
    ''' A database null maps to -1, which matches the "not set" value that RequiredOrder and
    ''' DependsOn checks use elsewhere.
    ''' </summary>
    Private Function MakeSafeInt(ByRef i_Val As Object) As Integer
        If i_Val Is System.DBNull.Value Then
            Return -1
        Else
            Return CType(i_Val, Integer)
        End If

    End Function

#End Region


End Class
