#Region "Imports"
Imports System
Imports System.Data
Imports Microsoft.VisualBasic
Imports DI5_DB
#End Region

Partial Public Class QueryBase
    Implements IDisposable

#Region "Variables"
#End Region

#Region "Routines"

#Region "Classification Handling"
    ''' <summary>
    ''' With p_isIUS set, p_NID is an IUS NId and one query returns the classifications of the
    ''' chosen type linked to it through the Indicator_Classifications_IUS table. Otherwise p_NID is
    ''' a classification NId, and the loop walks up its parent chain one row at a time. In both
    ''' branches the view is sorted by parent NId before it is returned.
    ''' </summary>
    Public Function Classsification_GetHeirarchy(ByVal p_ClassificationType As Integer, ByVal p_NID As Integer, ByVal p_isIUS As Boolean) As DataView
        Dim strSQL As String
        Dim dtComp As DataTable
        If p_isIUS = True Then
            strSQL = "SELECT IC.IC_NId,IC.IC_Parent_NID,IC.IC_Name,IC.IC_GId FROM " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC, " & m_userSelection.DataPrefix & "Indicator_Classifications_IUS ICIUS WHERE IC.IC_NID=ICIUS.IC_NId AND ICIUS.IUSNID=" & p_NID & " And IC.IC_Type = "

            ' Maps the ClassificationType value to the two-letter code stored in IC_Type, for
            ' example Goal becomes 'GL' and Theme becomes 'TH'.
            Select Case p_ClassificationType
                Case ClassificationType.CF
                    strSQL += "'CF'"
                Case ClassificationType.Convention
                    strSQL += "'CN'"
                Case ClassificationType.Goal
                    strSQL += "'GL'"
                Case ClassificationType.Institution
                    strSQL += "'IT'"
                Case ClassificationType.Sector
                    strSQL += "'SC'"
                Case ClassificationType.Source
                    strSQL += "'SR'"
                Case ClassificationType.Theme
                    strSQL += "'TH'"
            End Select
            strSQL += " ORDER BY IC.IC_Parent_NId ASC"

            Classsification_GetHeirarchy = m_ActiveConnection.ExtractDataView(strSQL)
        Else
            ' The unique constraint on IC_Nid makes the loop throw if the parent chain ever
            ' revisits a node, so it cannot add the same classification twice.
            dtComp = New DataTable
            With dtComp
                .Columns.Add("IC_Nid", GetType(System.Int32)).Unique = True
                .Columns.Add("IC_Parent_NId", GetType(System.Int32))
                .Columns.Add("IC_Name")
                .Columns.Add("IC_GId")
            End With
            ' Each pass reads one classification and moves p_NID to its parent. The loop stops
            ' after the row whose parent is -1. Example: starting at 12 with parent 5, and 5 with
            ' parent -1, gives rows 12 and 5 and two queries.
            Do
                strSQL = "SELECT DISTINCT IC_NId,IC_Parent_NID,IC_Name,IC_GId FROM " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " WHERE  IC_NID=" & p_NID
                Dim drTheme As Object
                drTheme = m_ActiveConnection.ExecuteReader(strSQL, CommandBehavior.Default)
                ' Only the first row is read; the query filters on a single IC_NID.
                drTheme.Read()
                p_NID = drTheme.Item("IC_Parent_NId")
                dtComp.Rows.Add(New Object() {drTheme.Item("IC_NId"), drTheme.Item("IC_Parent_NId"), drTheme.Item("IC_Name"), drTheme.Item("IC_GId")})
                drTheme.Close()
                drTheme = Nothing
            Loop While p_NID <> -1
            dtComp.AcceptChanges()
            ' The view is taken from a copy, so disposing dtComp on the next line does not touch
            ' the table behind the returned view.
            Classsification_GetHeirarchy = dtComp.Copy.DefaultView
            dtComp.Dispose()
        End If
        ' Ascending parent NId puts the root (parent -1 in the walked chain) first, then its
        ' descendants.
        Classsification_GetHeirarchy.Sort = "IC_Parent_NID ASC"
    End Function

