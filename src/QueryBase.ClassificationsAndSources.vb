#Region "Imports"

Imports DI5_DB
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic

#End Region

Partial Public Class QueryBase
    Implements IDisposable

#Region "Declarations"

#End Region

#Region "Table Functions"

#Region "Classification"
    ''' <summary>
    ''' Builds one row per path through a classification tree of p_Levels levels, with an id column
    ''' and a name column for each level.
    ''' </summary>
    Public Function Table_GetHierarchy(ByVal p_Classification As String, ByVal p_Levels As Integer) As System.Data.DataView

        Dim l_strICCodeClDSQL As String, l_strTableSQL As String
        Dim l_strTableCode As String
        Dim l_strFromSQL As String = ""

        l_strICCodeClDSQL = ""
        l_strTableSQL = ""
        l_strTableCode = ""
        Dim l_lngLevelCnt As Integer
        ' Alias letters come from character code 64 + level, so level 1 gives A and level 2 gives
        ' B, and the columns are named AIC_Nid, AIC_Name and so on.
        For l_lngLevelCnt = 1 To p_Levels
            l_strTableCode = Convert.ToChar(64 + l_lngLevelCnt)
            l_strICCodeClDSQL &= l_strTableCode & ".IC_Nid as " & l_strTableCode & "IC_Nid,"
            If l_strTableSQL.Length > 0 Then l_strTableSQL &= ", "
            l_strTableSQL &= l_strTableCode & ".IC_Name as " & l_strTableCode & "IC_Name "
            If l_strFromSQL.Length > 0 Then l_strFromSQL &= ", "
            l_strFromSQL &= m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " " & l_strTableCode
        Next

        Dim l_strSQL As String = "SELECT " & l_strICCodeClDSQL & l_strTableSQL & " FROM " & l_strFromSQL
        l_strSQL &= " WHERE A.IC_Type = '"

        ' The string is compared with enum member names such as "Sector", so callers pass the name
        ' rather than the numeric value. Each name maps to a two-letter type code.
        Select Case p_Classification
            Case ClassificationType.Sector.ToString
                l_strSQL &= "SC"
            Case ClassificationType.CF.ToString
                l_strSQL &= "CF"
            Case ClassificationType.Convention.ToString
                l_strSQL &= "CN"
            Case ClassificationType.Goal.ToString
                l_strSQL &= "GL"
            Case ClassificationType.Institution.ToString
                l_strSQL &= "IT"
            Case ClassificationType.Source.ToString
                l_strSQL &= "SR"
            Case ClassificationType.Theme.ToString
                l_strSQL &= "TH"
        End Select
        ' Only alias A is checked for type and must be a root with IC_Parent_Nid -1. Each deeper
        ' alias is joined as the child of the one before.
        l_strSQL &= "' And A.IC_Parent_Nid=-1 "
        ' For p_Levels 3 this adds A.IC_Nid=B.IC_Parent_Nid and B.IC_Nid=C.IC_Parent_Nid.
        For l_lngLevelCnt = 1 To p_Levels - 1
            l_strSQL &= "And " & Convert.ToChar(64 + l_lngLevelCnt) & ".IC_Nid=" & Convert.ToChar(65 + l_lngLevelCnt) & ".IC_Parent_Nid "
        Next
        ' After the loop the counter holds p_Levels, also when p_Levels is 1 and the body never
        ' runs. So rows are ordered by the deepest alias's name, C.IC_Name for three levels.
        l_strSQL &= "ORDER BY " & Convert.ToChar(64 + l_lngLevelCnt) & ".IC_Name"
        ' Runs on the existing m_ActiveConnection without recreating it.
        Return m_ActiveConnection.ExtractDataView(l_strSQL)
    End Function
#End Region

#Region "Notes"
    ''' <summary>
    ''' Picks the data source by NotesFilter: the notes-limited data for Notes_DataNIds, or the
    ''' available data. Both calls pass True.
    ''' </summary>
    Public Function GetpValueFrDataV() As DataView

        If m_userSelection.NotesFilter Then
            Return Data_GetNotesDataView_Fast(m_userSelection.Notes_DataNIds, True)
        Else
            Return AvailableDataView_Fast(True)
        End If
    End Function

#End Region


