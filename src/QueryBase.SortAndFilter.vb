Imports System
Imports System.Data
Imports DI5_DB

Partial Public Class QueryBase
    Implements IDisposable
#Region "Private members"

#End Region

#Region "Public Sort and Filter methods"
    ''' <summary>
    ''' Get Most Recent Data with recommeded sources, if Data is not presesnt for 2015 i.e exclude 2015 from main query
    ''' </summary>
    ''' <param name="p_SupressPaging"></param>
    ''' <param name="bExcludeYear2015">Exclude 2015</param>
    ''' <returns>Most recent data with Sources</returns>
    ''' <remarks>Called from Source Summary and Report as the filter type is diff from Data_GetMostRecent</remarks>
    Public Function Data_GetMostRecentWithRecommendedSource(Optional ByVal p_SupressPaging As Boolean = False, Optional ByVal bExcludeYear2015 As Boolean = False, Optional ByVal IC_Type As String = "") As DataView
        ' Builds the most-recent-data view with subgroup names attached. It loads the main rows as
        ' a "Parent" table keyed by Data_Nid. It then loads the subgroup rows referenced by the
        ' selected indicators as a "Child" table and links each of the four subgroup value columns
        ' to it through relations and expression columns. Next it keeps only the Data_NIds
        ' returned by MRDQuery_New. Last, it records the row count and paging state on the
        ' instance and returns either the full view or PagedData's page.
        Dim dvwResultantView As DataView

        ' The filter type is written to the shared selection before any query runs, so it stays
        ' MRD even if a later step throws.
        m_userSelection.FilterType = CurrentFilterType.MRD

        ' Create a Common Dataset for Data and Source
        Dim dsMainData As DataSet = m_ActiveConnection.ExecuteDataset(MainQueryWithRecommendedSource("", False, "", bExcludeYear2015, IC_Type))
        ' The working dataset is a copy and the fetched one is disposed at once. The table is
        ' renamed "Parent" because the relations and expressions below refer to it by that name.
        Dim dsData As DataSet = dsMainData.Copy
        dsData.Tables(0).TableName = "Parent"
        dsMainData.Dispose()
        dsMainData = Nothing

        ' Set the Relation For Source and Data
        Dim parentColumn(0) As DataColumn
        ' Making Data_Nid the primary key requires unique values. If the main query returns the
        ' same Data_Nid twice, setting the key throws.
        parentColumn(0) = dsData.Tables("Parent").Columns("Data_Nid")
        dsData.Tables("Parent").PrimaryKey = parentColumn

        ' Collects the comma-separated, de-duplicated subgroup NIds used by the selected
        ' indicators. It stays empty when no indicators are selected, and then the subgroup query
        ' further down loads every subgroup row.
        Dim strSubgroups As String = ""
        Dim dstTemp As DataSet
        If m_userSelection.Indicators.Length > 0 Then
            Dim dtrAge As DataRow
            Dim dtrSex As DataRow
            Dim dtrLocation As DataRow
            Dim dtrOther As DataRow
            Dim strAge As String
            ' ShowIUS decides what Indicators holds. When it is set, the list is matched against
            ' IUSNId values; otherwise it is matched against Indicator_NId. The same switch is
            ' repeated in each of the four lookups.
            strAge = "SELECT DISTINCT S.Subgroup_Val_Age FROM " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage _
                & " S," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS WHERE IUS.Subgroup_Val_NId=S.Subgroup_Val_NId AND S.Subgroup_Val_Age IS NOT NULL "
            If m_userSelection.ShowIUS Then
                strAge &= "AND IUS.IUSNId IN (" & m_userSelection.Indicators & ")"
            Else
                strAge &= "AND IUS.Indicator_NId IN (" & m_userSelection.Indicators & ") "
            End If
            dstTemp = m_ActiveConnection.ExecuteDataset(strAge)
            For Each dtrAge In dstTemp.Tables(0).Rows
                ' Wrapping both the list and the value in commas stops partial matches. With
                ' strSubgroups "3,12" and value "2", ",2," is not found in ",3,12," so "2" is
                ' appended, while a value of "12" is found and skipped.
                If ("," & strSubgroups & ",").IndexOf("," & dtrAge("Subgroup_Val_Age").ToString & ",") = -1 Then
                    If strSubgroups.Length > 0 Then strSubgroups &= ","
                    strSubgroups &= dtrAge("Subgroup_Val_Age").ToString
                End If
            Next
            ' Only the reference is dropped here; the temporary dataset is not disposed.
            dstTemp = Nothing

            ' Same lookup for the sex column. Its values merge into the same list, so one Child
            ' table serves all four relations.
            Dim strSex As String = "SELECT DISTINCT S.Subgroup_Val_Sex FROM " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage _
                & " S," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS WHERE IUS.Subgroup_Val_NId=S.Subgroup_Val_NId AND S.Subgroup_Val_Sex IS NOT NULL "
            If m_userSelection.ShowIUS Then
                strSex &= "AND IUS.IUSNId IN (" & m_userSelection.Indicators & ")"
            Else
                strSex &= "AND IUS.Indicator_NId IN (" & m_userSelection.Indicators & ") "
            End If
            dstTemp = m_ActiveConnection.ExecuteDataset(strSex)
            For Each dtrSex In dstTemp.Tables(0).Rows
                If ("," & strSubgroups & ",").IndexOf("," & dtrSex("Subgroup_Val_Sex").ToString & ",") = -1 Then
                    If strSubgroups.Length > 0 Then strSubgroups &= ","
                    strSubgroups &= dtrSex("Subgroup_Val_Sex").ToString
                End If
            Next
            dstTemp = Nothing

            ' Same lookup for the location column, appended to the shared list with the same
            ' duplicate test.
            Dim strLocation As String = "SELECT DISTINCT S.Subgroup_Val_Location FROM " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage _
                & " S," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS WHERE IUS.Subgroup_Val_NId=S.Subgroup_Val_NId AND S.Subgroup_Val_Location IS NOT NULL "
            If m_userSelection.ShowIUS Then
                strLocation &= "AND IUS.IUSNId IN (" & m_userSelection.Indicators & ")"
            Else
                strLocation &= "AND IUS.Indicator_NId IN (" & m_userSelection.Indicators & ") "
            End If
            dstTemp = m_ActiveConnection.ExecuteDataset(strLocation)
            For Each dtrLocation In dstTemp.Tables(0).Rows
                If ("," & strSubgroups & ",").IndexOf("," & dtrLocation("Subgroup_Val_Location").ToString & ",") = -1 Then
                    If strSubgroups.Length > 0 Then strSubgroups &= ","
                    strSubgroups &= dtrLocation("Subgroup_Val_Location").ToString
                End If
            Next
            dstTemp = Nothing

            ' Same lookup for the others column. After this block, strSubgroups holds every
            ' distinct subgroup NId that any of the four columns can reference.
            Dim strOther As String = "SELECT DISTINCT S.Subgroup_Val_Others FROM " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage _
                & " S," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS WHERE IUS.Subgroup_Val_NId=S.Subgroup_Val_NId AND S.Subgroup_Val_Others IS NOT NULL "
            If m_userSelection.ShowIUS Then
                strOther &= "AND IUS.IUSNId IN (" & m_userSelection.Indicators & ")"
            Else
                strOther &= "AND IUS.Indicator_NId IN (" & m_userSelection.Indicators & ") "
            End If
            dstTemp = m_ActiveConnection.ExecuteDataset(strOther)
            For Each dtrOther In dstTemp.Tables(0).Rows
                If ("," & strSubgroups & ",").IndexOf("," & dtrOther("Subgroup_Val_Others").ToString & ",") = -1 Then
                    If strSubgroups.Length > 0 Then strSubgroups &= ","
                    strSubgroups &= dtrOther("Subgroup_Val_Others").ToString
                End If
            Next
            dstTemp = Nothing
        End If
        ' With no collected NIds the WHERE is omitted, so every row of the subgroup table is
        ' loaded.
        Dim str As String = "SELECT DISTINCT Subgroup_Nid,Subgroup_Name,Subgroup_Global FROM " & m_userSelection.DataPrefix & "Subgroup" & m_userSelection.DefaultLanguage
        If strSubgroups.Length > 0 Then str = str & " WHERE Subgroup_Nid IN (" & strSubgroups & ")"

        Dim dsSubgroup As DataSet = m_ActiveConnection.ExecuteDataset(str)
        ' The table is copied because a DataTable can belong to only one DataSet; adding the
        ' fetched table itself would throw.
        dsData.Tables.Add(dsSubgroup.Tables(0).Copy())
        dsData.Tables(1).TableName = "Child"
        dsSubgroup.Dispose()
        dsSubgroup = Nothing
        Dim parentColumnSG(0) As DataColumn
        ' The key on Subgroup_Nid makes Subgroup_Nid unique. Because the query is DISTINCT over
        ' three columns, one NId with two different names or globals would make this assignment
        ' throw.
        parentColumnSG(0) = dsData.Tables("Child").Columns("Subgroup_Nid")
        dsData.Tables("Child").PrimaryKey = parentColumnSG

        With dsData
            ' In these relations the "Child" table is the parent side and "Parent" is the child
            ' side. Passing False creates no constraints, so data rows whose subgroup value has no
            ' matching Subgroup_Nid are still allowed. The paired columns must share a data type
            ' or Add throws.
            .Relations.Add("RelAge", .Tables("Child").Columns("Subgroup_Nid"), .Tables("Parent").Columns("Subgroup_Val_Age"), False)
            .Relations.Add("RelSex", .Tables("Child").Columns("Subgroup_Nid"), .Tables("Parent").Columns("Subgroup_val_Sex"), False)
            .Relations.Add("RelLoc", .Tables("Child").Columns("Subgroup_Nid"), .Tables("Parent").Columns("Subgroup_Val_Location"), False)
            .Relations.Add("RelOther", .Tables("Child").Columns("Subgroup_Nid"), .Tables("Parent").Columns("Subgroup_Val_Others"), False)
            ' Each expression reads the matching "Child" row through its relation. For example, a
            ' row with Subgroup_Val_Age 5 gets Subgroup_Age set to the Subgroup_Name of the Child
            ' row whose Subgroup_Nid is 5. If there is no match, the value is DBNull.
            With .Tables("Parent").Columns
                .Add("Subgroup_Age").Expression = "parent(RelAge).Subgroup_Name"
                .Add("Subgroup_Age_Global").Expression = "parent(RelAge).Subgroup_Global"
                .Add("Subgroup_Sex").Expression = "parent(RelSex).Subgroup_Name"
                .Add("Subgroup_Sex_Global").Expression = "parent(RelSex).Subgroup_Global"
                .Add("Subgroup_Location").Expression = "parent(RelLoc).Subgroup_Name"
                .Add("Subgroup_Location_Global").Expression = "parent(RelLoc).Subgroup_Global"
                .Add("Subgroup_Others").Expression = "parent(RelOther).Subgroup_Name"
                .Add("Subgroup_Others_Global").Expression = "parent(RelOther).Subgroup_Global"
            End With
        End With

        ' Commits the loaded rows and the added columns so every row is Unchanged before the view
        ' and its filter are built on it.
        dsData.AcceptChanges()
        ' Tables(0) is the table renamed "Parent" above, so the view runs over the data rows with
        ' their expression columns.
        dvwResultantView = dsData.Tables(0).DefaultView

        ' The returned string is used as a comma-separated list of Data_NId values, and it is
        ' spliced directly into an IN filter.
        Dim strMostRecentFilter As String = MRDQuery_New(dvwResultantView)

        ' An empty list becomes "0" so the filter still parses, since "Data_NId in ()" is not a
        ' valid expression. The view is then empty unless some row has Data_NId 0.
        If strMostRecentFilter.Length = 0 Then strMostRecentFilter = "0"
        dvwResultantView.RowFilter = "Data_NId in (" & strMostRecentFilter & ")"

        ' m_Records and m_PagingRequired are shared instance state and reflect the filtered count,
        ' not the raw query count.
        m_Records = dvwResultantView.Count


        ' With PageAfter 100 and 250 filtered rows, paging is flagged as required. If
        ' p_SupressPaging is True, the whole view is returned, but m_PagingRequired still reads
        ' True.
        m_PagingRequired = (m_Records > m_userSelection.PageAfter)
        If dvwResultantView.Count > m_userSelection.PageAfter AndAlso p_SupressPaging = False Then
            Return PagedData(dvwResultantView)
        Else
            Return dvwResultantView
        End If
    End Function
    ''' <summary>
    ''' Replaces the stored filter and switches the filter type back to Normal, so a call made after
    ''' a most-recent-data view returns a normal filtered view again.
    ''' </summary>
    Public Function Data_GetFilteredRecords(ByVal value As String) As DataView
        m_userSelection.Filters = value
        m_userSelection.FilterType = CurrentFilterType.Normal
        Return Data_GetDataView_Fast(False)
    End Function
    ''' <summary>
    ''' Only the sort is changed; the current filter type and filters are kept and reapplied by the
    ''' rebuild.
    ''' </summary>
    Public Function Data_GetSortColumns(ByVal Value As String) As DataView
        m_userSelection.Sort = Value
        Return Data_GetDataView_Fast(False)
    End Function

#End Region

#Region "Public functions"

#Region "Used by all forms - Latest code"

    ''' <summary>
    ''' Builds a DISTINCT query that lists the deleted entries of one category (source, subgroup or
    ''' unit) along with their names. It returns Nothing when the category is not handled or its
    ''' deleted list is empty, because strSQL then stays empty.
    ''' </summary>
    Public Function Data_ChangeFilter(ByVal p_selectedType As Integer) As DataView
        Dim strSQL As String = ""
        Dim dvwResultantView As DataView = Nothing
        Dim bUniqueSourceChecked As Boolean
        Select Case p_selectedType
            Case SelectionType.Source
                ' The flag is the inverse of FilterBySource. When the flag is True, the query
                ' selects the IUSNID_Source composite key and filters on source NIds; when it is
                ' False, it selects Source_NId and filters on quoted composite keys.
                bUniqueSourceChecked = Not m_userSelection.FilterBySource
                If m_userSelection.SourceDeleted.Length > 0 Then

                    strSQL = "SELECT DISTINCT "
                    If bUniqueSourceChecked Then
                        ' The composite key is each NId cast to a string by TypeCastToString for
                        ' the server type, then joined with '_'. For example, IUSNID 12 with
                        ' Source_NId 7 gives "12_7".
                        strSQL &= DataBase.TypeCastToString("D.IUSNID", m_userSelection.ServerType) _
                                & " + '_' + " & DataBase.TypeCastToString("D.Source_NId", m_userSelection.ServerType) & " AS IUSS, " _
                                & "I.Indicator_Name,I.indicator_Global,I.Indicator_Nid,U.Unit_Name, " _
                                & " S.Subgroup_Val,U.Unit_Global,S.Subgroup_Val_Global "
                    Else
                        strSQL &= "D.Source_NId"
                    End If
                    strSQL &= ",IC.IC_Name,IC.IC_Global"

                    ' The tables are comma-joined, with the joins in the WHERE clause. Area and
                    ' TimePeriod are included, so only data rows whose area and time period exist
                    ' are counted.
                    strSQL &= " FROM " _
                    & m_userSelection.DataPrefix & "Indicator_Classifications" _
                    & m_userSelection.DefaultLanguage & " IC," _
                    & m_userSelection.DataPrefix & "Data D," _
                    & m_userSelection.DataPrefix & "Subgroup_Vals" _
                    & m_userSelection.DefaultLanguage & " S," _
                    & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," _
                    & m_userSelection.DataPrefix & "Unit" _
                    & m_userSelection.DefaultLanguage & " U," _
                    & m_userSelection.DataPrefix & "Indicator" _
                    & m_userSelection.DefaultLanguage & " I," _
                    & m_userSelection.DataPrefix & "Area" _
                    & m_userSelection.DefaultLanguage & " A," _
                    & m_userSelection.DataPrefix & "TimePeriod T " _
                                & "WHERE S.Subgroup_Val_NId = IUS.Subgroup_Val_NId" _
                                & " And IUS.Unit_NId = U.Unit_NId" _
                                & " And IUS.Indicator_NId = I.Indicator_NId" _
                                & " AND D.IUSNID = IUS.IUSNId" _
                                & " AND IC.IC_NId = D.Source_NId" _
                                & " AND D.Timeperiod_Nid=T.TimePeriod_Nid" _
                                & " AND D.Area_Nid=A.Area_Nid"

                    ' Indicator, area and time restrictions are added only when their lists are
                    ' non-empty; an empty list means no restriction on that column.
                    If m_userSelection.Indicators.Length > 0 Then
                        If m_userSelection.ShowIUS = False Then
                            strSQL &= " AND IUS.Indicator_Nid in (" & m_userSelection.Indicators & ") "
                        Else
                            strSQL &= " AND D.IUSNID in (" & m_userSelection.Indicators & ")"
                        End If
                    End If
                    If m_userSelection.Areas.Length > 0 Then strSQL &= " AND D.Area_NId in (" & m_userSelection.Areas & ")"
                    If m_userSelection.Time.Length > 0 Then strSQL &= " AND D.Timeperiod_NId in (" & m_userSelection.Time & ")"
                    ' SourceDeleted is passed through ToNIdList or ToQuotedList, depending on
                    ' which key the IN clause compares against.
                    If bUniqueSourceChecked Then
                        strSQL &= " AND D.Source_NId IN (" & ToNIdList(m_userSelection.SourceDeleted) & ")"
                    Else
                        strSQL &= " AND " & DataBase.TypeCastToString("D.IUSNID", m_userSelection.ServerType) _
                                & " + '_' + " & DataBase.TypeCastToString("D.Source_NId", m_userSelection.ServerType) _
                                & " IN (" & ToQuotedList(m_userSelection.SourceDeleted) & ")"
                    End If
                End If
            Case SelectionType.Subgroup
                ' Same structure as the source case. When the flag is True, the key is
                ' Indicator_NId_Subgroup_Val_NId aliased ISG; otherwise it is Subgroup_Val_NId
                ' alone.
                bUniqueSourceChecked = Not m_userSelection.FilterBySubgroup
                If m_userSelection.SubgroupDeleted.Length > 0 Then

                    strSQL = "SELECT DISTINCT "
                    If bUniqueSourceChecked Then
                        strSQL &= DataBase.TypeCastToString("I.Indicator_NId", m_userSelection.ServerType) _
                        & " + '_' + " & DataBase.TypeCastToString("S.Subgroup_Val_NId", m_userSelection.ServerType) _
                        & " AS ISG,I.Indicator_Name,I.indicator_Global,I.Indicator_Nid,"
                    Else
                        strSQL &= "S.Subgroup_Val_NId,"
                    End If
                    strSQL &= "S.Subgroup_Val,S.Subgroup_Val_Global "

                    strSQL &= " FROM " _
                    & m_userSelection.DataPrefix & "Indicator_Classifications" _
                    & m_userSelection.DefaultLanguage & " IC," _
                    & m_userSelection.DataPrefix & "Data D," _
                    & m_userSelection.DataPrefix & "Subgroup_Vals" _
                    & m_userSelection.DefaultLanguage & " S," _
                    & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," _
                    & m_userSelection.DataPrefix & "Unit" _
                    & m_userSelection.DefaultLanguage & " U," _
                    & m_userSelection.DataPrefix & "Indicator" _
                    & m_userSelection.DefaultLanguage & " I," _
                    & m_userSelection.DataPrefix & "Area" _
                    & m_userSelection.DefaultLanguage & " A," _
                    & m_userSelection.DataPrefix & "TimePeriod T " _
                                & "WHERE S.Subgroup_Val_NId = IUS.Subgroup_Val_NId" _
                                & " AND IUS.Unit_NId = U.Unit_NId" _
                                & " And IUS.Indicator_NId = I.Indicator_NId" _
                                & " AND D.IUSNID = IUS.IUSNId" _
                                & " AND IC.IC_NId = D.Source_NId" _
                                & " AND D.Timeperiod_Nid=T.TimePEriod_Nid" _
                                & " AND D.Area_Nid=A.Area_Nid"

                    If m_userSelection.Indicators.Length > 0 Then
                        If m_userSelection.ShowIUS = False Then
                            strSQL &= " AND IUS.Indicator_Nid in (" & m_userSelection.Indicators & ") "
                        Else
                            strSQL &= " AND D.IUSNID in (" & m_userSelection.Indicators & ")"
                        End If
                    End If
                    If m_userSelection.Areas.Length > 0 Then strSQL &= " AND D.Area_NId in (" & m_userSelection.Areas & ")"
                    If m_userSelection.Time.Length > 0 Then strSQL &= " AND D.Timeperiod_NId in (" & m_userSelection.Time & ")"
                    ' SubgroupDeleted goes through ToNIdList for the plain NId match, or through
                    ' ToQuotedList for the composite-key match.
                    If bUniqueSourceChecked Then
                        strSQL &= " AND S.Subgroup_Val_NId IN (" & ToNIdList(m_userSelection.SubgroupDeleted) & ")"
                    Else
                        strSQL &= " AND " & DataBase.TypeCastToString("I.Indicator_NId", m_userSelection.ServerType) _
                                & "+ '_' + " & DataBase.TypeCastToString("S.Subgroup_Val_NId", m_userSelection.ServerType) _
                                & " IN (" & ToQuotedList(m_userSelection.SubgroupDeleted) & ")"
                    End If
                End If
            Case SelectionType.Units
                ' Same structure again, using an Indicator_NId_Unit_NId key aliased IU.
                bUniqueSourceChecked = Not m_userSelection.FilterByUnit
                If m_userSelection.UnitDeleted.Length > 0 Then

                    strSQL = "SELECT DISTINCT "
                    If bUniqueSourceChecked Then
                        strSQL &= DataBase.TypeCastToString("I.Indicator_NId", m_userSelection.ServerType) _
                                & "+ '_' + " & DataBase.TypeCastToString("U.Unit_NId", m_userSelection.ServerType) _
                                & " AS IU, I.Indicator_Name,I.indicator_Global,I.Indicator_Nid"
                    Else
                        strSQL &= "U.Unit_Nid"
                    End If
                    strSQL &= ",U.Unit_Name, U.Unit_Global"

                    strSQL &= " FROM " _
                    & m_userSelection.DataPrefix & "Indicator_Classifications" _
                    & m_userSelection.DefaultLanguage & " IC," _
                    & m_userSelection.DataPrefix & "Data D," _
                    & m_userSelection.DataPrefix & "Subgroup_Vals" _
                    & m_userSelection.DefaultLanguage & " S," _
                    & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," _
                    & m_userSelection.DataPrefix & "Unit" _
                    & m_userSelection.DefaultLanguage & " U," _
                    & m_userSelection.DataPrefix & "Indicator" _
                    & m_userSelection.DefaultLanguage & " I," _
                    & m_userSelection.DataPrefix & "Area" _
                    & m_userSelection.DefaultLanguage & " A," _
                    & m_userSelection.DataPrefix & "TimePeriod T " _
                                & "WHERE S.Subgroup_Val_NId = IUS.Subgroup_Val_NId" _
                                & " AND IUS.Unit_NId = U.Unit_NId" _
                                & " And IUS.Indicator_NId = I.Indicator_NId" _
                                & " AND D.IUSNID = IUS.IUSNId" _
                                & " AND IC.IC_NId = D.Source_NId" _
                                & " AND D.Timeperiod_Nid=T.TimePEriod_Nid" _
                                & " AND D.Area_Nid=A.Area_Nid"

                    If m_userSelection.Indicators.Length > 0 Then
                        If m_userSelection.ShowIUS = False Then
                            strSQL &= " AND IUS.Indicator_Nid in (" & m_userSelection.Indicators & ") "
                        Else
                            strSQL &= " AND D.IUSNID in (" & m_userSelection.Indicators & ")"
                        End If
                    End If
                    If m_userSelection.Areas.Length > 0 Then strSQL &= " AND D.Area_NId in (" & m_userSelection.Areas & ")"
                    If m_userSelection.Time.Length > 0 Then strSQL &= " AND D.Timeperiod_NId in (" & m_userSelection.Time & ")"
                    ' Unlike the other two cases, UnitDeleted is inserted as it stands in both
                    ' branches. It must therefore already be in the form each IN clause compares
                    ' against.
                    If bUniqueSourceChecked Then
                        strSQL &= " AND U.Unit_NId IN (" & m_userSelection.UnitDeleted & ")"
                    Else
                        strSQL &= " AND " & DataBase.TypeCastToString("I.Indicator_NId", m_userSelection.ServerType) _
                                & "+ '_' + " & DataBase.TypeCastToString("U.Unit_NId", m_userSelection.ServerType) _
                                & " IN (" & m_userSelection.UnitDeleted & ")"
                    End If
                End If
        End Select

        ' An empty strSQL means no query was built, and the still-Nothing view is returned.
        If strSQL.Length > 0 Then
            Return ExtractDataView(strSQL)
        Else
            Return dvwResultantView
        End If

    End Function