#End Region


    ''' <summary>
    ''' With bSelLng set, only the language row matching the current language suffix is returned.
    ''' The suffix loses its first character before the comparison. Without it, every language row
    ''' is returned.
    ''' </summary>
    Public Function GetLanguageName(ByVal bSelLng As Boolean) As DataView
        If bSelLng Then
            Return m_ActiveConnection.ExtractDataView("Select Language_Name, Language_Code, Language_Default from " & m_userSelection.DataPrefix & "Language WHERE Language_Code='" & m_userSelection.DefaultLanguage.Substring(1) & "'")
        Else
            Return m_ActiveConnection.ExtractDataView("Select Language_Name, Language_Code, Language_Default from " & m_userSelection.DataPrefix & "Language")
        End If
    End Function

#Region "Information Handling"
    ''' <summary>
    ''' Picks one query by sheet type. Each query aliases its text column as ItemInfo, so callers
    ''' read the same column name for indicators, areas and sources.
    ''' </summary>
    Public Function GetInformation(ByVal iInformationType As Integer, ByVal p_ItemID As Integer) As DataView
        Dim strSQL As String

        Select Case CType(iInformationType, InformationSheets)
            Case InformationSheets.Indicator
                ' When ShowIUS is on, p_ItemID is an IUS NId, and the indicator is reached through
                ' Indicator_Unit_Subgroup. Otherwise it is an Indicator_NId used directly.
                If m_userSelection.ShowIUS Then
                    strSQL = "SELECT I.Indicator_info as ItemInfo FROM " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I, " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS WHERE I.Indicator_NId=IUS.Indicator_NId AND IUS.IUSNId=" & p_ItemID
                Else
                    strSQL = "SELECT Indicator_Info as ItemInfo FROM " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " WHERE Indicator_NId=" & p_ItemID
                End If
            Case InformationSheets.Area
                ' Area information is the metadata text of the map layers joined to the area, so
                ' an area on several layers can yield several rows.
                strSQL = "SELECT AMM.Metadata_Text as ItemInfo FROM " & m_userSelection.DataPrefix & "Area_Map_Metadata" & m_userSelection.DefaultLanguage & " AMM,  " & m_userSelection.DataPrefix & "Area_Map AM  WHERE AM.Layer_NId=AMM.Layer_NId AND AM.Area_NId=" & p_ItemID
            Case InformationSheets.Source
                strSQL = "SELECT IC_Info as ItemInfo FROM " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " WHERE IC_NID=" & p_ItemID

        End Select
        Return ExtractDataView(strSQL)
    End Function

    ''' <summary>
    ''' Shared method: it opens its own DataBase with the given credentials rather than using an
    ''' instance connection, and disposes it before returning. With bDefault it lists only the
    ''' databases flagged AvlDB_Default.
    ''' </summary>
    Public Shared Function GetDataBases(ByVal iServerType As Integer, ByVal sDBName As String, ByVal sPWD As String, ByVal sDBSource As String, ByVal sUSRName As String, ByVal bDefault As Boolean) As DataView
        Dim m_objDataBase As DataBase
        m_objDataBase = New DataBase(CType(iServerType, DBServerType), sDBName, sPWD, sDBSource, sUSRName)
        If bDefault Then
            Dim dsTemp As DataSet = m_objDataBase.ExecuteDataset("SELECT AvlDB_Name,AvlDB_Prefix FROM Db_Available_Databases WHERE AvlDB_Default=true")
            GetDataBases = dsTemp.Tables(0).DefaultView
            dsTemp.Dispose()
            dsTemp = Nothing
        Else
            Dim dsTemp As DataSet = m_objDataBase.ExecuteDataset("SELECT AvlDB_Name,AvlDB_Prefix FROM Db_Available_Databases")
            GetDataBases = dsTemp.Tables(0).DefaultView
            dsTemp.Dispose()
            dsTemp = Nothing
        End If
        m_objDataBase.Dispose()
    End Function

    ''' <summary>
    ''' Looks up the display name of the current database. The prefix matched is the part of
    ''' DataPrefix before its first underscore, so a DataPrefix of "UT_" is matched as "UT".
    ''' </summary>
    Public Shared Function GetDatabaseName(ByVal p_UserSelection As UserSelections) As String
        Dim dbTemp As New DataBase(p_UserSelection.ServerType, p_UserSelection.DbName, p_UserSelection.Password, p_UserSelection.DBSource, p_UserSelection.UserName)
        Dim strTemp As String
        strTemp = dbTemp.ExecuteScalar("SELECT AvlDB_Name FROM DB_Available_Databases WHERE AvlDB_Prefix='" & Split(p_UserSelection.DataPrefix, "_")(0) & "'").ToString
        dbTemp.Dispose()
        Return strTemp
    End Function

    ''' <summary>
    ''' Only the Area case builds a query. It returns one AreaPathName string that joins the names
    ''' of the area and its ancestors with " - ", top ancestor first.
    ''' </summary>
    Public Function GetInformationPath(ByVal iInformationType As Integer, ByVal p_ItemID As Integer, Optional ByVal p_item_level As Integer = -2) As DataView
        Dim strSQL, strSQLTable, strSQLWhereClause As String

        Select Case CType(iInformationType, InformationSheets)
            Case InformationSheets.Source
            Case InformationSheets.Area
                Dim i As Integer
                Dim min_level As Integer
                strSQLWhereClause = ""
                min_level = 1
                Dim item_level As Integer = p_item_level
                ' The number of parent steps is the distance from level 1. Example: p_item_level 3
                ' gives level 2 and three aliases, A0 to A2. The default of -2 gives level 3.
                Dim level As Integer = Math.Abs(min_level - item_level)
                strSQL = ""
                strSQLTable = ""
                ' Adds one copy of the area table per level. The selected expression concatenates
                ' A0.Area_Name through A{level}.Area_Name in that order.
                For i = 0 To level
                    If (i = 0) Then
                        strSQL = strSQL & "SELECT DISTINCT (A" & i & ".Area_Name"
                        strSQLTable = strSQLTable & " FROM " & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A" & i
                    Else
                        strSQL = strSQL & " + ' - ' + A" & i & ".Area_Name"
                        strSQLTable = strSQLTable & "," & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A" & i
                    End If
                Next i
                strSQL = strSQL & ") as AreaPathName "
                ' The deepest alias is pinned to the requested area. Each further condition makes
                ' A{i} the child of A{i-1}, so A0 ends up as the ancestor that is level steps up.
                ' Example with level 2: A2 is the area, A1 is its parent and A0 is its
                ' grandparent.
                strSQLWhereClause = " WHERE A" & level & ".Area_NId=" & p_ItemID
                For i = 1 To level
                    strSQLWhereClause = strSQLWhereClause & " AND A" & i & ".Area_Parent_Nid=A" & i - 1 & ".Area_NId"
                Next
                Return ExtractDataView(strSQL & strSQLTable & strSQLWhereClause)
        End Select

    End Function


    ''' <summary>
    ''' Returns the display name for an item. bIndNID forces p_ItemID to be read as an Indicator_NId
    ''' even while ShowIUS is on. Areas also return their Area_Id and Area_Level.
    ''' </summary>
    Public Function GetInformationLabel(ByVal iInformationType As Integer, ByVal p_ItemID As Integer, Optional ByVal bIndNID As Boolean = False) As DataView
        Dim strSQL As String
        Select Case CType(iInformationType, InformationSheets)
            Case InformationSheets.Indicator
                If m_userSelection.ShowIUS = True And bIndNID = False Then
                    strSQL = "SELECT I.Indicator_Name FROM " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I, " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS WHERE I.Indicator_NId=IUS.Indicator_NId AND IUS.IUSNId=" & p_ItemID
                Else
                    strSQL = "SELECT Indicator_Name FROM " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " WHERE Indicator_NId=" & p_ItemID
                End If
            Case InformationSheets.Area
                strSQL = "SELECT Area_Name, Area_Id, Area_Level FROM " & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " WHERE Area_NId=" & p_ItemID
            Case InformationSheets.Source
                strSQL = "Select IC_Name FROM " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " WHERE IC_NID=" & p_ItemID

        End Select
        Return ExtractDataView(strSQL)
    End Function
