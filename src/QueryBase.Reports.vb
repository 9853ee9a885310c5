Imports System.Text
Imports DI5_DB
Partial Public Class QueryBase
    Implements IDisposable

    'Declaration of Variables

#Region "Indicator,Sex, Unit,Subgroup tables"
#Region " GetNID/GID for IUS"
    ''' <summary>
    ''' Converts NIds to GIDs for one saved selection: the IUS triples come back with their GID
    ''' triple, then optional classification and subgroup rows are merged into the same result, each
    ''' row tagged with a Field_Name.
    ''' </summary>
    Public Function Report_GetGIDs(ByVal p_NIds As String) As DataView
        'In table NID's are stored and get corresponding GID's

        'declaration of variables
        Dim sValues(,) As String
        Dim sLevels() As String
        Dim ds As New DataSet
        Dim sIUSNId As String
        Dim sClassNID As String
        Dim sVal As String
        Dim tblResult As DataTable
        Dim sbQuery As New System.Text.StringBuilder()

        Try
            ' The input has two levels split by "{[(#~#)]}": level 0 holds field names and level 1
            ' the matching values, both split by "{[#~#]}". Level 1 must have at least as many
            ' parts as level 0, or the fill loop below throws.
            sLevels = Split(p_NIds, "{[(#~#)]}")

            ' Row 0 gets the names and row 1 the values, with one column per part of level 0.
            ' Example: "a{[#~#]}b{[#~#]}c{[(#~#)]}5,6{[#~#]}{[#~#]}9" gives sValues(1,0)="5,6" and
            ' sValues(1,2)="9".
            ReDim sValues(1, Split(sLevels(0), "{[#~#]}").Length - 1)
            For index1 As Integer = 0 To sValues.GetUpperBound(0)
                For index2 As Integer = 0 To sValues.GetUpperBound(1)
                    sValues(index1, index2) = Split(sLevels(index1), "{[#~#]}")(index2)
                Next
            Next
            ' Column 0 holds the comma-separated IUS NIds and column 2 the classification NIds;
            ' column 1 is not read here.
            sIUSNId = sValues(1, 0)
            sClassNID = sValues(1, 2)

            sbQuery.Append("SELECT ")
            ' NID and GID are each the three ids joined with '{#}', for example "12{#}3{#}45". The
            ' NIds are cast to text first so the join works on every server type.
            sbQuery.Append(DataBase.GetConcatenatedValues(DataBase.TypeCastToString("I.Indicator_NId", m_userSelection.ServerType) & ",'{#}'," & DataBase.TypeCastToString("U.Unit_NId", m_userSelection.ServerType) & ",'{#}'," & DataBase.TypeCastToString("S.Subgroup_Val_NId", m_userSelection.ServerType), m_userSelection.ServerType) & " AS NID, ")
            sbQuery.Append(DataBase.GetConcatenatedValues("I.Indicator_GId,'{#}',U.Unit_GId,'{#}',S.Subgroup_Val_GId", m_userSelection.ServerType) & " AS GID, ")
            sbQuery.Append("'IUS' As Field_Name")

            sbQuery.Append(" FROM ")
            sbQuery.Append(m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS" & ", ")
            sbQuery.Append(m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I, ")
            sbQuery.Append(m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U, ")
            sbQuery.Append(m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S")
            sbQuery.Append(" WHERE ")
            sbQuery.Append("IUS.Indicator_Nid = I.Indicator_NId AND ")
            sbQuery.Append("IUS.Unit_Nid = U.Unit_NId AND ")
            sbQuery.Append("IUS.Subgroup_Val_Nid = S.Subgroup_Val_NId AND ")
            ' The values go into the IN list as they are, so sIUSNId must already be a
            ' comma-separated list of numbers; an empty value produces "IN ()".
            sbQuery.Append("IUS.IUSNId IN (" & sIUSNId & ")")

            ' The table goes into ds so that tblResult.DataSet is set and the Merge calls below
            ' have a DataSet to add rows to.
            tblResult = m_ActiveConnection.ExtractDataView(sbQuery.ToString).Table
            ds.Tables.Add(tblResult)

            ' An empty classification part skips this query, leaving only IUS rows and any
            ' subgroup rows.
            If sClassNID.Length > 0 Then
                sbQuery.Remove(0, sbQuery.Length)
                sbQuery.Append("SELECT ")
                sbQuery.Append(DataBase.TypeCastToString("IC.IC_NId", m_userSelection.ServerType) & " AS NID, ")
                sbQuery.Append("IC.IC_GId AS GID, ")
                sbQuery.Append("'IC' As Field_Name")
                sbQuery.Append(" FROM ")
                sbQuery.Append(m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC ")
                sbQuery.Append(" WHERE ")
                sbQuery.Append("IC.IC_NId IN (" & sClassNID & ")")
                ' DataSet.Merge adds these rows to the ds table that has the same TableName, so
                ' they show in tblResult's view only when ExtractDataView gives its tables the
                ' same name.
                tblResult.DataSet.Merge(m_ActiveConnection.ExtractDataView(sbQuery.ToString).Table)
            End If

            ' Columns from index 3 onward are subgroup fields. Each one with a non-empty value
            ' list adds one query, labelled with the field name from row 0.
            For index As Integer = 3 To sValues.GetUpperBound(1)
                If sValues(1, index).Length > 0 Then
                    sVal = sValues(0, index)

                    sbQuery.Remove(0, sbQuery.Length)
                    sbQuery.Append("SELECT ")
                    sbQuery.Append(DataBase.TypeCastToString("S.Subgroup_NId", m_userSelection.ServerType) & " AS NID, ")
                    sbQuery.Append("S.Subgroup_GId AS GID, ")
                    ' The Field_Name label is the column name with "subgroup_val_" removed, so
                    ' "subgroup_val_age" gives 'age'.
                    sbQuery.Append("'" & Replace(sVal, "subgroup_val_", "") & "' As Field_Name")
                    sbQuery.Append(" FROM ")
                    sbQuery.Append(m_userSelection.DataPrefix & "subgroup" & m_userSelection.DefaultLanguage & " S ")
                    sbQuery.Append(" WHERE ")
                    sbQuery.Append("S.Subgroup_NId IN (" & sValues(1, index) & ")")
                    tblResult.DataSet.Merge(m_ActiveConnection.ExtractDataView(sbQuery.ToString).Table)
                End If
            Next
            ' The view covers tblResult only. Rows merged into any other table in ds are not part
            ' of it.
            Return tblResult.DefaultView
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' The reverse of Report_GetGIDs: GIDs read from a stored selection are resolved back to NIds,
    ''' using the same two-level input layout and the same column positions.
    ''' </summary>
    Public Function Report_GetNIDs(ByVal p_GIds As String) As DataView
        'In XML file GID's are stored and get corresponding NID's

        'declaration of variables
        Dim sValues(,) As String
        Dim sLevels() As String
        Dim ds As New DataSet
        Dim sIUSNId As String
        Dim sClassNID As String
        Dim sVal As String
        Dim sbQuery As New System.Text.StringBuilder()

        Dim tblResult As DataTable

        Try
            ' Splitting works as in Report_GetGIDs: names in level 0, values in level 1, IUS in
            ' column 0, classifications in column 2 and subgroups from column 3 onward.
            sLevels = Split(p_GIds, "{[(#~#)]}")

            ReDim sValues(1, Split(sLevels(0), "{[#~#]}").Length - 1)
            For index1 As Integer = 0 To sValues.GetUpperBound(0)
                For index2 As Integer = 0 To sValues.GetUpperBound(1)
                    sValues(index1, index2) = Split(sLevels(index1), "{[#~#]}")(index2)
                Next
            Next
            sIUSNId = sValues(1, 0)
            sClassNID = sValues(1, 2)

            sbQuery.Append("SELECT ")
            sbQuery.Append("IUS.IUSNId AS NID, ")
            sbQuery.Append(DataBase.GetConcatenatedValues(DataBase.TypeCastToString("I.Indicator_GId", m_userSelection.ServerType) & ",'{#}'," & DataBase.TypeCastToString("U.Unit_GId", m_userSelection.ServerType) & ",'{#}'," & DataBase.TypeCastToString("S.Subgroup_Val_GId", m_userSelection.ServerType), m_userSelection.ServerType) & " AS GID, ")
            sbQuery.Append("'IUS' As Field_Name")
            sbQuery.Append(" FROM ")
            sbQuery.Append(m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS" & ", ")
            sbQuery.Append(m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I, ")
            sbQuery.Append(m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U, ")
            sbQuery.Append(m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S")
            sbQuery.Append(" WHERE ")
            sbQuery.Append("IUS.Indicator_Nid = I.Indicator_NId AND ")
            sbQuery.Append("IUS.Unit_Nid = U.Unit_NId AND ")
            sbQuery.Append("IUS.Subgroup_Val_Nid = S.Subgroup_Val_NId AND ")
            ' Matching is done on the joined GID text. Each IUS item must therefore be a quoted
            ' literal such as 'g1{#}g2{#}g3', and the items are separated by "{[#]}", which is
            ' turned into commas.
            sbQuery.Append(DataBase.GetConcatenatedValues(DataBase.TypeCastToString("I.Indicator_GId", m_userSelection.ServerType) & ",'{#}'," & DataBase.TypeCastToString("U.Unit_GId", m_userSelection.ServerType) & ",'{#}'," & DataBase.TypeCastToString("S.Subgroup_Val_GId", m_userSelection.ServerType), m_userSelection.ServerType) & " IN (" & Replace(sIUSNId, "{[#]}", ",") & ")")

            tblResult = m_ActiveConnection.ExtractDataView(sbQuery.ToString).Table
            ' Only a table with rows is added to ds. An empty table keeps a Nothing DataSet, which
            ' is why later steps check Rows.Count before they merge.
            If tblResult.Rows.Count > 0 Then
                ds.Tables.Add(tblResult)
            End If

            ' Unlike Report_GetGIDs, a Nothing classification value is tolerated here as well as
            ' an empty one.
            If Not IsNothing(sClassNID) AndAlso sClassNID.Length > 0 Then
                sbQuery.Remove(0, sbQuery.Length)
                sbQuery.Append("SELECT ")
                sbQuery.Append("IC.IC_NId AS NID, ")
                sbQuery.Append("IC.IC_GId AS GID, ")
                sbQuery.Append("'IC' As Field_Name")
                sbQuery.Append(" FROM ")
                sbQuery.Append(m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC ")
                sbQuery.Append(" WHERE ")
                ' Classification GIDs arrive separated by "{#}", which becomes a comma, so each
                ' GID must already be quoted.
                sbQuery.Append("IC.IC_GId IN (" & Replace(sClassNID, "{#}", ",") & ")")
                ' When earlier steps found nothing, tblResult is not in any DataSet, so this
                ' branch replaces it with the new result and adds it to ds only if it has rows.
                If tblResult.Rows.Count > 0 Then
                    tblResult.DataSet.Merge(m_ActiveConnection.ExtractDataView(sbQuery.ToString).Table)
                Else
                    tblResult = m_ActiveConnection.ExtractDataView(sbQuery.ToString).Table
                    If tblResult.Rows.Count > 0 Then
                        ds.Tables.Add(tblResult)
                    End If
                End If
            End If


            ' Each non-empty subgroup column repeats the same merge-or-replace pattern. The result
            ' therefore builds up into the first non-empty table found, in the order IUS, IC, then
            ' subgroups.
            For index As Integer = 3 To sValues.GetUpperBound(1)
                If sValues(1, index).Length > 0 Then
                    sVal = sValues(0, index)

                    sbQuery.Remove(0, sbQuery.Length)
                    sbQuery.Append("SELECT ")
                    sbQuery.Append("S.Subgroup_NId AS NID, ")
                    sbQuery.Append("S.Subgroup_GId AS GID, ")
                    sbQuery.Append("'" & Replace(sVal, "subgroup_val_", "") & "' As Field_Name")
                    sbQuery.Append(" FROM ")
                    sbQuery.Append(m_userSelection.DataPrefix & "subgroup" & m_userSelection.DefaultLanguage & " S ")
                    sbQuery.Append(" WHERE ")
                    ' Subgroup GIDs use the "{#}" separator and are matched against Subgroup_GId
                    ' rather than the NId.
                    sbQuery.Append("S.Subgroup_GId IN (" & Replace(sValues(1, index), "{#}", ",") & ")")
                    If tblResult.Rows.Count > 0 Then
                        tblResult.DataSet.Merge(m_ActiveConnection.ExtractDataView(sbQuery.ToString).Table)
                    Else
                        tblResult = m_ActiveConnection.ExtractDataView(sbQuery.ToString).Table
                        If tblResult.Rows.Count > 0 Then
                            ds.Tables.Add(tblResult)
                        End If
                    End If
                End If
            Next
            ' If every query came back empty, this returns the view of the last empty table that
            ' was extracted.
            Return tblResult.DefaultView
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region


#Region "Areas Tables"

    ''' <summary>
    ''' Looks up NId, GID and name for indicator, unit and subgroup-value GIDs. Each kind is queried
    ''' only when its list is non-empty, and the rows are gathered into one table tagged by
    ''' Field_Name.
    ''' </summary>
    Public Function Report_GetTimeIndNIds(ByVal sINDGIds As String, ByVal sUnitGIds As String, ByVal sSubgroupGIds As String) As DataView

        'Declarations of variables
        Dim sbQuery As New System.Text.StringBuilder()
        Dim tblResult As New Data.DataTable
        Dim ds As New Data.DataSet

        ' This four-column empty table is the result when all three GID lists are empty.
        With tblResult
            .Columns.Add("NID")
            .Columns.Add("GID")
            .Columns.Add("Name")
            .Columns.Add("Field_Name")
        End With

        ' Each GID list goes straight into IN (...), so it must already be comma-separated quoted
        ' GIDs.
        If sINDGIds.Length > 0 Then
            sbQuery.Append("SELECT Indicator_NId as NId, Indicator_GId as GID, Indicator_Name as Name, 'Indicator' as Field_Name ")
            sbQuery.Append(" FROM " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I ")
            sbQuery.Append(" WHERE I.Indicator_GId IN (" & sINDGIds & ")")
            tblResult = m_ActiveConnection.ExtractDataView(sbQuery.ToString).Table
            If tblResult.Rows.Count > 0 Then
                ds.Tables.Add(tblResult)
            End If
        End If

        ' The unit step uses the same pattern as later steps: it merges into the existing table
        ' when that table has rows, and otherwise the new result replaces it.
        If sUnitGIds.Length > 0 Then
            sbQuery.Remove(0, sbQuery.Length)
            sbQuery.Append("SELECT Unit_NId as NId, Unit_GId as GID, Unit_Name as Name, 'Unit' as Field_Name ")
            sbQuery.Append(" FROM " & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U ")
            sbQuery.Append(" WHERE U.Unit_GId IN (" & sUnitGIds & ")")
            If tblResult.Rows.Count > 0 Then
                tblResult.DataSet.Merge(m_ActiveConnection.ExtractDataView(sbQuery.ToString).Table)
            Else
                tblResult = m_ActiveConnection.ExtractDataView(sbQuery.ToString).Table
                If tblResult.Rows.Count > 0 Then
                    ds.Tables.Add(tblResult)
                End If
            End If
        End If

        ' Subgroup values are looked up in Subgroup_Vals, not in the subgroup table used by
        ' Report_GetNIDs.
        If sSubgroupGIds.Length > 0 Then
            sbQuery.Remove(0, sbQuery.Length)
            sbQuery.Append("SELECT Subgroup_val_NId as NId, Subgroup_val_GId as GID, Subgroup_val as Name, 'Subgroup' as Field_Name ")
            sbQuery.Append(" FROM " & m_userSelection.DataPrefix & "subgroup_vals" & m_userSelection.DefaultLanguage & " S ")
            sbQuery.Append(" WHERE S.Subgroup_val_GId IN (" & sSubgroupGIds & ")")
            If tblResult.Rows.Count > 0 Then
                tblResult.DataSet.Merge(m_ActiveConnection.ExtractDataView(sbQuery.ToString).Table)
            Else
                tblResult = m_ActiveConnection.ExtractDataView(sbQuery.ToString).Table
                If tblResult.Rows.Count > 0 Then
                    ds.Tables.Add(tblResult)
                End If
            End If
        End If
        Return tblResult.DefaultView
    End Function

    ''' <summary>
    ''' Gives display names for indicators chosen by GID and for IUS triples chosen by joined GID.
    ''' Each IUS name is Indicator{#}Unit{#}Subgroup, for example "Births{#}Number{#}Total".
    ''' </summary>
    Public Function Report_GetIndicators(ByVal sIndGIds As String, ByVal sIUSGIds As String) As DataView

        'Declarations of variables
        Dim sbQuery As New System.Text.StringBuilder()
        Dim tblResult As New Data.DataTable
        Dim ds As New Data.DataSet

        ' Three-column empty table, returned when neither list is given.
        With tblResult
            .Columns.Add("NID")
            .Columns.Add("Name")
            .Columns.Add("Field_Name")
        End With

        Try
            If sIndGIds.Length > 0 Then
                sbQuery.Append("SELECT Indicator_NId as NID, Indicator_Name as Name, 'Indicator' as Field_Name ")
                sbQuery.Append(" FROM " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I ")
                sbQuery.Append(" WHERE I.Indicator_GId IN (" & sIndGIds & ")")
                tblResult = m_ActiveConnection.ExtractDataView(sbQuery.ToString).Table
                ' Here the indicator table is added to ds even when it is empty, so it becomes
                ' ds.Tables(0) as soon as this query runs.
                ds.Tables.Add(tblResult)
            End If

            If sIUSGIds.Length > 0 Then
                sbQuery.Remove(0, sbQuery.Length)
                sbQuery.Append("SELECT IUS.IUSNId AS NID, ")
                sbQuery.Append(DataBase.GetConcatenatedValues(DataBase.TypeCastToString("I.Indicator_Name", m_userSelection.ServerType) & ",'{#}'," & DataBase.TypeCastToString("U.Unit_Name", m_userSelection.ServerType) & ",'{#}'," & DataBase.TypeCastToString("S.Subgroup_Val", m_userSelection.ServerType), m_userSelection.ServerType) & " AS Name, ")
                sbQuery.Append("'IUS' As Field_Name")
                sbQuery.Append(" FROM ")
                sbQuery.Append(m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS, ")
                sbQuery.Append(m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I, ")
                sbQuery.Append(m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U, ")
                sbQuery.Append(m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S")
                sbQuery.Append(" WHERE ")
                sbQuery.Append("IUS.Indicator_Nid = I.Indicator_NId AND ")
                sbQuery.Append("IUS.Unit_Nid = U.Unit_NId AND ")
                sbQuery.Append("IUS.Subgroup_Val_Nid = S.Subgroup_Val_NId AND ")
                ' IUS GIDs use the same format as Report_GetNIDs: quoted joined triples separated
                ' by "{[#]}".
                sbQuery.Append(DataBase.GetConcatenatedValues(DataBase.TypeCastToString("I.Indicator_GId", m_userSelection.ServerType) & ",'{#}'," & DataBase.TypeCastToString("U.Unit_GId", m_userSelection.ServerType) & ",'{#}'," & DataBase.TypeCastToString("S.Subgroup_Val_GId", m_userSelection.ServerType), m_userSelection.ServerType) & " IN (" & Replace(sIUSGIds, "{[#]}", ",") & ")")
                ' Merging straight into ds makes the IUS table Tables(0) when no indicator query
                ' ran. Otherwise its rows join the indicator table only when the table names
                ' match.
                ds.Merge(m_ActiveConnection.ExtractDataView(sbQuery.ToString).Table)
            End If
            ' The first table in ds is returned if there is one, otherwise the empty starting
            ' table.
            Return If(ds.Tables.Count > 0, ds.Tables(0), tblResult).DefaultView
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns a view of the Area_NId values at one area level. iLevel is an Integer, so it goes
    ''' into the SQL as a plain number.
    ''' </summary>
    Public Function Report_GetAreaNIDs(ByVal iLevel As Integer) As DataView
        'Declarations of variables
        Dim dvResult As DataView
        Dim builder As New System.Text.StringBuilder

        builder.Append("SELECT ")
        builder.Append(" Area_NId ")
        builder.Append(" FROM " & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage)
        builder.Append(" WHERE Area_Level = " & iLevel)

        dvResult = m_ActiveConnection.ExtractDataView(builder.ToString)
        builder = Nothing
        Return dvResult
    End Function


    ''' <summary>
    ''' Returns distinct area rows for one level, or for every level when p_Level is zero or
    ''' negative. The result is whatever ExecuteReader gives back, typed as Object.
    ''' </summary>
    Public Function Area_GetAvailableLevels(ByVal p_Level As Integer) As Object
        'Declaration of variables
        Dim sSQL As String = ""
        ' IIf evaluates both branches, but both are plain strings, so there is no side effect.
        ' With p_Level = 0 a single space is appended and no WHERE clause is added.
        sSQL = "SELECT DISTINCT Area_NID,Area_NAme,Area_ID,Area_Level,Area_Parent_NId,Area_GId FROM " & _
                      m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & IIf(p_Level > 0, " WHERE Area_Level =" & p_Level, " ")
        ' The SortByAreaID setting picks between ordering by area code and ordering by area name.
        If (m_userSelection.SortByAreaID) Then
            sSQL &= " ORDER BY Area_ID"
        Else
            sSQL &= " ORDER BY Area_Name"
        End If
        Return m_ActiveConnection.ExecuteReader(sSQL, CommandBehavior.Default)

    End Function

#End Region

#Region "Distinct Tables"

    ''' <summary>
    ''' Returns the distinct IUS rows, with indicator, unit and subgroup names and their Global
    ''' flags, that have data rows left after every selection and exclusion filter in
    ''' m_userSelection is applied.
    ''' </summary>
    Public Function GetDistinctIUS() As DataView
        'Declaration of local variables
        Dim dquery As New StringBuilder

        Try

            'To get unique entries in INDICATOR_UNIT_SUBGROUP tabale
            dquery.Append("SELECT DISTINCT D.IUSNID,I.Indicator_Name,I.Indicator_Global,")
            dquery.Append("U.Unit_Name,U.Unit_Global,S.Subgroup_Val,S.Subgroup_Val_Global ")
            dquery.Append("FROM " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S," & m_userSelection.DataPrefix & "Unit")
            dquery.Append(m_userSelection.DefaultLanguage & " U," & m_userSelection.DataPrefix & "Indicator")
            dquery.Append(m_userSelection.DefaultLanguage & " I," & m_userSelection.DataPrefix)
            dquery.Append("Indicator_Unit_Subgroup IUS," & m_userSelection.DataPrefix & "TimePeriod T," & m_userSelection.DataPrefix)
            dquery.Append("Area" & m_userSelection.DefaultLanguage & " A," & m_userSelection.DataPrefix & "Data D ," & m_userSelection.DataPrefix & "Indicator_Classifications")

            ' These are inner joins, so a data row counts only when its area, time period, IUS
            ' triple and source (matched as a classification) all exist. DISTINCT then folds the
            ' many data rows of one IUS into a single row.
            dquery.Append(m_userSelection.DefaultLanguage & " IC  WHERE A.Area_NId = D.Area_NId AND T.TimePeriod_NId = D.TimePeriod_NId AND ")
            dquery.Append("IUS.IUSNId = D.IUSNID And I.Indicator_NId = IUS.Indicator_NId And U.Unit_NId = IUS.Unit_NId ")
            dquery.Append("AND S.Subgroup_Val_NId = IUS.Subgroup_Val_NId AND D.Source_Nid=IC.IC_Nid ")
            ' Selected Indicators
            If (m_userSelection.Indicators.Length > 0) Then
                ' With ShowIUS set, Indicators holds IUS NIds and filters the data rows. Otherwise
                ' it holds indicator NIds and filters through the IUS table.
                If (Not m_userSelection.ShowIUS) Then
                    dquery.Append(" AND IUS.Indicator_Nid in (" & m_userSelection.Indicators & ") ")
                Else
                    dquery.Append(" AND D.IUSNID in (" & m_userSelection.Indicators & ")")
                End If
            End If
            'Selected Areas
            If (m_userSelection.Areas.Length > 0) Then
                dquery.Append(" AND D.Area_NId in (" & m_userSelection.Areas & ")")
            End If
            'Selected Time periods
            If (m_userSelection.Time.Length > 0) Then
                dquery.Append(" AND D.Timeperiod_NId in (" & m_userSelection.Time & ")")
            End If

            'Exclude the deleted data values
            If (m_userSelection.NormalDeleted.Length > 0) Then
                ' NormalDeleted is placed into the SQL as it stands, so it must be a
                ' comma-separated list of Data_Nid values.
                dquery.Append(" AND D.Data_Nid NOT IN (" & m_userSelection.NormalDeleted & ")")
            End If

            ' Exclude global source
            If (m_userSelection.SourceDeleted.Length > 0) Then
                ' With FilterBySource set, the listed sources are excluded everywhere. Otherwise
                ' only IUS-and-source pairs are excluded, by comparing the joined IUSNID and
                ' Source_Nid text with the quoted list.
                If (m_userSelection.FilterBySource = True) Then
                    dquery.Append(" AND D.Source_Nid NOT IN (" & ToNIdList(m_userSelection.SourceDeleted) & ")")
                Else
                    dquery.Append(" AND " & DataBase.GetConcatenatedValues("D.IUSNID,D.Source_Nid", m_userSelection.ServerType) & " NOT IN (" & ToQuotedList(m_userSelection.SourceDeleted) & ")")
                End If
            End If


            'Selected Excluded Subgroups
            If (m_userSelection.SubgroupDeleted.Length > 0) Then
                ' Subgroup exclusion follows the same split: either the subgroup everywhere, or
                ' only the listed indicator-and-subgroup pairs.
                If (m_userSelection.FilterBySubgroup = True) Then
                    dquery.Append(" AND IUS.Subgroup_Val_NId NOT IN (" & ToNIdList(m_userSelection.SubgroupDeleted) & ")")
                Else
                    dquery.Append(" AND " & DataBase.GetConcatenatedValues("IUS.Indicator_NId,IUS.Subgroup_Val_NId", m_userSelection.ServerType) & " NOT IN (" & ToQuotedList(m_userSelection.SubgroupDeleted) & ")")
                End If
            End If

            'Selected Excluded Units
            If (m_userSelection.UnitDeleted.Length > 0) Then
                If (m_userSelection.FilterByUnit = True) Then
                    ' Unlike sources and subgroups, UnitDeleted is not converted in either branch,
                    ' so its format must already fit the branch chosen.
                    dquery.Append(" AND IUS.Unit_NId NOT IN (" & m_userSelection.UnitDeleted & ")")
                Else
                    dquery.Append(" AND " & DataBase.GetConcatenatedValues("IUS.Indicator_NId,IUS.Unit_NId", m_userSelection.ServerType) & " NOT IN (" & m_userSelection.UnitDeleted & ")")
                End If
            End If

            ' m_NumericDataOnly adds the server-specific test that keeps only rows whose
            ' Data_Value is numeric.
            If m_NumericDataOnly = True Then
                dquery.Append(" AND " & DataBase.GetNumericValues("D.Data_Value", m_userSelection.ServerType))
            End If

            Return ExtractDataView(dquery.ToString)
        Catch ex As Exception
            ' Callers receive a plain Exception that carries only the original message, not the
            ' original type.
            Throw New Exception(ex.Message)
        Finally
            ' This runs on both success and failure and only releases the builder reference.
            dquery = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the same joined and filtered query as GetDistinctIUS but returns only distinct
    ''' indicators, so an indicator appears once however many units or subgroups it has data for.
    ''' </summary>
    Public Function GetDistinctIndicators() As DataView
        'Declaration of local variables
        Dim dquery As New StringBuilder

        'To get unique entries in INDICATOR_UNIT_SUBGROUP tabale
        dquery.Append("SELECT DISTINCT I.Indicator_NId,I.Indicator_Name,I.Indicator_Global ")
        dquery.Append("FROM " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S," & m_userSelection.DataPrefix & "Unit")
        dquery.Append(m_userSelection.DefaultLanguage & " U," & m_userSelection.DataPrefix & "Indicator")
        dquery.Append(m_userSelection.DefaultLanguage & " I," & m_userSelection.DataPrefix)
        dquery.Append("Indicator_Unit_Subgroup IUS," & m_userSelection.DataPrefix & "TimePeriod T," & m_userSelection.DataPrefix)
        dquery.Append("Area" & m_userSelection.DefaultLanguage & " A," & m_userSelection.DataPrefix & "Data D ," & m_userSelection.DataPrefix & "Indicator_Classifications")

        dquery.Append(m_userSelection.DefaultLanguage & " IC  WHERE A.Area_NId = D.Area_NId AND T.TimePeriod_NId = D.TimePeriod_NId AND ")
        dquery.Append("IUS.IUSNId = D.IUSNID And I.Indicator_NId = IUS.Indicator_NId And U.Unit_NId = IUS.Unit_NId ")
        dquery.Append("AND S.Subgroup_Val_NId = IUS.Subgroup_Val_NId AND D.Source_Nid=IC.IC_Nid ")

        ' Selected Indicators
        If (m_userSelection.Indicators.Length > 0) Then
            ' The ShowIUS meaning of Indicators is the same as in GetDistinctIUS, so the two
            ' methods return matching sets for the same selection.
            If (Not m_userSelection.ShowIUS) Then
                dquery.Append(" AND IUS.Indicator_Nid in (" & m_userSelection.Indicators & ") ")
            Else
                dquery.Append(" AND D.IUSNID in (" & m_userSelection.Indicators & ")")
            End If
        End If

        'Selected Areas
        If (m_userSelection.Areas.Length > 0) Then
            dquery.Append(" AND D.Area_NId in (" & m_userSelection.Areas & ")")
        End If

        'Selected Time periods
        If (m_userSelection.Time.Length > 0) Then
            dquery.Append(" AND D.Timeperiod_NId in (" & m_userSelection.Time & ")")
        End If

        'Exclude the deleted data values
        If (m_userSelection.NormalDeleted.Length > 0) Then
            dquery.Append(" AND D.Data_Nid NOT IN (" & m_userSelection.NormalDeleted & ")")
        End If

        ' Exclude global source
        If (m_userSelection.SourceDeleted.Length > 0) Then
            If (m_userSelection.FilterBySource = True) Then
                dquery.Append(" AND D.Source_Nid NOT IN (" & ToNIdList(m_userSelection.SourceDeleted) & ")")
            Else
                dquery.Append(" AND " & DataBase.GetConcatenatedValues("D.IUSNID,D.Source_Nid", m_userSelection.ServerType) & " NOT IN (" & ToQuotedList(m_userSelection.SourceDeleted) & ")")
            End If
        End If


        'Selected Excluded Subgroups
        If (m_userSelection.SubgroupDeleted.Length > 0) Then
            If (m_userSelection.FilterBySubgroup = True) Then
                dquery.Append(" AND IUS.Subgroup_Val_NId NOT IN (" & ToNIdList(m_userSelection.SubgroupDeleted) & ")")
            Else
                dquery.Append(" AND " & DataBase.GetConcatenatedValues("IUS.Indicator_NId,IUS.Subgroup_Val_NId", m_userSelection.ServerType) & " NOT IN (" & ToQuotedList(m_userSelection.SubgroupDeleted) & ")")

            End If
        End If

        'Selected Excluded Units
        If (m_userSelection.UnitDeleted.Length > 0) Then
            If (m_userSelection.FilterByUnit = True) Then
                dquery.Append(" AND IUS.Unit_NId NOT IN (" & m_userSelection.UnitDeleted & ")")
            Else
                dquery.Append(" AND " & DataBase.GetConcatenatedValues("IUS.Indicator_NId,IUS.Unit_NId", m_userSelection.ServerType) & " NOT IN (" & m_userSelection.UnitDeleted & ")")
            End If
        End If

        If m_NumericDataOnly = True Then
            dquery.Append(" AND " & DataBase.GetNumericValues("D.Data_Value", m_userSelection.ServerType))
        End If

        ' There is no Try block here, so database errors reach the caller with their original
        ' type.
        Return ExtractDataView(dquery.ToString)
    End Function

#End Region


#End Region
End Class