#Region "ICName"
    ''' <summary>
    ''' Returns, for each indicator in p_IndNId, the classification of the given type that its IUS
    ''' rows are linked to, as the IC_Nid and IC_Name of alias ICA.
    ''' </summary>
    Public Function GetICName(ByVal p_IndNId As String, ByVal p_Level As Integer, ByVal p_Classification As String) As DataView
        Dim l_strSQL As String, l_strICSQL As String, l_strICCode As String
        Dim l_lngLevels As Integer, l_lngLevelCnt As Integer


        l_strSQL = "SELECT DISTINCT IUS.Indicator_Nid, "

        l_strICSQL = ""
        l_strICCode = ""

        ' Declares p_Level copies of the classification table, aliased ICA, ICB and so on, but
        ' selects columns only from ICA.
        For l_lngLevelCnt = 1 To p_Level
            If l_strICSQL.Length > 0 Then l_strICSQL &= ", "
            l_strICSQL &= m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC" & Convert.ToChar(64 + l_lngLevelCnt)
        Next

        If l_strICCode.Length > 0 Then l_strICCode &= ", "
        l_strICCode &= "IC" & Convert.ToChar(65) & ".IC_Nid, IC" & Convert.ToChar(65) & ".IC_Name"
        l_strSQL &= l_strICCode

        l_strSQL &= " FROM " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS, "
        l_strSQL &= m_userSelection.DataPrefix & "Indicator_Classifications_IUS ICIUS, "
        l_strSQL &= l_strICSQL
        l_strSQL &= " WHERE ICA.IC_Nid = ICIUS.IC_Nid AND "
        l_strSQL &= "ICIUS.IUSNid = IUS.IUSNid AND "
        l_strSQL &= "ICA.IC_Type = '"
        Select Case p_Classification
            Case ClassificationType.Sector.ToString
                l_strSQL &= "SC"
            Case ClassificationType.CF.ToString
                l_strSQL &= "CF"
            Case ClassificationType.Convention.ToString
                l_strSQL &= "CN"
            Case ClassificationType.Goal.ToString
                l_strSQL &= "GL"
            Case ClassificationType.Institution.ToString
                l_strSQL &= "IT"
            Case ClassificationType.Source.ToString
                l_strSQL &= "SR"
            Case ClassificationType.Theme.ToString
                l_strSQL &= "TH"
        End Select
        l_strSQL &= "' AND "


        l_strSQL &= "IUS.Indicator_Nid IN (" & p_IndNId & ")"
        ' Each later alias must be the parent of the one before, so with p_Level 2 a row is kept
        ' only when ICA has a parent row ICB. With p_Level 1 no chain is added.
        For l_lngLevelCnt = 2 To p_Level
            l_strSQL &= " AND IC" & Convert.ToChar(64 + l_lngLevelCnt) & ".IC_Nid = IC" & Convert.ToChar(64 + l_lngLevelCnt - 1) & ".IC_Parent_Nid "
        Next

        ' Any exception from the query is rethrown unchanged.
        Try
            Return m_ActiveConnection.ExtractDataView(l_strSQL)
        Catch ex As Exception
            Throw
        End Try
        Return Nothing

    End Function
#End Region