#End Region

#Region "Unused  by DATA - Commited code"

    ''' <summary>
    ''' Loads the main rows and the source, unit and subgroup lookup lists into one dataset as MAIN,
    ''' SOURCE, UNIT and SP, with indexes 0 to 3 fixed by the order of addition. It relates each
    ''' lookup table to MAIN, then returns the requested lookup view filtered to entries that have
    ''' at least one MAIN row.
    ''' </summary>
    Public Function Data_GetSelected_Fast(ByVal p_Selectedtype As Integer) As DataView
        Dim dsTemp As DataSet = m_ActiveConnection.ExecuteDataset(MainQuery("", False, ""))
        Dim dsMain As DataSet = dsTemp.Copy
        dsTemp.Dispose()
        dsTemp = Nothing
        dsMain.Tables(0).TableName = "MAIN"
        ' Each lookup table is copied out of the dataset ExecuteDataset returns, because a table
        ' can belong to only one DataSet. Those temporary datasets are not disposed here.
        dsMain.Tables.Add(m_ActiveConnection.ExecuteDataset(SourceQuery).Tables(0).Copy())
        dsMain.Tables(1).TableName = "SOURCE"

        dsMain.Tables.Add(m_ActiveConnection.ExecuteDataset(UnitQuery).Tables(0).Copy())
        dsMain.Tables(2).TableName = "UNIT"

        dsMain.Tables.Add(m_ActiveConnection.ExecuteDataset(SubgroupQuery).Tables(0).Copy())
        dsMain.Tables(3).TableName = "SP"

        ' The key used to match sources depends on FilterBySource: by source NId against IC_NId,
        ' or by the composite IUSS column. The chosen columns must exist in both the lookup and
        ' the main query output. The same rule applies to the unit and subgroup relations below.
        If m_userSelection.FilterBySource = True Then
            dsMain.Relations.Add("relSource", _
                dsMain.Tables(1).Columns("Source_NId"), _
                dsMain.Tables(0).Columns("IC_NId"), False)
        Else
            dsMain.Relations.Add("relSource", dsMain.Tables(1).Columns("IUSS"), dsMain.Tables(0).Columns("IUSS"), False)
        End If
        If m_userSelection.FilterByUnit = True Then
            dsMain.Relations.Add("relUnit", _
            dsMain.Tables(2).Columns("Unit_NId"), _
            dsMain.Tables(0).Columns("Unit_NId"), False)
        Else
            dsMain.Relations.Add("relUnit", dsMain.Tables(2).Columns("IU"), dsMain.Tables(0).Columns("IU"), False)
        End If

        If m_userSelection.FilterBySubgroup Then
            dsMain.Relations.Add("relSG", dsMain.Tables(3).Columns("Subgroup_Val_NId"), dsMain.Tables(0).Columns("Subgroup_Val_NId"), False)
        Else
            dsMain.Relations.Add("relSG", dsMain.Tables(3).Columns("ISG"), dsMain.Tables(0).Columns("ISG"), False)

        End If

        ' "count(child.X)" works without a relation name because each lookup table is the parent
        ' in exactly one relation. For example, a source with three matching MAIN rows is kept and
        ' one with none is hidden. A type not listed returns Nothing.
        Select Case p_Selectedtype
            Case SelectionType.Source
                Data_GetSelected_Fast = dsMain.Tables(1).DefaultView()
                If m_userSelection.FilterBySource Then
                    Data_GetSelected_Fast.RowFilter = "count(child.IC_NId)>0"
                Else
                    Data_GetSelected_Fast.RowFilter = "count(child.IUSS)>0"
                End If

            Case SelectionType.Subgroup
                Data_GetSelected_Fast = dsMain.Tables(3).DefaultView()
                If m_userSelection.FilterBySubgroup Then
                    Data_GetSelected_Fast.RowFilter = "count(child.Subgroup_Val_NId)>0"
                Else
                    Data_GetSelected_Fast.RowFilter = "count(child.ISG)>0"
                End If

            Case SelectionType.Units
                Data_GetSelected_Fast = dsMain.Tables(2).DefaultView()
                If m_userSelection.FilterByUnit Then
                    Data_GetSelected_Fast.RowFilter = "count(child.Unit_NId)>0"
                Else
                    Data_GetSelected_Fast.RowFilter = "count(child.IU)>0"
                End If
        End Select

    End Function
    ''''''''''''''''''Changes for perfomance
    Public Function Data_GetSelected(ByVal p_Selectedtype As Integer) As DataView
        ' Builds a SQL condition that drops deleted items before loading. For example,
        ' SourceDeleted "4,9" with FilterBySource True and UnitDeleted "2" with FilterByUnit True
        ' gives "[r].IC_NId NOT IN (4,9) AND [r].Unit_NId NOT IN (2)". The column used for each
        ' category follows the same FilterBy flags as the relations below.
        Dim strFilterExpressionDeleted As String = ""
        If m_userSelection.SourceDeleted.Length > 0 Then
            If strFilterExpressionDeleted.Length > 0 Then
                strFilterExpressionDeleted &= " AND "
            End If
            If m_userSelection.FilterBySource = True Then
                strFilterExpressionDeleted &= "[r].IC_NId NOT IN (" & m_userSelection.SourceDeleted & ")"
            Else
                strFilterExpressionDeleted &= "[r].IUSS NOT IN (" & m_userSelection.SourceDeleted & ")"
            End If
        End If
        If m_userSelection.UnitDeleted.Length > 0 Then
            If strFilterExpressionDeleted.Length > 0 Then
                strFilterExpressionDeleted &= " AND "
            End If
            If m_userSelection.FilterByUnit = True Then
                strFilterExpressionDeleted &= "[r].Unit_NId NOT IN (" & m_userSelection.UnitDeleted & ")"
            Else
                strFilterExpressionDeleted &= "[r].IU NOT IN (" & m_userSelection.UnitDeleted & ")"
            End If
        End If
        If m_userSelection.SubgroupDeleted.Length > 0 Then
            If strFilterExpressionDeleted.Length > 0 Then
                strFilterExpressionDeleted &= " AND "
            End If
            If m_userSelection.FilterBySubgroup = True Then
                strFilterExpressionDeleted &= "[r].Subgroup_Val_NId NOT IN (" & m_userSelection.SubgroupDeleted & ")"
            Else
                strFilterExpressionDeleted &= "[r].ISG NOT IN (" & m_userSelection.SubgroupDeleted & ")"
            End If
        End If

        Dim dsMain As DataSet
        If (strFilterExpressionDeleted.Length > 0) Then
            ' MainQuery is wrapped as a derived table aliased [r] so the NOT IN conditions apply
            ' to its output columns.
            Dim dsFiltered As DataSet = m_ActiveConnection.ExecuteDataset("SELECT * FROM (" & MainQuery("", False, "") & ") [r] WHERE " & strFilterExpressionDeleted)
            dsMain = dsFiltered.Copy
            dsFiltered.Dispose()
            dsFiltered = Nothing
        Else
            Dim dsAll As DataSet = m_ActiveConnection.ExecuteDataset(MainQuery("", False, ""))
            dsMain = dsAll.Copy
            dsAll.Dispose()
            dsAll = Nothing
        End If

        ' The lookup tables are loaded unfiltered. Deleted entries still drop out of the returned
        ' list, because all their MAIN rows were excluded above and the count filter then finds
        ' none.
        dsMain.Tables(0).TableName = "MAIN"
        dsMain.Tables.Add(m_ActiveConnection.ExecuteDataset(SourceQuery).Tables(0).Copy())
        dsMain.Tables(1).TableName = "SOURCE"

        dsMain.Tables.Add(m_ActiveConnection.ExecuteDataset(UnitQuery).Tables(0).Copy())
        dsMain.Tables(2).TableName = "UNIT"

        dsMain.Tables.Add(m_ActiveConnection.ExecuteDataset(SubgroupQuery).Tables(0).Copy())
        dsMain.Tables(3).TableName = "SP"

        ' These relations mirror Data_GetSelected_Fast, so the same key columns must exist in both
        ' the lookup and main query output.
        If m_userSelection.FilterBySource = True Then
            dsMain.Relations.Add("relSource", _
                dsMain.Tables(1).Columns("Source_NId"), _
                dsMain.Tables(0).Columns("IC_NId"), False)
        Else
            dsMain.Relations.Add("relSource", dsMain.Tables(1).Columns("IUSS"), dsMain.Tables(0).Columns("IUSS"), False)
        End If
        If m_userSelection.FilterByUnit = True Then
            dsMain.Relations.Add("relUnit", _
            dsMain.Tables(2).Columns("Unit_NId"), _
            dsMain.Tables(0).Columns("Unit_NId"), False)
        Else
            dsMain.Relations.Add("relUnit", dsMain.Tables(2).Columns("IU"), dsMain.Tables(0).Columns("IU"), False)
        End If

        If m_userSelection.FilterBySubgroup Then
            dsMain.Relations.Add("relSG", dsMain.Tables(3).Columns("Subgroup_Val_NId"), dsMain.Tables(0).Columns("Subgroup_Val_NId"), False)
        Else
            dsMain.Relations.Add("relSG", dsMain.Tables(3).Columns("ISG"), dsMain.Tables(0).Columns("ISG"), False)

        End If

        ' Each category returns its lookup table's view, filtered to rows that still have MAIN
        ' children. Any other type leaves the result Nothing.
        Select Case p_Selectedtype
            Case SelectionType.Source
                Data_GetSelected = dsMain.Tables(1).DefaultView()
                If m_userSelection.FilterBySource Then
                    Data_GetSelected.RowFilter = "count(child.IC_NId)>0"
                Else
                    Data_GetSelected.RowFilter = "count(child.IUSS)>0"
                End If

            Case SelectionType.Subgroup
                Data_GetSelected = dsMain.Tables(3).DefaultView()
                If m_userSelection.FilterBySubgroup Then
                    Data_GetSelected.RowFilter = "count(child.Subgroup_Val_NId)>0"
                Else
                    Data_GetSelected.RowFilter = "count(child.ISG)>0"
                End If

            Case SelectionType.Units
                Data_GetSelected = dsMain.Tables(2).DefaultView()
                If m_userSelection.FilterByUnit Then
                    Data_GetSelected.RowFilter = "count(child.Unit_NId)>0"
                Else
                    Data_GetSelected.RowFilter = "count(child.IU)>0"
                End If
        End Select


    End Function
    ''' <summary>
    ''' Clears all four deleted lists and the filters, resets the sort to "TimePeriod DESC" and
    ''' rebuilds. The filter type itself is left as it was.
    ''' </summary>
    Public Function Data_GetRestoreData() As DataView
        m_userSelection.NormalDeleted = ""
        m_userSelection.SourceDeleted = ""
        m_userSelection.UnitDeleted = ""
        m_userSelection.SubgroupDeleted = ""

        m_userSelection.Filters = ""
        m_userSelection.Sort = "TimePeriod DESC"
        Return Data_GetDataView_Fast(False)
    End Function
    ''changes for undelete for perfomance
    Public Function Data_GetUndeleteRecords() As DataView
        ' Only the normal deletions are cleared; source, unit and subgroup deletions stay in force
        ' for the rebuild.
        m_userSelection.NormalDeleted = ""
        Return Data_GetDataView_Fast(False)
    End Function
    ''' <summary>
    ''' Type 0 merges the comma-separated ids into NormalDeleted, skipping ids already present with
    ''' the same comma-wrapped test. For example, "5,8" plus "8,11" becomes "5,8,11". The category
    ''' types replace their deleted list with value instead of merging. An unlisted type changes
    ''' nothing, but the view is still rebuilt.
    ''' </summary>
    Public Function Data_GetDeleteRecords(ByVal value As String, ByVal DeleteType As Integer) As DataView
        Select Case DeleteType
            Case 0
                Dim strArray() As String = Split(value, ",")
                Dim iCount As Integer

                For iCount = 0 To strArray.Length - 1
                    If ("," & m_userSelection.NormalDeleted & ",").IndexOf("," & strArray(iCount) & ",") = -1 Then
                        If m_userSelection.NormalDeleted.Length > 0 Then
                            m_userSelection.NormalDeleted = m_userSelection.NormalDeleted & ","
                        End If
                        m_userSelection.NormalDeleted = m_userSelection.NormalDeleted & strArray(iCount)
                    End If
                Next
                strArray = Nothing
            Case SelectionType.Source
                m_userSelection.SourceDeleted = value
            Case SelectionType.Subgroup
                m_userSelection.SubgroupDeleted = value
            Case SelectionType.Units
                m_userSelection.UnitDeleted = value
        End Select

        Return Data_GetDataView_Fast(False)
    End Function
    ''' <summary>
    ''' Picks one of the shared list queries by type and returns a view over a copy of its first
    ''' table. The copy is a standalone table, so the view stays usable after dsList is disposed.
    ''' Type 0 or an unlisted type leaves strQuery empty.
    ''' </summary>
    Public Function Data_GetUniqueList(ByVal Type As Integer) As DataView
        Dim strQuery As String = ""

        Select Case Type
            Case 0
            Case SelectionType.Source
                strQuery = SourceQuery
            Case SelectionType.Subgroup
                strQuery = SubgroupQuery
            Case SelectionType.Units
                strQuery = UnitQuery
            Case SelectionType.Indicator
                strQuery = IndicatorQuery
        End Select

        Dim dsList As DataSet

        dsList = m_ActiveConnection.ExecuteDataset(strQuery)
        Data_GetUniqueList = dsList.Tables(0).Copy().DefaultView
        dsList.Dispose()
        dsList = Nothing
    End Function

#End Region

#End Region

End Class
