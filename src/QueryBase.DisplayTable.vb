#Region "Imports"
#End Region

Partial Public Class QueryBase
    Implements IDisposable

#Region "Display Table Related Functionalities"

#Region "Variables"

#End Region

#Region "DisplayTable Variables"

    ''' <summary>
    ''' Builds the distinct set of requested column values for the current user selection and
    ''' returns a view over a DataSet table named "Parent". Names in P_Columns are matched
    ''' case-insensitively, and names that match no branch are ignored. When any of Age, Location,
    ''' Others or Sex is requested, the subgroup NIds in those columns are resolved to names and
    ''' GIds through DataSet relations to a table named "Child". The DataSet stays alive behind the
    ''' returned view.
    ''' </summary>
    Public Function Table_GetColumns(ByVal P_Columns() As String) As DataView

        ' l_strColumnsToBeSelected grows into the comma-separated SELECT list, and a comma is
        ' added only once it already holds text. For example, {"Indicator","TimePeriod"} gives
        ' "I.Indicator_Name,I.Indicator_GId,T.TimePeriod".
        Dim l_strSelectQuery, l_strColumnsToBeSelected As String
        Dim i As Integer
        Dim p_strColumn As String
        l_strSelectQuery = ""
        l_strColumnsToBeSelected = ""
        ' p_bCheck is set when any of the four subgroup-dimension columns is requested, and it
        ' alone decides whether the subgroup lookup table and relations are built after the query.
        Dim p_bCheck As Boolean = False

        ' These four flags record which subgroup dimensions were requested, so only the matching
        ' lookup columns, relations and expressions are created later.
        Dim p_bAge, p_bLocation, p_bOthers, p_bSex As Boolean
        p_bAge = False : p_bLocation = False : p_bOthers = False : p_bSex = False

        '2 - Recurssive column selection - Add the column and its Id and Global ID to Column String
        For i = 0 To P_Columns.Length - 1
            ' Upper-casing the input and each literal makes the match case-insensitive, so
            ' "areaname" and "AREANAME" behave the same.
            p_strColumn = P_Columns(i).ToUpper

            ' AreaID and AreaName select the same three area columns. The caller gets the ID, the
            ' name and the GId whichever of the two is asked for.
            If p_strColumn = "AreaID".ToUpper OrElse p_strColumn = "AreaName".ToUpper Then
                If l_strColumnsToBeSelected.Length > 0 Then l_strColumnsToBeSelected &= ","
                l_strColumnsToBeSelected &= "A.Area_ID,A.Area_Name,A.Area_GId"
            ElseIf p_strColumn = "Indicator".ToUpper Then
                If l_strColumnsToBeSelected.Length > 0 Then l_strColumnsToBeSelected &= ","
                l_strColumnsToBeSelected &= "I.Indicator_Name,I.Indicator_GId"
            ElseIf p_strColumn = "Source".ToUpper Then
                If l_strColumnsToBeSelected.Length > 0 Then l_strColumnsToBeSelected &= ","
                l_strColumnsToBeSelected &= "IC.IC_Name,IC.IC_GId"
            ElseIf p_strColumn = "TimePeriod".ToUpper Then
                If l_strColumnsToBeSelected.Length > 0 Then l_strColumnsToBeSelected &= ","
                l_strColumnsToBeSelected &= "T.TimePeriod"
            ElseIf p_strColumn = "Unit".ToUpper Then
                If l_strColumnsToBeSelected.Length > 0 Then l_strColumnsToBeSelected &= ","
                l_strColumnsToBeSelected &= "U.Unit_Name,U.Unit_GId"
            ElseIf p_strColumn = "subgroup".ToUpper Then
                If l_strColumnsToBeSelected.Length > 0 Then l_strColumnsToBeSelected &= ","
                l_strColumnsToBeSelected &= "S.Subgroup_Val,S.Subgroup_Val_GId"
            ElseIf p_strColumn = "Age".ToUpper Then
                If l_strColumnsToBeSelected.Length > 0 Then l_strColumnsToBeSelected &= ","
                ' The dimension columns hold subgroup NIds rather than names. The names are filled
                ' in later through the RelAge, RelLoc, RelOther and RelSex relations.
                l_strColumnsToBeSelected &= "S.Subgroup_Val_Age"
                p_bCheck = True
                p_bAge = True
            ElseIf p_strColumn = "Location".ToUpper Then
                If l_strColumnsToBeSelected.Length > 0 Then l_strColumnsToBeSelected &= ","
                l_strColumnsToBeSelected &= "S.Subgroup_Val_Location"
                p_bCheck = True
                p_bLocation = True
            ElseIf p_strColumn = "Others".ToUpper Then
                If l_strColumnsToBeSelected.Length > 0 Then l_strColumnsToBeSelected &= ","
                l_strColumnsToBeSelected &= "S.Subgroup_Val_Others"
                p_bCheck = True
                p_bOthers = True
            ElseIf p_strColumn = "Sex".ToUpper Then
                If l_strColumnsToBeSelected.Length > 0 Then l_strColumnsToBeSelected &= ","
                l_strColumnsToBeSelected &= "S.Subgroup_Val_Sex"
                p_bCheck = True
                p_bSex = True
            End If

        Next
        ' Every request joins the same eight tables on their NIds, whatever columns were chosen.
        ' Tables with a language suffix use DataPrefix + name + DefaultLanguage, while IUS,
        ' TimePeriod and Data use only the prefix. DISTINCT collapses the joined data rows to
        ' unique combinations of the selected columns.
        l_strSelectQuery = "SELECT DISTINCT " & l_strColumnsToBeSelected & " " & _
                           "FROM " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S," & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," & _
                           m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & _
                           m_userSelection.DataPrefix & "TimePeriod T," & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A," & _
                           m_userSelection.DataPrefix & "Data D ," & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC  " & _
                           "WHERE A.Area_NId = D.Area_NId " & _
                           "AND T.TimePeriod_NId = D.TimePeriod_NId " & _
                           "AND IUS.IUSNId = D.IUSNID " & _
                           "And I.Indicator_NId = IUS.Indicator_NId " & _
                           "And U.Unit_NId = IUS.Unit_NId " & _
                           "AND S.Subgroup_Val_NId = IUS.Subgroup_Val_NId " & _
                           "AND D.Source_Nid=IC.IC_Nid "

        ' An empty selection string adds no condition, so that dimension is not restricted. Each
        ' list is inserted as-is inside IN (...).
        If m_userSelection.Indicators.Length > 0 Then
            If m_userSelection.ShowIUS = False Then
                ' Without ShowIUS, Indicators is treated as a list of indicator NIds.
                l_strSelectQuery &= " AND IUS.Indicator_Nid in (" & m_userSelection.Indicators & ") "
            Else
                ' With ShowIUS, the same Indicators list is matched against the data row's IUS NId
                ' instead.
                l_strSelectQuery = l_strSelectQuery & " AND D.IUSNID in (" & m_userSelection.Indicators & ")"
            End If
        End If
        If m_userSelection.Areas.Length > 0 Then
            l_strSelectQuery = l_strSelectQuery & " AND D.Area_NId in (" & m_userSelection.Areas & ")"
        End If
        If m_userSelection.Time.Length > 0 Then
            l_strSelectQuery = l_strSelectQuery & " AND D.Timeperiod_NId in (" & m_userSelection.Time & ")"
        End If
        ' Filters is appended as a ready-made SQL condition after an AND, and nothing here checks
        ' its content.
        If m_userSelection.Filters.Length > 0 Then
            l_strSelectQuery &= "AND " & m_userSelection.Filters
        End If

        ' NormalDeleted lists individual data row NIds that are removed from the result.
        If m_userSelection.NormalDeleted.Length > 0 Then
            l_strSelectQuery = l_strSelectQuery & " AND D.Data_Nid NOT IN (" & m_userSelection.NormalDeleted & ")"
        End If

        ' SourceDeleted holds composite keys of the form IUSNId_SourceNId, for example 12_3 for
        ' IUS 12 and source 3. Both NIds are cast to text through TypeCastToString for the server
        ' type so they can be joined with '_' and compared against that list.
        If m_userSelection.SourceDeleted.Length > 0 Then
            l_strSelectQuery = l_strSelectQuery & " AND " & DI5_DB.DataBase.TypeCastToString("D.IUSNID", m_userSelection.ServerType) & "+ '_' + " & DI5_DB.DataBase.TypeCastToString("D.Source_Nid", m_userSelection.ServerType) & " NOT IN (" & ToQuotedList(m_userSelection.SourceDeleted) & ")"
        End If

        ' SubgroupDeleted uses IndicatorNId_SubgroupValNId keys built the same way, so a subgroup
        ' can be excluded for one indicator only.
        If m_userSelection.SubgroupDeleted.Length > 0 Then
            l_strSelectQuery = l_strSelectQuery & " AND " & DI5_DB.DataBase.TypeCastToString("I.Indicator_NId", m_userSelection.ServerType) & " + '_' + " & DI5_DB.DataBase.TypeCastToString("S.Subgroup_Val_NId", m_userSelection.ServerType) & " NOT IN (" & ToQuotedList(m_userSelection.SubgroupDeleted) & ")"
        End If

        ' UnitDeleted uses IndicatorNId_UnitNId keys, and its list is inserted without passing
        ' through ToQuotedList.
        If m_userSelection.UnitDeleted.Length > 0 Then
            l_strSelectQuery = l_strSelectQuery & " AND " & DI5_DB.DataBase.TypeCastToString("I.Indicator_NId", m_userSelection.ServerType) & "+ '_' + " & DI5_DB.DataBase.TypeCastToString("U.Unit_NId", m_userSelection.ServerType) & " NOT IN (" & m_userSelection.UnitDeleted & ")"
        End If


        Dim l_Dset As DataSet = Nothing
        Dim l_dsetColumns As DataSet

        ' The query runs on m_ActiveConnection, and its first result table becomes the "Parent"
        ' table used by every later step.
        l_dsetColumns = m_ActiveConnection.ExecuteDataset(l_strSelectQuery)

        ' The result is copied into a new DataSet that this method owns, and the original returned
        ' by ExecuteDataset is disposed.
        l_Dset = l_dsetColumns.Copy
        l_Dset.Tables(0).TableName = "Parent"
        l_dsetColumns.Dispose()
        l_dsetColumns = Nothing

        Dim l_dstColumnList As DataColumnCollection


        ' Lookup columns are added to Parent before the relations exist. Their Expression is set
        ' only after the relations are created, because an expression that names a relation needs
        ' that relation to exist.
        If p_bCheck = True Then


            l_dstColumnList = l_Dset.Tables("Parent").Columns
            If p_bAge = True Then
                l_dstColumnList.Add("Subgroup_Age")
                l_dstColumnList.Add("Subgroup_Age_GId")
            End If
            If p_bSex = True Then
                l_dstColumnList.Add("Subgroup_Sex")
                l_dstColumnList.Add("Subgroup_Sex_GId")
            End If
            If p_bLocation = True Then
                l_dstColumnList.Add("Subgroup_Location")
                l_dstColumnList.Add("Subgroup_Location_GId")
            End If
            If p_bOthers = True Then
                l_dstColumnList.Add("Subgroup_Others")
                l_dstColumnList.Add("Subgroup_Others_GId")
            End If
            l_dstColumnList = Nothing

            ' The whole subgroup table is loaded, with NId, name and GId, and used as a lookup for
            ' the dimension NIds.
            Dim l_dsetDistinctSubgroups As DataSet = Nothing

            'Add the Distinct Search Subgroup to Data set 
            l_dsetDistinctSubgroups = m_ActiveConnection.ExecuteDataset("SELECT DISTINCT Subgroup_Nid,Subgroup_Name,Subgroup_GId FROM " & m_userSelection.DataPrefix & "Subgroup" & m_userSelection.DefaultLanguage)

            ' If the subgroup table has no rows, no relations or expressions are set. The added
            ' lookup columns then stay empty for every row.
            If l_dsetDistinctSubgroups.Tables(0).Rows.Count > 0 Then

                'Addtable - Add the Subgroup Search list table to dataset , & view subgroup as child table
                l_Dset.Tables.Add(l_dsetDistinctSubgroups.Tables(0).Copy())
                l_dsetDistinctSubgroups.Dispose()

                With l_Dset
                    ' The lookup table is renamed "Child", but in the relations below it is the
                    ' parent side and the data table "Parent" is the child side.
                    .Tables(1).TableName = "Child"

                    'ADD Primary key from subgroup table
                    Dim l_workColumn(0) As DataColumn
                    ' Subgroup_Nid is made the primary key so that each dimension NId resolves to
                    ' at most one subgroup row.
                    l_workColumn(0) = .Tables("Child").Columns("Subgroup_Nid")
                    .Tables("Child").PrimaryKey = l_workColumn

                    ' AcceptChanges marks all copied rows as unchanged before the relations and
                    ' expressions are attached.
                    .AcceptChanges()

                    ' Each relation is created with createConstraints False. Parent rows whose
                    ' dimension NId has no matching subgroup row are therefore allowed, and their
                    ' lookup values come out null.
                    With .Relations
                        If p_bAge = True Then
                            ' RelAge links Subgroup_Nid in the lookup table to Subgroup_Val_Age in
                            ' the data table. A data row with Subgroup_Val_Age = 12 relates to the
                            ' subgroup row whose Subgroup_Nid is 12.
                            .Add("RelAge", l_Dset.Tables("Child").Columns("Subgroup_Nid"), l_Dset.Tables("Parent").Columns("Subgroup_Val_Age"), False)
                        End If
                        If p_bSex = True Then
                            .Add("RelSex", l_Dset.Tables("Child").Columns("Subgroup_Nid"), l_Dset.Tables("Parent").Columns("Subgroup_val_Sex"), False)
                        End If
                        If p_bLocation = True Then
                            .Add("RelLoc", l_Dset.Tables("Child").Columns("Subgroup_Nid"), l_Dset.Tables("Parent").Columns("Subgroup_Val_Location"), False)
                        End If
                        If p_bOthers = True Then
                            .Add("RelOther", l_Dset.Tables("Child").Columns("Subgroup_Nid"), l_Dset.Tables("Parent").Columns("Subgroup_Val_Others"), False)
                        End If
                    End With

                    'Add the columns in the parent table to pick the subgroup names from subgroups table
                    With .Tables("Parent").Columns
                        ' parent(RelAge) follows the relation from each data row to its subgroup
                        ' row. Subgroup_Age therefore shows that row's Subgroup_Name, and
                        ' Subgroup_Age_GId shows its Subgroup_GId, both recomputed by the
                        ' DataTable rather than stored.
                        If p_bAge = True Then
                            .Item("Subgroup_Age").Expression = "parent(RelAge).Subgroup_Name"
                            .Item("Subgroup_Age_GId").Expression = "parent(RelAge).Subgroup_GId"

                        End If

                        If p_bSex = True Then
                            .Item("Subgroup_Sex").Expression = "parent(RelSex).Subgroup_Name"
                            .Item("Subgroup_Sex_GId").Expression = "parent(RelSex).Subgroup_GId"

                        End If

                        If p_bLocation = True Then
                            .Item("Subgroup_Location").Expression = "parent(RelLoc).Subgroup_Name"
                            .Item("Subgroup_Location_GId").Expression = "parent(RelLoc).Subgroup_GId"

                        End If

                        If p_bOthers = True Then
                            .Item("Subgroup_Others").Expression = "parent(RelOther).Subgroup_Name"
                            .Item("Subgroup_Others_GId").Expression = "parent(RelOther).Subgroup_GId"

                        End If
                    End With

                End With

            End If

            l_dsetDistinctSubgroups = Nothing

        End If

        ' The view is over the Parent table inside l_Dset, so the DataSet is not disposed here.
        Return l_Dset.Tables("Parent").DefaultView

    End Function

    ''' <summary>
    ''' Function to Get the Colummns Listing and its parent id for the selected Available data
    ''' </summary>
    ''' <returns>Returns DataView of the information requested</returns>
    ''' <remarks></remarks>
    Public Function Table_GetColumnsList(ByVal p_Column As String) As DataView

        ' Builds a distinct list of the requested dimensions with their NIds, plus two computed
        ' columns. ColumnField joins the display values with '~#~', and ColumnField_ID joins the
        ' NIds with '_'. p_Column is a comma-separated list of column names.
        Dim l_dsetColumns As DataSet
        Dim l_dvwAvailableData As DataView
        Dim l_strSelectQuery, strColumnsToBeSelected As String

        'Step I - Get Available data
        If m_userSelection.NotesFilter Then
            ' With NotesFilter set, the available data comes from the notes data NIds, and
            ' otherwise from the general available-data view. The resulting view is not used
            ' further in this method.
            l_dvwAvailableData = Data_GetNotesDataView_Fast(m_userSelection.Notes_DataNIds, True)
        Else
            l_dvwAvailableData = AvailableDataView_Fast(True)
        End If

        l_strSelectQuery = ""

        strColumnsToBeSelected = ""
        Dim l_strColumnIdToBeSelected As String = ""

        Dim l_CountIndex As Integer
        Dim l_ConcatName As String = ""
        Dim l_ConcatID As String = ""
        Dim l_GID As String = ""
        ' Split on commas yields one entry per requested column. The order of the entries sets the
        ' order of parts in ColumnField and ColumnField_ID.
        Dim l_Parts As String() = Split(p_Column, ",")

        '2 - Recurssive column selection - Add the column and its Id and Global ID to Column String
        For l_CountIndex = 0 To l_Parts.Length - 1
            ' UCase on the entry, against the upper-cased literals, makes the match
            ' case-insensitive. Entries that match no case add nothing.
            Select Case UCase(l_Parts(l_CountIndex))
                Case Is = "AreaID".ToUpper
                    If Len(strColumnsToBeSelected) > 0 Then
                        ' AreaID and AreaName select the same columns. They differ only in whether
                        ' Area_ID or Area_Name goes into ColumnField.
                        strColumnsToBeSelected &= ",A.Area_NId,A.Area_ID,A.Area_Name"
                    Else
                        strColumnsToBeSelected = strColumnsToBeSelected & "A.Area_NId,A.Area_ID,A.Area_Name"
                    End If
                    'for concatenation and GId
                    If l_ConcatName.Length > 0 Then
                        ' '~#~' separates display parts inside ColumnField. For "AreaID,Indicator"
                        ' the expression becomes A.Area_ID + '~#~' + I.Indicator_Name.
                        l_ConcatName = l_ConcatName & " + '~#~' + A.Area_ID"
                    Else
                        l_ConcatName = l_ConcatName & "A.Area_ID"
                    End If
                    If l_GID.Length > 0 Then
                        ' ColumnField_ID parts are cast to text with TypeCastToString for the
                        ' server type before being joined with '_'. For "AreaID,Indicator" a row
                        ' with area 4 and indicator 9 gets "4_9".
                        l_GID = l_GID & " + '_' + " & DI5_DB.DataBase.TypeCastToString("A.Area_NID", m_userSelection.ServerType)
                    Else
                        l_GID = l_GID & DI5_DB.DataBase.TypeCastToString("A.Area_NID", m_userSelection.ServerType)
                    End If

                Case Is = "AreaName".ToUpper
                    If Len(strColumnsToBeSelected) > 0 Then
                        strColumnsToBeSelected = strColumnsToBeSelected & ",A.Area_NId,A.Area_ID,A.Area_Name"
                    Else
                        strColumnsToBeSelected = strColumnsToBeSelected & "A.Area_NId,A.Area_ID,A.Area_Name"
                    End If
                    If l_ConcatName.Length > 0 Then
                        l_ConcatName = l_ConcatName & " + '~#~' + A.Area_Name"
                    Else
                        l_ConcatName = l_ConcatName & "A.Area_Name"
                    End If
                    If l_GID.Length > 0 Then
                        l_GID = l_GID & " + '_' + " & DI5_DB.DataBase.TypeCastToString("A.Area_NID", m_userSelection.ServerType)
                    Else
                        l_GID = l_GID & DI5_DB.DataBase.TypeCastToString("A.Area_NID", m_userSelection.ServerType)
                    End If

                Case Is = "Indicator".ToUpper
                    If Len(strColumnsToBeSelected) > 0 Then
                        strColumnsToBeSelected = strColumnsToBeSelected & ",I.Indicator_NId,I.Indicator_Name"
                    Else
                        strColumnsToBeSelected = strColumnsToBeSelected & "I.Indicator_NId,I.Indicator_Name"
                    End If
                    If l_ConcatName.Length > 0 Then
                        l_ConcatName = l_ConcatName & " + '~#~' + I.Indicator_Name"
                    Else
                        l_ConcatName = l_ConcatName & "I.Indicator_Name"
                    End If
                    If l_GID.Length > 0 Then
                        l_GID = l_GID & " + '_' + " & DI5_DB.DataBase.TypeCastToString("I.Indicator_NId", m_userSelection.ServerType)
                    Else
                        l_GID = l_GID & DI5_DB.DataBase.TypeCastToString("I.Indicator_NId", m_userSelection.ServerType)
                    End If

                Case Is = "Source".ToUpper
                    If Len(strColumnsToBeSelected) > 0 Then
                        strColumnsToBeSelected = strColumnsToBeSelected & ",IC.IC_Nid,IC.IC_Name"
                    Else
                        strColumnsToBeSelected = strColumnsToBeSelected & "IC.IC_Nid,IC.IC_Name"

                    End If
                    If l_ConcatName.Length > 0 Then
                        l_ConcatName = l_ConcatName & " + '~#~' + IC.IC_Name"
                    Else
                        l_ConcatName = l_ConcatName & "IC.IC_Name"
                    End If
                    If l_GID.Length > 0 Then
                        l_GID = l_GID & " + '_' + " & DI5_DB.DataBase.TypeCastToString("IC.IC_Nid", m_userSelection.ServerType)
                    Else
                        l_GID = l_GID & DI5_DB.DataBase.TypeCastToString("IC.IC_Nid", m_userSelection.ServerType)
                    End If

                Case Is = "TimePeriod".ToUpper
                    If Len(strColumnsToBeSelected) > 0 Then
                        strColumnsToBeSelected = strColumnsToBeSelected & ",T.TimePeriod_NId,T.TimePeriod"
                    Else
                        strColumnsToBeSelected = strColumnsToBeSelected & "T.TimePeriod_NId,T.TimePeriod"
                    End If
                    If l_ConcatName.Length > 0 Then
                        l_ConcatName = l_ConcatName & " + '~#~' + T.TimePeriod"
                    Else
                        l_ConcatName = l_ConcatName & "T.TimePeriod"
                    End If
                    If l_GID.Length > 0 Then
                        l_GID = l_GID & " + '_' + " & DI5_DB.DataBase.TypeCastToString("T.TimePeriod_NId", m_userSelection.ServerType)
                    Else
                        l_GID = l_GID & DI5_DB.DataBase.TypeCastToString("T.TimePeriod_NId", m_userSelection.ServerType)
                    End If

                Case Is = "Unit".ToUpper
                    If Len(strColumnsToBeSelected) > 0 Then
                        strColumnsToBeSelected = strColumnsToBeSelected & ",U.Unit_NId,U.Unit_Name"
                    Else
                        strColumnsToBeSelected = strColumnsToBeSelected & "U.Unit_NId,U.Unit_Name"
                    End If
                    If l_ConcatName.Length > 0 Then
                        l_ConcatName = l_ConcatName & " + '~#~' + U.Unit_Name"
                    Else
                        l_ConcatName = l_ConcatName & "U.Unit_Name"
                    End If
                    If l_GID.Length > 0 Then
                        l_GID = l_GID & " + '_' + " & DI5_DB.DataBase.TypeCastToString("U.Unit_NId", m_userSelection.ServerType)
                    Else
                        l_GID = l_GID & DI5_DB.DataBase.TypeCastToString("U.Unit_NId", m_userSelection.ServerType)
                    End If

                Case Is = "subgroup".ToUpper
                    If Len(strColumnsToBeSelected) > 0 Then
                        strColumnsToBeSelected = strColumnsToBeSelected & ",S.Subgroup_Val_NId,S.Subgroup_Val"
                    Else
                        strColumnsToBeSelected = strColumnsToBeSelected & "S.Subgroup_Val_NId,S.Subgroup_Val"
                    End If
                    If l_ConcatName.Length > 0 Then
                        l_ConcatName = l_ConcatName & " + '~#~' + S.Subgroup_Val"
                    Else
                        l_ConcatName = l_ConcatName & "S.Subgroup_Val"
                    End If
                    If l_GID.Length > 0 Then
                        l_GID = l_GID & " + '_' + " & DI5_DB.DataBase.TypeCastToString("S.Subgroup_Val_NId", m_userSelection.ServerType)
                    Else
                        l_GID = l_GID & DI5_DB.DataBase.TypeCastToString("S.Subgroup_Val_NId", m_userSelection.ServerType)
                    End If

                ' The subgroup dimensions have no name column in this query, so both ColumnField
                ' and ColumnField_ID use the cast NId of the dimension.
                Case Is = "Age".ToUpper
                    If Len(strColumnsToBeSelected) > 0 Then
                        strColumnsToBeSelected = strColumnsToBeSelected & ",S.Subgroup_Val_Age"
                    Else
                        strColumnsToBeSelected = strColumnsToBeSelected & "S.Subgroup_Val_Age"
                    End If
                    If l_ConcatName.Length > 0 Then
                        l_ConcatName = l_ConcatName & " + '~#~' + " & DI5_DB.DataBase.TypeCastToString("S.Subgroup_Val_Age", m_userSelection.ServerType)
                    Else
                        l_ConcatName = l_ConcatName & DI5_DB.DataBase.TypeCastToString("S.Subgroup_Val_Age", m_userSelection.ServerType)
                    End If
                    If l_GID.Length > 0 Then
                        l_GID = l_GID & " + '_' + " & DI5_DB.DataBase.TypeCastToString("S.Subgroup_Val_Age", m_userSelection.ServerType)
                    Else
                        l_GID = l_GID & DI5_DB.DataBase.TypeCastToString("S.Subgroup_Val_Age", m_userSelection.ServerType)
                    End If


                Case Is = "Location".ToUpper
                    If Len(strColumnsToBeSelected) > 0 Then
                        strColumnsToBeSelected = strColumnsToBeSelected & ",S.Subgroup_Val_Location"
                    Else
                        strColumnsToBeSelected = strColumnsToBeSelected & "S.Subgroup_Val_Location"
                    End If
                    If l_ConcatName.Length > 0 Then
                        l_ConcatName = l_ConcatName & " + '~#~' + " & DI5_DB.DataBase.TypeCastToString("S.Subgroup_Val_Location", m_userSelection.ServerType)
                    Else
                        l_ConcatName = l_ConcatName & DI5_DB.DataBase.TypeCastToString("S.Subgroup_Val_Location", m_userSelection.ServerType)
                    End If
                    If l_GID.Length > 0 Then
                        l_GID = l_GID & " + '_' + " & DI5_DB.DataBase.TypeCastToString("S.Subgroup_Val_Location", m_userSelection.ServerType)
                    Else
                        l_GID = l_GID & DI5_DB.DataBase.TypeCastToString("S.Subgroup_Val_Location", m_userSelection.ServerType)
                    End If

                Case Is = "Others".ToUpper
                    If Len(strColumnsToBeSelected) > 0 Then
                        strColumnsToBeSelected = strColumnsToBeSelected & ",S.Subgroup_Val_Others"
                    Else
                        strColumnsToBeSelected = strColumnsToBeSelected & "S.Subgroup_Val_Others"
                    End If
                    If l_ConcatName.Length > 0 Then
                        l_ConcatName = l_ConcatName & " + '~#~' + " & DI5_DB.DataBase.TypeCastToString("S.Subgroup_Val_Others", m_userSelection.ServerType)
                    Else
                        l_ConcatName = l_ConcatName & DI5_DB.DataBase.TypeCastToString("S.Subgroup_Val_Others", m_userSelection.ServerType)
                    End If
                    If l_GID.Length > 0 Then
                        l_GID = l_GID & " + '_' + " & DI5_DB.DataBase.TypeCastToString("S.Subgroup_Val_Others", m_userSelection.ServerType)
                    Else
                        l_GID = l_GID & DI5_DB.DataBase.TypeCastToString("S.Subgroup_Val_Others", m_userSelection.ServerType)
                    End If


                Case Is = "Sex".ToUpper
                    If Len(strColumnsToBeSelected) > 0 Then
                        strColumnsToBeSelected = strColumnsToBeSelected & ",S.Subgroup_Val_Sex"
                    Else
                        strColumnsToBeSelected = strColumnsToBeSelected & "S.Subgroup_Val_Sex"
                    End If
                    If l_ConcatName.Length > 0 Then
                        l_ConcatName = l_ConcatName & " + '~#~' + " & DI5_DB.DataBase.TypeCastToString("S.Subgroup_Val_Sex", m_userSelection.ServerType)
                    Else
                        l_ConcatName = l_ConcatName & DI5_DB.DataBase.TypeCastToString("S.Subgroup_Val_Sex", m_userSelection.ServerType)
                    End If
                    If l_GID.Length > 0 Then
                        l_GID = l_GID & " + '_' + " & DI5_DB.DataBase.TypeCastToString("S.Subgroup_Val_Sex", m_userSelection.ServerType)
                    Else
                        l_GID = l_GID & DI5_DB.DataBase.TypeCastToString("S.Subgroup_Val_Sex", m_userSelection.ServerType)
                    End If


            End Select
        Next

        'Build the Query based on the Columns selected.
        l_strSelectQuery = "SELECT DISTINCT " & strColumnsToBeSelected & ", " & l_ConcatName & " As ColumnField, " & l_GID & " As ColumnField_ID FROM " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S," & m_userSelection.DataPrefix & "Subgroup" & m_userSelection.DefaultLanguage & _
        " Sub," & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," & _
                           m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & _
                           m_userSelection.DataPrefix & "TimePeriod T," & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A," & _
                           m_userSelection.DataPrefix & "Data D ," & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC  " & _
                           "WHERE A.Area_NId = D.Area_NId " & _
                           "AND T.TimePeriod_NId = D.TimePeriod_NId " & _
                           "AND IUS.IUSNId = D.IUSNID " & _
                           "And I.Indicator_NId = IUS.Indicator_NId " & _
                           "And U.Unit_NId = IUS.Unit_NId " & _
                           "AND S.Subgroup_Val_NId = IUS.Subgroup_Val_NId " & _
                           "AND D.Source_Nid=IC.IC_Nid "

        'Check the User Selections
        If m_userSelection.Indicators.Length > 0 Then
            ' The selection conditions below match those in Table_GetColumns, so both methods see
            ' the same subset of data rows.
            If m_userSelection.ShowIUS = False Then
                l_strSelectQuery &= " AND IUS.Indicator_Nid in (" & m_userSelection.Indicators & ") "
            Else
                l_strSelectQuery = l_strSelectQuery & " AND D.IUSNID in (" & m_userSelection.Indicators & ")"
            End If
        End If

        If m_userSelection.Areas.Length > 0 Then
            l_strSelectQuery = l_strSelectQuery & " AND D.Area_NId in (" & m_userSelection.Areas & ")"
        End If

        If m_userSelection.Time.Length > 0 Then
            l_strSelectQuery = l_strSelectQuery & " AND D.Timeperiod_NId in (" & m_userSelection.Time & ")"
        End If
        If m_userSelection.Filters.Length > 0 Then
            l_strSelectQuery &= "AND " & m_userSelection.Filters
        End If

        If m_userSelection.NormalDeleted.Length > 0 Then
            l_strSelectQuery = l_strSelectQuery & " AND D.Data_Nid NOT IN (" & m_userSelection.NormalDeleted & ")"
        End If

        ' Composite IUSNId_SourceNId keys exclude a source for one IUS only.
        If m_userSelection.SourceDeleted.Length > 0 Then
            l_strSelectQuery = l_strSelectQuery & " AND " & DI5_DB.DataBase.TypeCastToString("D.IUSNID", m_userSelection.ServerType) & "+ '_' + " & DI5_DB.DataBase.TypeCastToString("D.Source_Nid", m_userSelection.ServerType) & " NOT IN (" & ToQuotedList(m_userSelection.SourceDeleted) & ")"
        End If


        If m_userSelection.SubgroupDeleted.Length > 0 Then
            l_strSelectQuery = l_strSelectQuery & " AND " & DI5_DB.DataBase.TypeCastToString("I.Indicator_NId", m_userSelection.ServerType) & " + '_' + " & DI5_DB.DataBase.TypeCastToString("S.Subgroup_Val_NId", m_userSelection.ServerType) & " NOT IN (" & ToQuotedList(m_userSelection.SubgroupDeleted) & ")"
        End If

        If m_userSelection.UnitDeleted.Length > 0 Then
            l_strSelectQuery = l_strSelectQuery & " AND " & DI5_DB.DataBase.TypeCastToString("I.Indicator_NId", m_userSelection.ServerType) & "+ '_' + " & DI5_DB.DataBase.TypeCastToString("U.Unit_NId", m_userSelection.ServerType) & " NOT IN (" & m_userSelection.UnitDeleted & ")"
        End If

        ' The final query runs on the active connection, and its first table is renamed "Parent"
        ' in a copy owned by this method.
        l_dsetColumns = m_ActiveConnection.ExecuteDataset(l_strSelectQuery)
        'Get the Values of the Particular Table
        Dim l_Dset As DataSet
        l_Dset = l_dsetColumns.Copy
        l_Dset.Tables(0).TableName = "Parent"
        l_dsetColumns.Dispose()
        'Add the Join Columns
        Dim l_dstColumnList As DataColumnCollection
        ' These eight subgroup columns are always added, whatever columns were requested. No
        ' expression or relation is set on them here, so they are empty in every row.
        l_dstColumnList = l_Dset.Tables("Parent").Columns
        l_dstColumnList.Add("Subgroup_Age")
        l_dstColumnList.Add("Subgroup_Age_Global")
        l_dstColumnList.Add("Subgroup_Sex")
        l_dstColumnList.Add("Subgroup_Sex_Global")
        l_dstColumnList.Add("Subgroup_Location")
        l_dstColumnList.Add("Subgroup_Location_Global")
        l_dstColumnList.Add("Subgroup_Others")
        l_dstColumnList.Add("Subgroup_Others_Global")
        l_dstColumnList = Nothing

        Dim p_DataView As DataView
        ' The view is taken over a copy of the table, so disposing l_Dset right after does not
        ' affect the returned view.
        p_DataView = l_Dset.Tables(0).Copy.DefaultView
        l_Dset.Dispose()
        l_Dset = Nothing
        Return p_DataView

    End Function

    ''' <summary>
    ''' Function to get the values from Available Data based on User Selection - Uniques are kept unique
    ''' </summary>
    ''' <param name="p_Column"></param>
    ''' <returns></returns>
    ''' <remarks>Returns Parent Ids and Names based on the column - Subgroup Should not be included</remarks>
    Public Function Table_GetUniqueList(ByVal p_Column As Integer) As DataView

        ' Returns a two-column table (ID, Name) with one row per distinct ID of the chosen
        ' dimension found in the available data. p_Column must be one of the ColumnType values
        ' handled below. Otherwise l_strID and l_strName stay Nothing, and the row lookups below
        ' have no column name to use.
        Dim l_strFilter As String
        Dim l_dtTable As DataTable
        Dim l_dvwAvailableData As DataView

        ' The source view is chosen the same way as in Table_GetColumnsList, from notes data when
        ' NotesFilter is set and otherwise from the available data.
        If m_userSelection.NotesFilter Then
            l_dvwAvailableData = Data_GetNotesDataView_Fast(m_userSelection.Notes_DataNIds, True)
        Else
            l_dvwAvailableData = AvailableDataView_Fast(True)
        End If
        l_dtTable = New DataTable

        Dim l_strID As String = Nothing
        Dim l_strName As String = Nothing

        ' Each ColumnType maps to the view's NId column and display column. The subgroup
        ' dimensions use their Subgroup_Val_* NId and the matching Subgroup_* name column.
        Select Case p_Column
            Case ColumnType.Age
                l_strID = "Subgroup_Val_Age"
                l_strName = "Subgroup_Age"
            Case ColumnType.AreaID
                l_strID = "Area_NId"
                l_strName = "Area_ID"
            Case ColumnType.AreaName
                l_strID = "Area_NId"
                l_strName = "Area_Name"
            Case ColumnType.Indicator
                l_strID = "Indicator_NId"
                l_strName = "Indicator_Name"
            Case ColumnType.Location
                l_strID = "Subgroup_Val_Location"
                l_strName = "Subgroup_Location"
            Case ColumnType.Others
                l_strID = "Subgroup_Val_Others"
                l_strName = "Subgroup_Others"

            Case ColumnType.Sex
                ' The lower-case "val" follows the same spelling as the Sex relation in
                ' Table_GetColumns.
                l_strID = "Subgroup_val_Sex"
                l_strName = "Subgroup_Sex"
            Case ColumnType.Source
                l_strID = "IC_Nid"
                l_strName = "IC_Name"
            Case ColumnType.TimePeriod
                l_strID = "Timeperiod_NId"
                l_strName = "TimePeriod"
            Case ColumnType.Unit
                l_strID = "Unit_NId"
                l_strName = "Unit_Name"


        End Select

        With l_dtTable.Columns
            ' The ID column is marked Unique, so adding the same ID twice would throw. The NOT IN
            ' filter in the loop below prevents that.
            .Add("ID").Unique = True
            .Add("Name")
        End With
        'Keep note of what the filter of the view originally was
        l_strFilter = l_dvwAvailableData.RowFilter

        ' l_strNondefaultfilter holds the NOT IN clause for one pass, and l_strIDs accumulates
        ' every ID already added, comma-separated.
        Dim l_strNondefaultfilter As String = ""
        Dim l_strIDs As String = ""
        ' Each pass filters out the IDs already collected and takes the first remaining row,
        ' adding one new ID per pass until nothing is left. With IDs 5 and 7 in the data: pass 1
        ' adds 5, pass 2 filters NOT IN (5) and adds 7, pass 3 filters NOT IN (5,7), finds no rows
        ' and exits.
        While l_dvwAvailableData.Count > 0

            'I - Add AND if the non default filter is non-empty
            If l_strFilter.Length > 0 Then
                ' " AND " is prefixed only when the view already had a filter, so the NOT IN
                ' clause joins the original filter rather than replacing it.
                l_strNondefaultfilter &= " AND "
            End If

            'Apply the filter only if the IDs do not contain the current Id
            If l_strIDs.Length > 0 Then
                'Add the NOT IN Filter
                l_strNondefaultfilter = l_strNondefaultfilter & l_strID & " NOT IN (" & l_strIDs & ")"
                ' On the first pass l_strIDs is empty, so the view keeps its original filter and
                ' the " AND " prefix is discarded when the clause is reset.
                l_dvwAvailableData.RowFilter = l_strFilter & l_strNondefaultfilter
            End If

            ' An empty filtered view means every distinct ID has been collected.
            If l_dvwAvailableData.Count = 0 Then
                Exit While
            Else
                'Add the first remaining data row
                l_dtTable.Rows.Add(l_dvwAvailableData.Item(0).Item(l_strID), l_dvwAvailableData.Item(0).Item(l_strName))

                ' IDs are inserted unquoted into the NOT IN list, so this relies on the ID values
                ' being numeric literals.
                If l_strIDs.Length > 0 Then
                    l_strIDs &= ","
                End If

                'Make a note of the IDs
                l_strIDs = l_strIDs & l_dvwAvailableData.Item(0).Item(l_strID).ToString

                ' The clause is cleared and the original filter restored after each add, so the
                ' next pass rebuilds NOT IN from the full l_strIDs list.
                l_strNondefaultfilter = ""
                l_dvwAvailableData.RowFilter = l_strFilter

            End If
        End While

        ' AcceptChanges marks the collected rows as unchanged before the table is copied.
        l_dtTable.AcceptChanges()

        Dim p_dvwDataview As DataView
        ' The returned view sits on a copy of the table, which is why l_dtTable can be disposed
        ' immediately.
        p_dvwDataview = l_dtTable.Copy.DefaultView
        l_dtTable.Dispose()
        l_dtTable = Nothing
        Return p_dvwDataview

    End Function

#End Region


    ''' <summary>
    ''' Get the classification level name and Paraent nid from Indicator_Classifications table for Create Queries
    ''' </summary>
    ''' <param name="p_Classification"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Function Table_GetClassificationLevels(ByVal p_Classification As Integer) As DataView


        ' Maps each ClassificationType to the two-letter IC_Type code stored in the
        ' classifications table. An unmatched value leaves l_type as Nothing, which VB
        ' concatenates as empty text in the query.
        Dim l_type As String = Nothing

        Select Case p_Classification
            Case Is = ClassificationType.Sector
                l_type = "SC"
            Case Is = ClassificationType.CF
                l_type = "CF"
            Case Is = ClassificationType.Convention
                l_type = "CN"
            Case Is = ClassificationType.Goal
                l_type = "GL"
            Case Is = ClassificationType.Institution
                l_type = "IT"
            Case Is = ClassificationType.Source
                l_type = "SR"
            Case Is = ClassificationType.Theme
                l_type = "TH"
        End Select

        Dim l_strQuery As String

        ' Self-join of the classifications table: A rows of the chosen type that are the parent of
        ' at least one B row. DISTINCT A.IC_Parent_Nid then returns each such row's own parent NId
        ' once.
        l_strQuery = "SELECT DISTINCT A.IC_Parent_Nid FROM " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " A ," & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & _
        " B  WHERE A.IC_Nid = B.IC_Parent_Nid AND A.IC_Type = '" & l_type & "'"

        ' The first result table is copied and a view over the copy is returned. The DataSet
        ' returned by ExecuteDataset is not disposed here.
        Return m_ActiveConnection.ExecuteDataset(l_strQuery).Tables(0).Copy.DefaultView

    End Function

#End Region

End Class