#Region "CAPIC_Name"
    ''' <summary>
    ''' Works like GetICName but also returns the name of ICA's parent ICB, so p_Level must be at
    ''' least 2 for the ICB alias to exist in FROM.
    ''' </summary>
    Public Function GetCAPICName(ByVal p_IndNId As String, ByVal p_Level As Integer, ByVal p_Classification As String) As DataView
        Dim l_strSQL As String, l_strICSQL As String, l_strICCode As String
        Dim l_lngLevels As Integer, l_lngLevelCnt As Integer

        l_strSQL = "SELECT DISTINCT IUS.Indicator_Nid, "

        l_strICSQL = ""
        l_strICCode = ""

        For l_lngLevelCnt = 1 To p_Level
            If l_strICSQL.Length > 0 Then l_strICSQL &= ", "
            l_strICSQL &= m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC" & Convert.ToChar(64 + l_lngLevelCnt)
        Next

        If l_strICCode.Length > 0 Then l_strICCode &= ", "
        l_strICCode &= "IC" & Convert.ToChar(65) & ".IC_Nid, IC" & Convert.ToChar(66) & ".IC_Name,IC" & Convert.ToChar(65) & ".IC_Name"
        l_strSQL &= l_strICCode

        l_strSQL &= " FROM " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS, "
        l_strSQL &= m_userSelection.DataPrefix & "Indicator_Classifications_IUS ICIUS, "
        l_strSQL &= l_strICSQL
        l_strSQL &= " WHERE ICA.IC_Nid = ICIUS.IC_Nid AND "
        l_strSQL &= "ICIUS.IUSNid = IUS.IUSNid AND "
        l_strSQL &= "ICA.IC_Type = '"
        Select Case p_Classification
            Case ClassificationType.Sector.ToString
                l_strSQL &= "SC"
            Case ClassificationType.CF.ToString
                l_strSQL &= "CF"
            Case ClassificationType.Convention.ToString
                l_strSQL &= "CN"
            Case ClassificationType.Goal.ToString
                l_strSQL &= "GL"
            Case ClassificationType.Institution.ToString
                l_strSQL &= "IT"
            Case ClassificationType.Source.ToString
                l_strSQL &= "SR"
            Case ClassificationType.Theme.ToString
                l_strSQL &= "TH"
        End Select
        l_strSQL &= "' AND "

        l_strSQL &= "IUS.Indicator_Nid IN (" & p_IndNId & ")"
        For l_lngLevelCnt = 2 To p_Level
            l_strSQL &= " AND IC" & Convert.ToChar(64 + l_lngLevelCnt) & ".IC_Nid = IC" & Convert.ToChar(64 + l_lngLevelCnt - 1) & ".IC_Parent_Nid "
            ' Also requires the child alias at each step to have a parent id other than -1.
            l_strSQL &= " AND IC" & Convert.ToChar(64 + l_lngLevelCnt - 1) & ".IC_Parent_Nid <> -1 "
        Next

        Try
            Return m_ActiveConnection.ExtractDataView(l_strSQL)
        Catch ex As Exception
            Throw
        End Try
        Return Nothing

    End Function
#End Region