#End Region


#Region "Auto Select Build"
    ''' <summary>
    ''' Builds the data view for the current user selection. It joins each data row to its
    ''' indicator, unit, subgroup, area, time period and source names, then attaches each row's
    ''' footnote text as a computed Footnote column.
    ''' </summary>
    Public Function Data_GetAutoSelect_Exp() As DataView
        Dim ds As DataSet
        Dim dsResult As DataSet
        Dim pkCols(), pkChildCols() As DataColumn
        Dim strSQL, strSelect As String
        Dim mrdQuery As String = ""

        strSelect = "SELECT DISTINCT D.Data_Nid, I.Indicator_GId, I.Indicator_NId, I.Indicator_Name , U.Unit_GId, U.Unit_NId, U.Unit_Name, T.TimePeriod, A.Area_ID, A.Area_Name, D.Data_Value , S.Subgroup_Val, S.Subgroup_Val_GId, IC.IC_Name, Footnote_NId, D.Data_Denominator, IUS.IUSNId "
        strSQL = strSelect & " FROM " & m_userSelection.DataPrefix & "Data D , " & m_userSelection.DataPrefix & "Indicator_Unit_SubGroup IUS , " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I , " & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U , " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S , " & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A , " & m_userSelection.DataPrefix & "TimePeriod T , " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC "
        strSQL += " WHERE  IUS.IUSNID=D.IUSNID  " & _
                        "AND I.Indicator_NId=IUS.Indicator_Nid  " & _
                        "AND U.Unit_Nid=IUS.Unit_Nid  " & _
                        "AND S.Subgroup_Val_Nid=IUS.Subgroup_Val_Nid  " & _
                        "AND T.Timeperiod_NId=D.Timeperiod_NId  " & _
                        "AND A.Area_Nid=D.Area_Nid  " & _
                        "AND IC.IC_Nid=D.Source_Nid "

        '/// MRD Execption case Handeling;
        If m_userSelection.FilterType = CurrentFilterType.MRD Then
            ' In MRD mode the main query is run first, and MRDQuery_New turns its result into a
            ' list of Data NIds.
            Dim l_dv As DataView = m_ActiveConnection.ExecuteDataset(MainQuery("", False, "")).Tables(0).DefaultView
            mrdQuery = Me.MRDQuery_New(l_dv)
            l_dv.Dispose()
        End If
        ' A non-empty MRD list replaces every other filter below: the rows are limited to exactly
        ' those Data NIds.
        If mrdQuery.Length > 0 Then
            strSQL += " AND D.Data_NId in(" & mrdQuery & ")"

        Else

            ' Filters is appended as raw SQL after "AND ". It relies on the trailing space left by
            ' the join conditions above.
            If m_userSelection.Filters.Length > 0 Then
                strSQL += "AND " & m_userSelection.Filters
            End If

            If m_userSelection.NormalDeleted.Length > 0 Then
                strSQL += " AND D.Data_Nid NOT IN (" & m_userSelection.NormalDeleted & ")"
            End If

            If m_userSelection.Areas.Length > 0 Then
                strSQL += " AND D.Area_NId in (" & m_userSelection.Areas & ") "
            End If

            If m_userSelection.Time.Length > 0 Then
                strSQL += " AND D.TimePeriod_NId in (" & m_userSelection.Time & ") "
            End If
            '_____For UnitExp and UnitDeleted
            If Not IsNothing(m_userSelection.Unit_Exp) AndAlso m_userSelection.Unit_Exp.Length > 0 Then 'Added this condition to check if unit_exp has any value or not
                strSQL += " AND U.Unit_NId in (" & m_userSelection.Unit_Exp & ") "
            Else
                If m_userSelection.UnitDeleted.Length > 0 Then
                    ' FilterByUnit decides how UnitDeleted is read. As plain unit NIds, a unit is
                    ' dropped for every indicator. As concatenated indicator and unit keys, the
                    ' unit is dropped only for the named indicator.
                    If m_userSelection.FilterByUnit Then
                        strSQL += " AND IUS.Unit_NId NOT IN (" & m_userSelection.UnitDeleted & ")"
                    Else
                        strSQL += " AND " & DataBase.GetConcatenatedValues("IUS.Indicator_NId,IUS.Unit_NId", m_userSelection.ServerType) & " NOT IN (" & m_userSelection.UnitDeleted & ")"
                    End If
                End If

            End If

            '_____For SG_Exp  and SubgroupDeleted
            If Not IsNothing(m_userSelection.SG_Exp) AndAlso m_userSelection.SG_Exp.Length > 0 Then 'Added this condition to check if SG_Exp has any value or not
                strSQL += " AND S.Subgroup_Val_NId in (" & m_userSelection.SG_Exp & ") "
            Else
                If m_userSelection.SubgroupDeleted.Length > 0 Then
                    If m_userSelection.FilterBySubgroup Then
                        strSQL += " AND IUS.Subgroup_Val_NId NOT IN (" & ToNIdList(m_userSelection.SubgroupDeleted) & ")"
                    Else
                        strSQL += " AND " & DataBase.GetConcatenatedValues("IUS.Indicator_NId,IUS.Subgroup_Val_NId", m_userSelection.ServerType) & " NOT IN (" & ToQuotedList(m_userSelection.SubgroupDeleted) & ")"
                    End If
                End If
            End If

            '_____For Indicator_NId

            If m_userSelection.Indicators.Length > 0 Then
                ' The Indicators list holds IUS NIds when ShowIUS is on and indicator NIds
                ' otherwise, matching the ids used in GetInformation.
                If m_userSelection.ShowIUS Then
                    strSQL += " AND IUS.IUSNId in (" & m_userSelection.Indicators & ") "
                Else
                    strSQL += " AND I.Indicator_NId in (" & m_userSelection.Indicators & ") "
                End If
            End If

            '_____For Source

            If Not IsNothing(m_userSelection.Source) AndAlso m_userSelection.Source.Length > 0 Then 'Added this condition to check if source has any value or not
                strSQL += " AND IC.IC_NId in (" & m_userSelection.Source & ") "
            Else
                ' Deleted sources are either plain source NIds or concatenated IUS and source
                ' keys, as chosen by FilterBySource.
                If m_userSelection.SourceDeleted.Length > 0 Then
                    If m_userSelection.FilterBySource Then
                        strSQL += " AND D.Source_Nid NOT IN (" & ToNIdList(m_userSelection.SourceDeleted) & ")"
                    Else
                        strSQL += " AND " & DataBase.GetConcatenatedValues("D.IUSNID,D.Source_Nid", m_userSelection.ServerType) & " NOT IN (" & ToQuotedList(m_userSelection.SourceDeleted) & ")"
                    End If
                End If
            End If

        End If

        strSQL += " ORDER BY I.Indicator_NId, U.Unit_NId "
        ds = m_ActiveConnection.ExecuteDataset(strSQL)
        ' The result is copied so the original dataset can be disposed. The copy's table is
        ' renamed "Parent" so later steps can find it by name.
        dsResult = ds.Copy()
        dsResult.Tables(0).TableName = "Parent"
        ds.Dispose()
        ds = Nothing

        ReDim pkCols(0)
        pkCols(0) = dsResult.Tables("Parent").Columns("Data_Nid")
        ' Setting Data_Nid as primary key requires it to be unique in the result; a duplicate
        ' makes this assignment throw.
        dsResult.Tables("Parent").PrimaryKey = pkCols

        ' The whole footnote table is loaded, not just the footnotes the data rows use.
        Dim dsChild As DataSet = m_ActiveConnection.ExecuteDataset("SELECT Footnote_NId, Footnote  FROM " & m_userSelection.DataPrefix & "Footnote" & m_userSelection.DefaultLanguage)

        dsResult.Tables.Add(dsChild.Tables(0).Copy)
        dsResult.Tables(1).TableName = "Child"
        dsChild.Dispose()
        dsChild = Nothing
        ReDim pkChildCols(0)
        pkChildCols(0) = dsResult.Tables("Child").Columns("Footnote_NId")
        dsResult.Tables("Child").PrimaryKey = pkChildCols

        ' In ADO.NET terms the footnote table is the parent of this relation and the data table is
        ' the child. createConstraints is False, so data rows whose Footnote_NId has no footnote
        ' row are still allowed.
        dsResult.Relations.Add("RelFN", dsResult.Tables("Child").Columns("Footnote_NId"), dsResult.Tables("Parent").Columns("Footnote_NId"), False)
        ' The computed column looks up the footnote row through RelFN. For example, a data row
        ' with Footnote_NId 7 shows the text of footnote 7, and a row with no matching footnote
        ' gets a null.
        dsResult.Tables("Parent").Columns.Add("Footnote").Expression = "parent(RelFN).Footnote"
        Return dsResult.Tables("Parent").DefaultView
    End Function

    ''' <summary>
    ''' Returns the same columns as Data_GetAutoSelect_Exp except Data_Nid, with Data_Value,
    ''' Footnote and Data_Denominator as empty strings. The Data table is not used, so the rows come
    ''' from the IUS definitions themselves.
    ''' </summary>
    Public Function Data_GetBlankDSE_Exp() As DataView
        Dim strSQL As String
        strSQL = "SELECT DISTINCT I.Indicator_GId, I.Indicator_NId, I.Indicator_Name , U.Unit_GId, U.Unit_NId, U.Unit_Name, T.TimePeriod, A.Area_ID, A.Area_Name, '' as Data_Value , S.Subgroup_Val, S.Subgroup_Val_GId, IC.IC_Name, '' as Footnote, '' as Data_Denominator, IUS.IUSNId "
        strSQL += " FROM " & m_userSelection.DataPrefix & "Indicator_Unit_SubGroup IUS , " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I , " & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U , " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S , " & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A , " & m_userSelection.DataPrefix & "TimePeriod T , " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC "
        ' Area and time period are not joined to IUS, so every selected area and time period is
        ' paired with every matching IUS and every source of type 'SR'. Example: 2 IUS, 3 areas, 2
        ' periods and 1 source give 12 rows.
        strSQL += " WHERE  I.Indicator_NId=IUS.Indicator_Nid  " & _
                        "AND U.Unit_Nid=IUS.Unit_Nid  " & _
                        "AND S.Subgroup_Val_Nid=IUS.Subgroup_Val_Nid  " & _
                        "AND IC.IC_Type='SR' "


        ' Only inclusion lists narrow the result here. The deletion lists and the MRD mode used by
        ' Data_GetAutoSelect_Exp are not applied.
        If m_userSelection.Areas.Length > 0 Then
            strSQL += " AND A.Area_NId in (" & m_userSelection.Areas & ") "
        End If

        If m_userSelection.Time.Length > 0 Then
            strSQL += " AND T.TimePeriod_NId in (" & m_userSelection.Time & ") "
        End If

        If Not IsNothing(m_userSelection.Unit_Exp) AndAlso m_userSelection.Unit_Exp.Length > 0 Then
            strSQL += " AND U.Unit_NId in (" & m_userSelection.Unit_Exp & ") "
        End If

        If Not IsNothing(m_userSelection.SG_Exp) AndAlso m_userSelection.SG_Exp.Length > 0 Then
            strSQL += " AND S.Subgroup_Val_NId in (" & m_userSelection.SG_Exp & ") "
        End If

        If m_userSelection.Indicators.Length > 0 Then
            If m_userSelection.ShowIUS Then
                strSQL += " AND IUS.IUSNId in (" & m_userSelection.Indicators & ") "
            Else
                strSQL += " AND I.Indicator_NId in (" & m_userSelection.Indicators & ") "
            End If
        End If

        If Not IsNothing(m_userSelection.Source) AndAlso m_userSelection.Source.Length > 0 Then
            strSQL += " AND IC.IC_NId in (" & m_userSelection.Source & ") "
        End If


        strSQL += " ORDER BY I.Indicator_NId, U.Unit_NId "
        Data_GetBlankDSE_Exp = ExtractDataView(strSQL)
    End Function

#End Region

#End Region


End Class