#Region "LastLevelData"
    ''' <summary>
    ''' Maps each listed classification id to its linked IUS ids, one distinct pair per row.
    ''' </summary>
    Public Function Table_GetLastLevelData(ByVal p_LastLevelClasses As String) As DataView
        Return ExtractDataView("SELECT DISTINCT IC_NID,IUSNID FROM " & m_userSelection.DataPrefix & "Indicator_Classifications_IUS WHERE IC_NID IN(" & p_LastLevelClasses & ")")
    End Function
#End Region

#Region "Classification Web"
    ''' <summary>
    ''' Returns classification paths of p_levels levels. Each row carries an IUSNID column with a
    ''' comma list of the IUS ids linked to its deepest node.
    ''' </summary>
    Public Function Table_Web_GetHierarchy(ByVal p_Classification As Integer, ByVal p_levels As Integer, ByVal p_SelectedClassifications As String) As DataView
        Dim l_StrSql As String
        Dim l_strFromClause As String = ""
        Dim l_strSelect As String = ""
        Dim l_strWhere As String = ""
        Dim l_ic As String = ""
        Dim l_strWhereClause As String = ""
        Dim l_strTypeCode As String
        Dim l_DtClassifications As DataTable
        Dim i As Integer
        Dim l_drClassifications As DataRow
        Dim l_strClasification As String = ""

        ' The numeric p_Classification is compared with ClassificationType values, unlike
        ' Table_GetHierarchy, which takes the member name.
        Select Case p_Classification
            Case ClassificationType.Sector
                l_strTypeCode &= "SC"
            Case ClassificationType.CF
                l_strTypeCode &= "CF"
            Case ClassificationType.Convention
                l_strTypeCode &= "CN"
            Case ClassificationType.Goal
                l_strTypeCode &= "GL"
            Case ClassificationType.Institution
                l_strTypeCode &= "IT"
            Case ClassificationType.Source
                l_strTypeCode &= "SR"
            Case ClassificationType.Theme
                l_strTypeCode &= "TH"
        End Select

        'for loop for generating the select and from clause
        For i = 1 To p_levels
            If l_strSelect.Length > 0 Then l_strSelect = l_strSelect & ","
            If l_strFromClause.Length > 0 Then l_strFromClause = l_strFromClause & ","
            If l_strWhereClause.Length > 0 Then l_strWhereClause = l_strWhereClause & " AND "
            ' Columns are named Level1NID, Level1Name and so on, and the code below reads them
            ' back by these names.
            l_strSelect = l_strSelect & "L" & i & ".IC_Nid AS [Level" & i & "NID],L" & i & ".IC_Name AS [Level" & i & "Name]"
            l_strFromClause = l_strFromClause & m_userSelection.DataPrefix & _
                        "Indicator_Classifications" & m_userSelection.DefaultLanguage & " [L" & i & "]"

            ' L1 is the top of the path; for p_levels 2 the condition is
            ' L1.IC_NId=L2.IC_Parent_NId.
            If i > 1 Then
                l_strWhereClause = l_strWhereClause & "L" & i - 1 & ".IC_NId=L" & i & ".IC_Parent_NId"
            End If
        Next

        'where clause
        l_StrSql = "SELECT DISTINCT " & l_strSelect & " FROM " & l_strFromClause & " WHERE " & l_strWhereClause

        ' With p_levels 1 there is no join condition, so the type test follows WHERE directly.
        If l_strWhereClause.Length > 0 Then
            l_StrSql = l_StrSql & " AND "
        End If

        ' The type code is checked on the deepest alias, while the optional selection list limits
        ' the top level L1.
        l_StrSql = l_StrSql & "L" & p_levels & ".IC_Type='" & l_strTypeCode & "'"


        If p_SelectedClassifications.Length > 0 Then
            l_StrSql = l_StrSql & " AND L1.IC_NId IN (" & p_SelectedClassifications & ")"
        End If

        Dim dsDataSet As System.Data.DataSet
        dsDataSet = m_ActiveConnection.ExecuteDataset(l_StrSql)
        ' The table is copied out of the dataset before the dataset is disposed, and the copy is
        ' the table that gets the new column.
        l_DtClassifications = dsDataSet.Tables(0).Copy()
        dsDataSet.Dispose()
        dsDataSet = Nothing



        'adding IUSNId column and setting the IUSNId's comma sepairated
        With l_DtClassifications
            ' IUSNID is added as a string column and filled in per row below.
            .Columns.Add("IUSNID")
            .AcceptChanges()
        End With


        ' Collects the deepest-level ids of all rows into one list so a single query can fetch
        ' their IUS links.
        For Each l_drClassifications In l_DtClassifications.Rows
            If l_strClasification.Length > 0 Then l_strClasification = l_strClasification & ","
            l_strClasification = l_strClasification & l_drClassifications("Level" & p_levels & "NID").ToString()
        Next
        ' A "0" takes the place of an empty list, so the IN clause is never empty.
        If l_strClasification.Length = 0 Then l_strClasification = "0"

        Dim dvClassification As DataView
        With m_ActiveConnection
            ' One query fetches all id pairs, and the grouping per row is then done in memory with
            ' RowFilter.
            Dim ds As DataSet = .ExecuteDataset("SELECT DISTINCT IC_NId,IUSNID FROM " & m_userSelection.DataPrefix & "Indicator_Classifications_IUS WHERE IC_NID IN(" & l_strClasification & ")")
            dvClassification = ds.Tables(0).Copy().DefaultView
            ds.Dispose()
            ds = Nothing
        End With
        Dim strFilter As String, l_index As Integer
        Dim strRowFilter As String = "", strTemp As String


        'saving current filter
        strFilter = dvClassification.RowFilter

        ' For a row whose deepest id is 14, with pairs (14,3) and (14,9), the filter keeps two
        ' rows and IUSNID becomes "3,9".
        For Each l_drClassifications In l_DtClassifications.Rows
            dvClassification.RowFilter = "IC_NId=" & l_drClassifications("Level" & p_levels & "NID").ToString()
            strRowFilter = ""

            For l_index = 0 To dvClassification.Count - 1
                If strRowFilter.Length > 0 Then strRowFilter = strRowFilter & ","
                strRowFilter = strRowFilter & dvClassification(l_index).Item("IUSNID").ToString()
            Next

            l_drClassifications("IUSNID") = strRowFilter

            ' The saved filter is restored after each row, so every row starts from the same view.
            dvClassification.RowFilter = strFilter
        Next

        ' AcceptChanges marks the filled values as unchanged before the default view is returned.
        l_DtClassifications.AcceptChanges()
        Return l_DtClassifications.DefaultView


    End Function

#End Region


#End Region


#Region "Source"

#Region "Table_Source_GetBySourceName"
    ''' <summary>
    ''' p_SourceName is placed into IN (...) as given, so callers pass quoted, comma-separated
    ''' names.
    ''' </summary>
    Public Function Source_GetBySourceName(ByVal p_SourceName As String) As DataView
        Dim l_strSQL As String

        l_strSQL = ""
        l_strSQL = "Select IC_NID,IC_Name from " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " WHERE IC_Name IN(" & p_SourceName & ")"
        Return ExtractDataView(l_strSQL)
    End Function
#End Region


#Region "Source_GetAutoSelect"
    ''' <summary>
    ''' Lists source classifications that have data rows matching the current selections. Each area,
    ''' indicator and time filter applies only when that selection is non-empty and its flag is
    ''' True.
    ''' </summary>
    Public Function Source_GetAutoSelect(Optional ByVal b_UseArea As Boolean = True, Optional ByVal b_UseIndicators As Boolean = True, Optional ByVal b_UseTime As Boolean = True, Optional ByVal p_NID As Integer = -1) As DataView
        Dim l_strSQL As String

        l_strSQL = ""
        l_strSQL = "SELECT DISTINCT S.IC_NId, S.IC_Name FROM " & m_userSelection.DataPrefix & "Data D," & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " S"
        ' The area and time tables are added under the same conditions that later add their join,
        ' so each table and its condition come together.
        If (m_userSelection.Areas.Length > 0) Then
            If (b_UseArea = True) Then
                l_strSQL &= ", " & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A "
            End If
        End If

        If (m_userSelection.Indicators.Length > 0) Then
            If (b_UseIndicators = True) Then
                l_strSQL &= ", " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I "
            End If
        End If


        If (m_userSelection.Time.Length > 0) Then
            If (b_UseTime = True) Then
                l_strSQL &= "," & m_userSelection.DataPrefix & "TimePeriod AS T"
            End If
        End If

        l_strSQL &= " WHERE S.IC_NId = D.Source_Nid "
        If (m_userSelection.Areas.Length > 0) Then
            If (b_UseArea = True) Then
                l_strSQL &= " AND A.Area_Nid=D.Area_Nid AND A.Area_Nid in (" & m_userSelection.Areas & ") "
            End If
        End If
        If (m_userSelection.Indicators.Length > 0) Then

            If (b_UseIndicators = True) Then
                l_strSQL &= " AND IUS.IUSNid=D.IUSNId "
                ' With ShowIUS the selection is matched against IUS ids; otherwise it is matched
                ' against indicator ids through the joined indicator table.
                If (m_userSelection.ShowIUS = True) Then
                    l_strSQL &= " AND IUS.IUSNID in (" & m_userSelection.Indicators & ") "
                Else
                    l_strSQL &= "AND I.Indicator_Nid=IUS.Indicator_NId AND I.Indicator_NID in (" & m_userSelection.Indicators & ") "
                End If
            End If
        End If
        If (m_userSelection.Time.Length > 0) Then
            If (b_UseTime = True) Then
                l_strSQL &= " AND T.Timeperiod_NId=D.TimePeriod_NId AND T.TimePeriod_NId in (" & m_userSelection.Time & ") "
            End If
        End If

        ' getting only the childS.
        If (p_NID <> -1) Then
            l_strSQL = l_strSQL & " and S.IC_Parent_Nid = " & p_NID
        End If

        ' IC_Type carries no alias; of the tables joined here, only S is a classification table.
        l_strSQL = l_strSQL & " and IC_Type = 'SR'"

        l_strSQL = l_strSQL & " ORDER BY S.IC_Name"

        Return ExtractDataView(l_strSQL)
    End Function
#End Region

#Region "SelectAllSource"
    ''' <summary>
    ''' Returns source classifications that have a parent, leaving out top-level rows whose parent
    ''' id is -1.
    ''' </summary>
    Public Function SelectAllSource() As DataView
        Dim l_strSQL As String

        l_strSQL = ""
        l_strSQL = "Select IC_NId,IC_Name From " & m_userSelection.DataPrefix & "Indicator_classifications" & m_userSelection.DefaultLanguage & " Where IC_Type = 'SR' and IC_Parent_Nid <> -1"
        Return ExtractDataView(l_strSQL)

    End Function
#End Region

#Region "Source_GetSelection"
    ''' <summary>
    ''' Returns the listed classification ids with their names, in descending name order.
    ''' </summary>
    Public Function Source_GetSelection(ByVal p_Selections As String) As DataView
        Dim l_strSQL As String

        l_strSQL = ""
        l_strSQL = "Select IC_NID,IC_Name from " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " WHERE IC_NID in(" & p_Selections & ") ORDER BY IC_Name DESC"

        Return ExtractDataView(l_strSQL)
    End Function
#End Region

#End Region


#Region "Range Check"

#Region "GetValues_RangeCheck"
    ''' <summary>
    ''' Returns data rows whose numeric value lies outside the minimum and maximum set on their IUS,
    ''' with names, area and period, ordered by IUS id and then period.
    ''' </summary>
    Function GetValues_RangeCheck() As DataView
        Dim l_strSQL, l_dataview As String
        Dim l_strDataPrefix As String
        Dim l_strDefaultLanguage As String


        l_strDataPrefix = m_userSelection.DataPrefix
        l_strDefaultLanguage = m_userSelection.DefaultLanguage

        l_strSQL = " SELECT "
        l_strSQL = l_strSQL & " FROM " & m_userSelection.DataPrefix & "Data D," & m_userSelection.DataPrefix & "Indicator_Unit_SubGroup IUS," & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I"

        ' The query uses Jet/Access syntax: nested parentheses around each INNER JOIN, the Val,
        ' IIf and IsNull functions, and [table]![column] references.
        l_strSQL = "SELECT IUS.IUSNId, I.Indicator_Name, U.Unit_Name, S.Subgroup_Val, IUS.MIN_VALUE,IUS.MAX_VALUE, IC.IC_Name,  D.Data_NId, D.Data_Value,A.AREA_ID,A.AREA_NAME,T.TIMEPERIOD"
        l_strSQL = l_strSQL & " FROM ( ((((( " & l_strDataPrefix & "Data AS D"
        l_strSQL = l_strSQL & " INNER JOIN " & l_strDataPrefix & "Indicator_Unit_Subgroup AS IUS ON D.IUSNId = IUS.IUSNId)"
        l_strSQL = l_strSQL & " INNER JOIN " & l_strDataPrefix & "INDICATOR" & l_strDefaultLanguage & " AS I ON IUS.Indicator_NId = I.Indicator_NId)"
        l_strSQL = l_strSQL & " INNER JOIN " & l_strDataPrefix & "UNIT" & l_strDefaultLanguage & " AS U ON IUS.Unit_NId = U.Unit_NId)"
        l_strSQL = l_strSQL & " INNER JOIN " & l_strDataPrefix & "SUBGROUP_VALS" & l_strDefaultLanguage & " AS S ON IUS.Subgroup_Val_NId = S.Subgroup_Val_NId) "
        l_strSQL = l_strSQL & " INNER JOIN " & l_strDataPrefix & "INDICATOR_CLASSIFICATIONS" & l_strDefaultLanguage & " AS IC ON D.Source_NId = IC.IC_NId)"
        l_strSQL = l_strSQL & " INNER JOIN " & l_strDataPrefix & "AREA" & l_strDefaultLanguage & " AS A ON  D.AREA_NID= A.AREA_NID)"
        l_strSQL = l_strSQL & " INNER JOIN " & l_strDataPrefix & "TIMEPERIOD T ON D.TIMEPERIOD_NID = T.TIMEPERIOD_NID"

        ' A null bound is replaced by the value itself, so that side always passes. The whole
        ' in-range test is compared with False to keep only out-of-range rows. With min 0, max 100
        ' and value "150", the test 150 <= 100 fails, so the row is kept.
        l_strSQL = l_strSQL & " WHERE ((((Val([Data_Value])) >= IIf(IsNull([IUS]![Min_Value]), Val([Data_Value]), [IUS]![Min_Value]) And (Val([Data_Value])) <= IIf(IsNull([IUS]![Max_Value]), Val([Data_Value]) , [IUS]![Max_Value])) = False))"
        l_strSQL = l_strSQL & " ORDER BY IUS.IUSNID,T.TIMEPERIOD"

        GetValues_RangeCheck = ExtractDataView(l_strSQL)

    End Function
#End Region


#End Region

#Region "IUS By GIds"
    ''' <summary>
    ''' Returns distinct GId triples for the Indicators selection, which is read as IUS ids under
    ''' ShowIUS and as indicator ids otherwise.
    ''' </summary>
    Public Function Report_GetIUSGIds() As DataView
        Dim l_strSQL As String
        l_strSQL = "SELECT DISTINCT I.Indicator_Gid,U.Unit_Gid,S.Subgroup_Val_Gid FROM " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I, " & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U, " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S, " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS WHERE IUS.Indicator_Nid=I.Indicator_Nid AND IUS.Unit_Nid=U.Unit_NId AND IUS.Subgroup_Val_NId=S.Subgroup_Val_NId AND "
        If m_userSelection.ShowIUS Then
            l_strSQL = l_strSQL & "IUS.IUSNId in (" & m_userSelection.Indicators & ") "
        Else
            l_strSQL = l_strSQL & "I.Indicator_NId in (" & m_userSelection.Indicators & ")"
        End If
        Return ExtractDataView(l_strSQL)
    End Function

    ''' <summary>
    ''' Returns the same triples plus IUSNId for an explicit list, which goes through ToNIdList
    ''' before it is placed in the IN clause.
    ''' </summary>
    Public Function Report_GetIUSGIds(ByVal p_IUSNIDs As String) As DataView
        Dim l_strSQL As String
        l_strSQL = "SELECT DISTINCT IUS.IUSNId, I.Indicator_GId,U.Unit_GId,S.Subgroup_Val_GId FROM " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I, " & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U, " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S, " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS WHERE IUS.Indicator_NId=I.Indicator_NId AND IUS.Unit_NId=U.Unit_NId AND IUS.Subgroup_Val_NId=S.Subgroup_Val_NId AND "
        l_strSQL = l_strSQL & "IUS.IUSNId IN (" & ToNIdList(p_IUSNIDs) & ") "
        Return ExtractDataView(l_strSQL)

    End Function

    ''' <summary>
    ''' Matches each IUS by the key indicator GId + '{#}' + unit GId + '{#}' + subgroup GId. p_Gids
    ''' separates keys with {[#]}, which becomes a comma, so "'a{#}b{#}c'{[#]}'d{#}e{#}f'" gives the
    ''' list 'a{#}b{#}c','d{#}e{#}f'. Each key must therefore arrive already quoted.
    ''' </summary>
    Function Report_GetIUSNids(ByVal p_Gids As String) As DataView

        Dim l_SqlQuery As String

        l_SqlQuery = "SELECT DISTINCT IUS.IUSNID,I.Indicator_Nid,I.Indicator_GId,I.Indicator_Name FROM " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I, " & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U, " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S, " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS WHERE IUS.Indicator_Nid=I.Indicator_Nid AND IUS.Unit_Nid=U.Unit_NId AND IUS.Subgroup_Val_NId=S.Subgroup_Val_NId AND I.Indicator_GId + '{#}' + U.Unit_GId + '{#}' + S.Subgroup_Val_GId IN (" & Replace(p_Gids, "{[#]}", ",") & ")"
        Return ExtractDataView(l_SqlQuery)
    End Function

    ''' <summary>
    ''' Uses the same key matching as Report_GetIUSNids but returns the indicator, unit and subgroup
    ''' names.
    ''' </summary>
    Public Function Report_GetIUS(ByVal p_GIds As String) As DataView
        Dim l_strSQL As String
        l_strSQL = "SELECT DISTINCT I.Indicator_Name,U.Unit_Name,S.Subgroup_Val FROM " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I, " & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U, " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S, " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS WHERE IUS.Indicator_Nid=I.Indicator_Nid AND IUS.Unit_Nid=U.Unit_NId AND IUS.Subgroup_Val_NId=S.Subgroup_Val_NId AND I.Indicator_GId + '{#}' + U.Unit_GId + '{#}' + S.Subgroup_Val_GId IN (" & Replace(p_GIds, "{[#]}", ",") & ")"
        Return ExtractDataView(l_strSQL)
    End Function

#End Region


End Class
