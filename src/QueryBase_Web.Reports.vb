Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Text

Imports DI5_DB

Partial Public Class QueryBase_Web
    Implements IDisposable

    ''' <summary>
    ''' Returns the distinct Indicator, Unit and Subgroup GIds of the IUS combinations in the
    ''' current selection. Table names follow the pattern used throughout this class: DataPrefix,
    ''' then the base name, then DefaultLanguage for the language-specific tables (Indicator, Unit,
    ''' Subgroup_Vals). Indicator_Unit_Subgroup takes only the prefix.
    ''' </summary>
    Public Function Report_GetIUSGIds() As DataView
        Dim sSql As String
        sSql = "SELECT DISTINCT I.Indicator_Gid,U.Unit_Gid,S.Subgroup_Val_Gid FROM " & _
            m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage _
            & " I, " & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U, " & _
            m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S, " & _
            m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS WHERE " & _
            "IUS.Indicator_Nid=I.Indicator_Nid AND IUS.Unit_Nid=U.Unit_NId AND " & _
            "IUS.Subgroup_Val_NId=S.Subgroup_Val_NId AND "
        ' ShowIUS tells how m_userSelection.Indicators is read. When true it holds IUSNIds. When
        ' false it holds Indicator_NIds, and every IUS row of each chosen indicator is returned.
        If (m_userSelection.ShowIUS = True) Then
            sSql = sSql & "IUS.IUSNId in (" & m_userSelection.Indicators & ") "
        Else
            sSql = sSql & "I.Indicator_NId in (" & m_userSelection.Indicators & ")"
        End If
        Return ExtractDataView(sSql)
    End Function

    ' This function will return IUSNIDs,IndicatorGID,UnitGid,SubgroupGID
    Public Function Report_GetIUSGIds(ByVal p_IUSNIDs As String)
        ' Uses the same joins as the parameterless overload, but adds IUSNId to the output and
        ' filters by the ids passed in rather than by the user selection.
        Dim sSql As String

        sSql = "SELECT DISTINCT IUS.IUSNId, I.Indicator_GId,U.Unit_GId,S.Subgroup_Val_GId FROM " & _
            m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage _
            & " I, " & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U, " & _
            m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S, " & _
            m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS WHERE " & _
            "IUS.Indicator_NId=I.Indicator_NId AND IUS.Unit_NId=U.Unit_NId AND " & _
            "IUS.Subgroup_Val_NId=S.Subgroup_Val_NId AND "
        ' NIdList parses every comma-separated id as a whole number and rejoins them. If any part
        ' is not numeric, it throws ArgumentException before the query runs.
        sSql = sSql & "IUS.IUSNId IN (" & NIdList(p_IUSNIDs) & ") "

        ' Returns the reader from ExecuteReader instead of a DataView, so the caller iterates it
        ' and closes it.
        Return m_ActiveConnection.ExecuteReader(sSql, CommandBehavior.Default)
    End Function

    ' This function will return dataset of IUSNID,Indicator_NId,Indicator_GId,Indicator_Name
    Public Function Report_GetIUSNids(ByVal p_Gids As String) As DataView
        Dim sSql As String

        ' Matches each IUS row by a composite key of its three GIds joined with '_{#}_'. The
        ' caller passes the keys already quoted and separated by "{[#]}", which Replace turns into
        ' commas. For example, "'A_{#}_B_{#}_C'{[#]}'D_{#}_E_{#}_F'" becomes the IN list
        ' 'A_{#}_B_{#}_C','D_{#}_E_{#}_F'.
        sSql = "SELECT DISTINCT IUS.IUSNID,I.Indicator_Nid,I.Indicator_GId,I.Indicator_Name FROM " & _
            m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage _
            & " I, " & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U, " & _
            m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S, " & _
            m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS WHERE " & _
            "IUS.Indicator_Nid=I.Indicator_Nid AND IUS.Unit_Nid=U.Unit_NId AND " & _
            "IUS.Subgroup_Val_NId=S.Subgroup_Val_NId AND I.Indicator_GId + '_{#}_' + U.Unit_GId + '_{#}_' + S.Subgroup_Val_GId IN (" & _
            Replace(p_Gids, "{[#]}", ",") & ")"
        Return ExtractDataView(sSql)
    End Function

    ' This function will return dataset of IndicatorName,UnitName,Subgroupvals
    Public Function Report_GetIUS(ByVal p_GIds As String) As DataView
        Dim sSql As String

        ' Uses the same composite-key lookup as Report_GetIUSNids, but the separator inside each
        ' key is '{#}' without underscores. Keys built for one of the two methods therefore do not
        ' match in the other. The result is the readable names rather than ids.
        sSql = "SELECT DISTINCT I.Indicator_Name,U.Unit_Name,S.Subgroup_Val FROM " & _
            m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage _
            & " I, " & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U, " & _
            m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S, " & _
            m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS WHERE " & _
            "IUS.Indicator_Nid=I.Indicator_Nid AND IUS.Unit_Nid=U.Unit_NId AND " & _
            "IUS.Subgroup_Val_NId=S.Subgroup_Val_NId AND I.Indicator_GId + '{#}' + U.Unit_GId + '{#}' + S.Subgroup_Val_GId IN (" & _
            Replace(p_GIds, "{[#]}", ",") & ")"
        Return ExtractDataView(sSql)
    End Function

    ' Queries to fetch Indicators,Units,Subgroups from IUS .

    Public Function Report_GetGIDs_Old(ByVal p_NIds As String(,)) As DataView
        ' p_NIds is a two-row array: row 0 holds field names and row 1 the matching
        ' comma-separated id lists. Column 0 carries IUSNIds, column 2 classification NIds, and
        ' each column from 3 onward one subgroup dimension; column 1 is not read here. Every query
        ' yields NID, GID and Field_Name columns, and its rows are merged into the DataSet holding
        ' the first result.
        Dim dsXML As New DataSet
        Dim sFieldName As String
        Dim sSql As New StringBuilder
        Dim sIUSNIDs As String
        Dim sICNIDs As String

        sIUSNIDs = p_NIds(1, 0)
        sICNIDs = p_NIds(1, 2)

        sSql.Append("SELECT ")
        ' TypeCastToString turns each numeric id into text for the configured server type so the
        ' three can be concatenated. An IUS row with Indicator 3, Unit 7 and Subgroup 12 yields
        ' NID "3{#}7{#}12", and GID is built the same way from the GIds.
        sSql.Append(DI5_DB.DataBase.TypeCastToString("I.Indicator_NId", m_userSelection.ServerType) & " + '{#}' + " & DI5_DB.DataBase.TypeCastToString("U.Unit_NId", m_userSelection.ServerType) & " + '{#}' + " & DI5_DB.DataBase.TypeCastToString("S.Subgroup_Val_NId", m_userSelection.ServerType) & " AS NID, ")
        sSql.Append(DI5_DB.DataBase.TypeCastToString("I.Indicator_GId", m_userSelection.ServerType) & " + '{#}' + " & DI5_DB.DataBase.TypeCastToString("U.Unit_GId", m_userSelection.ServerType) & " + '{#}' + " & DI5_DB.DataBase.TypeCastToString("S.Subgroup_Val_GId", m_userSelection.ServerType) & " AS GID, ")
        sSql.Append("'IUS' As Field_Name  ")
        sSql.Append(" FROM ")
        sSql.Append(m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS, ")
        sSql.Append(m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I, ")
        sSql.Append(m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U, ")
        sSql.Append(m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S")
        sSql.Append(" WHERE ")
        sSql.Append("IUS.Indicator_Nid = I.Indicator_NId AND ")
        sSql.Append("IUS.Unit_Nid = U.Unit_NId AND ")
        sSql.Append("IUS.Subgroup_Val_Nid = S.Subgroup_Val_NId AND ")
        sSql.Append("IUS.IUSNId IN (" & sIUSNIDs & ")")
        ' The first result table is added to dsXML so that later results can be merged into the
        ' same DataSet through dtXML.DataSet.
        Dim dtXML As DataTable = m_ActiveConnection.ExtractDataView(sSql.ToString).Table()
        dsXML.Tables.Add(dtXML)

        ' The classification query runs only when column 2 of row 1 holds ids.
        If sICNIDs.Length > 0 Then
            With sSql
                ' The same StringBuilder is emptied with Remove and reused for each follow-up
                ' query.
                .Remove(0, sSql.Length)
                .Append("SELECT ")
                .Append(DI5_DB.DataBase.TypeCastToString("IC.IC_NId", m_userSelection.ServerType) & " AS NID, ")
                .Append("IC.IC_GId AS GID, ")
                .Append("'IC' As Field_Name")
                .Append(" FROM ")
                .Append(m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC ")
                .Append(" WHERE ")
                .Append("IC.IC_NId IN (" & sICNIDs & ")")

            End With
            dtXML.DataSet.Merge(m_ActiveConnection.ExtractDataView(sSql.ToString).Table)
        End If

        Dim i As Integer
        ' Subgroup dimension columns run from index 3 to the array's last column. A column with an
        ' empty id list is skipped.
        For i = 3 To p_NIds.GetUpperBound(1)
            If p_NIds(1, i).Length > 0 Then
                sFieldName = p_NIds(0, i)
                With sSql
                    .Remove(0, sSql.Length)
                    .Append("SELECT ")
                    .Append(DI5_DB.DataBase.TypeCastToString("S.Subgroup_NId", m_userSelection.ServerType) & " AS NID, ")
                    .Append("S.Subgroup_GId AS GID, ")
                    ' The field name loses its "subgroup_val_" prefix, so "subgroup_val_age" is
                    ' tagged "age" in Field_Name. Replace here compares case-sensitively, so only
                    ' that exact lowercase prefix is removed.
                    .Append("'" & Replace(sFieldName, "subgroup_val_", "") & "' As Field_Name")
                    .Append(" FROM ")
                    .Append(m_userSelection.DataPrefix & "subgroup" & m_userSelection.DefaultLanguage & " S ")
                    .Append(" WHERE ")
                    .Append("S.Subgroup_NId IN (" & p_NIds(1, i) & ")")
                End With
                dtXML.DataSet.Merge(m_ActiveConnection.ExtractDataView(sSql.ToString).Table)
            End If
        Next

        ' The returned view is dtXML's default view over the rows it holds after the merges.
        Return dtXML.DefaultView

    End Function

    ''' <summary>
    ''' Lists each distinct IUS that has at least one Data row passing every user-selection filter,
    ''' with the names and Global flags of indicator, unit and subgroup. Data is inner-joined to
    ''' Area, TimePeriod, IUS and, through Source_Nid, to Indicator_Classifications. A data row
    ''' without a match in any of those tables is therefore left out.
    ''' </summary>
    Public Function GetDistinctIUS() As DataView
        Dim oDataView As DataView
        Dim sSQL As New Text.StringBuilder
        sSQL.Append("SELECT DISTINCT D.IUSNID," & _
                    "I.Indicator_Name,I.Indicator_Global," & _
                    "U.Unit_Name,U.Unit_Global,S.Subgroup_Val,S.Subgroup_Val_Global ")
        sSQL.Append("FROM " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S," & m_userSelection.DataPrefix & "Unit")
        sSQL.Append(m_userSelection.DefaultLanguage & " U," & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS,")
        sSQL.Append(m_userSelection.DataPrefix & "TimePeriod T," & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A,")
        sSQL.Append(m_userSelection.DataPrefix & "Data D ," & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC ")
        sSQL.Append(" WHERE A.Area_NId = D.Area_NId AND T.TimePeriod_NId = D.TimePeriod_NId AND ")
        sSQL.Append("IUS.IUSNId = D.IUSNID And I.Indicator_NId = IUS.Indicator_NId And U.Unit_NId = IUS.Unit_NId ")
        sSQL.Append("AND S.Subgroup_Val_NId = IUS.Subgroup_Val_NId AND D.Source_Nid=IC.IC_Nid ")
        ' Each filter below is appended only when its list is non-empty. An empty list means no
        ' restriction on that dimension, not an empty result.
        If m_userSelection.Indicators.Length > 0 Then
            If m_userSelection.ShowIUS = False Then
                sSQL.Append(" AND IUS.Indicator_Nid in (" & m_userSelection.Indicators & ") ")
            Else
                sSQL.Append(" AND D.IUSNID in (" & m_userSelection.Indicators & ")")
            End If
        End If
        If m_userSelection.Areas.Length > 0 Then
            sSQL.Append(" AND D.Area_NId in (" & m_userSelection.Areas & ")")
        End If
        If m_userSelection.Time.Length > 0 Then
            sSQL.Append(" AND D.Timeperiod_NId in (" & m_userSelection.Time & ")")
        End If
        If m_userSelection.NormalDeleted.Length > 0 Then
            sSQL.Append(" AND D.Data_Nid NOT IN (" & m_userSelection.NormalDeleted & ")")
        End If
        If m_userSelection.SourceDeleted.Length > 0 Then
            ' FilterBySource chooses how SourceDeleted is read. When true it is a plain list of
            ' source NIds. Otherwise it holds IUSNID-and-source pairs, compared against
            ' GetConcatenatedValues of the two columns, with the list passed through ToQuotedList.
            If m_userSelection.FilterBySource = True Then
                sSQL.Append(" AND D.Source_Nid NOT IN (" & ToNumericList(m_userSelection.SourceDeleted) & ")")
            Else
                sSQL.Append(" AND " & DataBase.GetConcatenatedValues("D.IUSNID,D.Source_Nid", m_userSelection.ServerType) & " NOT IN (" & ToQuotedList(m_userSelection.SourceDeleted) & ")")
            End If
        End If
        If m_userSelection.SubgroupDeleted.Length > 0 Then
            ' Subgroup and unit exclusions follow the same pattern: a plain NId list when the
            ' FilterBy flag is true, otherwise indicator-and-item pairs compared as concatenated
            ' values.
            If m_userSelection.FilterBySubgroup = True Then
                sSQL.Append(" AND IUS.Subgroup_Val_NId NOT IN (" & ToNumericList(m_userSelection.SubgroupDeleted) & ")")
            Else
                sSQL.Append(" AND " & DataBase.GetConcatenatedValues("IUS.Indicator_NId,IUS.Subgroup_Val_NId", m_userSelection.ServerType) & " NOT IN (" & ToQuotedList(m_userSelection.SubgroupDeleted) & ")")
            End If
        End If
        If m_userSelection.UnitDeleted.Length > 0 Then
            If m_userSelection.FilterByUnit = True Then
                ' UnitDeleted is inserted without ToNumericList or ToQuotedList, unlike the source
                ' and subgroup lists. It must therefore already be in its final SQL form for both
                ' branches.
                sSQL.Append(" AND IUS.Unit_NId NOT IN (" & m_userSelection.UnitDeleted & ")")
            Else
                sSQL.Append(" AND " & DataBase.GetConcatenatedValues("IUS.Indicator_NId,IUS.Unit_NId", m_userSelection.ServerType) & " NOT IN (" & m_userSelection.UnitDeleted & ")")
            End If
        End If
        ' When m_NumericDataOnly is set, a server-specific condition from GetNumericValues on
        ' D.Data_Value is added.
        If m_NumericDataOnly Then
            '### Changes to make it vendor specific
            sSQL.Append(" AND " & DI5_DB.DataBase.GetNumericValues("D.Data_Value", m_userSelection.ServerType))
        End If
        ' ExtractDataView returns a view over a copy of the first result table.
        oDataView = ExtractDataView(sSQL.ToString)
        sSQL = Nothing
        Return oDataView
    End Function

    ''' <summary>
    ''' Runs in two modes over one join. With bGIds true, it returns the three GIds for every IUS in
    ''' the user's indicator selection. With bGIds false, it ignores the selection and returns the
    ''' IUSNId of the one combination named by sIndGId, sUnitGId and sSubGId.
    ''' </summary>
    Public Function GetIUSGIDS(Optional ByVal bGIds As Boolean = True, Optional ByVal sIndGId As String = "", Optional ByVal sUnitGId As String = "", Optional ByVal sSubGId As String = "") As DataView
        Dim sSql As String = ""
        If bGIds Then
            sSql = "SELECT " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & ".Indicator_GId, " & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & ".Unit_GId, " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & ".Subgroup_Val_GId "
        Else
            sSql = "SELECT " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup.IUSNId "
        End If
        ' The joins are nested in parentheses and use full prefixed table names instead of
        ' aliases. Any qualified column reference added to the WHERE clauses has to repeat those
        ' full names.
        sSql = sSql & " FROM " & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " INNER JOIN (" & _
                        m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & _
                        " INNER JOIN (" & m_userSelection.DataPrefix & "Indicator" & _
                        m_userSelection.DefaultLanguage & " INNER JOIN " & m_userSelection.DataPrefix & _
                        "Indicator_Unit_Subgroup ON " & m_userSelection.DataPrefix & "Indicator" & _
                        m_userSelection.DefaultLanguage & ".Indicator_NId=" & m_userSelection.DataPrefix & _
                        "Indicator_Unit_Subgroup.Indicator_NId) ON " & m_userSelection.DataPrefix & _
                        "Subgroup_Vals" & m_userSelection.DefaultLanguage & ".Subgroup_Val_NId=" & m_userSelection.DataPrefix & _
                        "Indicator_Unit_Subgroup.Subgroup_Val_NId) ON " & m_userSelection.DataPrefix & _
                        "Unit" & m_userSelection.DefaultLanguage & ".Unit_NId=" & m_userSelection.DataPrefix & _
                        "Indicator_Unit_Subgroup.Unit_NId "
        If bGIds Then
            If m_userSelection.ShowIUS Then
                sSql = sSql & " WHERE " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup.IUSNId In (" & m_userSelection.Indicators & ")"
            Else
                sSql = sSql & " WHERE " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup.Indicator_NId In (" & m_userSelection.Indicators & ")"
            End If
        Else
            ' Each GId has its single quotes doubled so a value containing ' stays one string
            ' literal. All three GIds must match on the same row.
            sSql = sSql & " WHERE Indicator_GId='" & Replace(sIndGId, "'", "''") & "' And Unit_GId='" & Replace(sUnitGId, "'", "''") & "' And Subgroup_Val_GId='" & Replace(sSubGId, "'", "''") & "'"
        End If
        Return ExtractDataView(sSql)
    End Function

    ''' <summary>
    ''' Lists the distinct indicators that have data under the current selection, using the same
    ''' joins and filters as GetDistinctIUS. A change to the filter rules in one of the two methods
    ''' has to be repeated in the other to keep their lists consistent.
    ''' </summary>
    Public Function GetDistinctIndicators() As DataView
        Dim sbSQL As New Text.StringBuilder ' Create Stringbuilder to improve performance of query instead of string.concat

        sbSQL.Append("SELECT DISTINCT I.Indicator_NId,I.Indicator_Name,I.Indicator_Global ")

        sbSQL.Append("FROM " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S," & _
                     m_userSelection.DataPrefix & "Unit")
        sbSQL.Append(m_userSelection.DefaultLanguage & " U," & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & _
                      m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS,")
        sbSQL.Append(m_userSelection.DataPrefix & "TimePeriod T," & m_userSelection.DataPrefix & "Area")
        sbSQL.Append(m_userSelection.DefaultLanguage & " A," & m_userSelection.DataPrefix & "Data D ," & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC ")
        sbSQL.Append(" WHERE A.Area_NId = D.Area_NId AND T.TimePeriod_NId = D.TimePeriod_NId AND ")
        sbSQL.Append("IUS.IUSNId = D.IUSNID And I.Indicator_NId = IUS.Indicator_NId And U.Unit_NId = IUS.Unit_NId ")
        sbSQL.Append("AND S.Subgroup_Val_NId = IUS.Subgroup_Val_NId AND D.Source_Nid=IC.IC_Nid ")

        If m_userSelection.Indicators.Length > 0 Then
            If m_userSelection.ShowIUS = False Then

                sbSQL.Append(" AND IUS.Indicator_Nid in (" & m_userSelection.Indicators & ") ")
            Else
                sbSQL.Append(" AND D.IUSNID in (" & m_userSelection.Indicators & ")")
            End If
        End If
        If m_userSelection.Areas.Length > 0 Then
            sbSQL.Append(" AND D.Area_NId in (" & m_userSelection.Areas & ")")
        End If
        If m_userSelection.Time.Length > 0 Then
            sbSQL.Append(" AND D.Timeperiod_NId in (" & m_userSelection.Time & ")")
        End If
        If m_userSelection.NormalDeleted.Length > 0 Then
            sbSQL.Append(" AND D.Data_Nid NOT IN (" & m_userSelection.NormalDeleted & ")")
        End If
        ' As in GetDistinctIUS, FilterBySource picks between plain source NIds and quoted
        ' IUSNID-source pairs.
        If m_userSelection.SourceDeleted.Length > 0 Then
            If m_userSelection.FilterBySource = True Then
                sbSQL.Append(" AND D.Source_Nid NOT IN (" & ToNumericList(m_userSelection.SourceDeleted) & ")")
            Else
                sbSQL.Append(" AND " & DataBase.GetConcatenatedValues("D.IUSNID,D.Source_Nid", m_userSelection.ServerType) & " NOT IN (" & ToQuotedList(m_userSelection.SourceDeleted) & ")")
            End If
        End If
        If m_userSelection.SubgroupDeleted.Length > 0 Then
            If m_userSelection.FilterBySubgroup = True Then
                sbSQL.Append(" AND IUS.Subgroup_Val_NId NOT IN (" & ToNumericList(m_userSelection.SubgroupDeleted) & ")")
            Else
                sbSQL.Append(" AND " & DataBase.GetConcatenatedValues("IUS.Indicator_NId,IUS.Subgroup_Val_NId", m_userSelection.ServerType) & " NOT IN (" & ToQuotedList(m_userSelection.SubgroupDeleted) & ")")
            End If
        End If
        If m_userSelection.UnitDeleted.Length > 0 Then
            If m_userSelection.FilterByUnit = True Then
                sbSQL.Append(" AND IUS.Unit_NId NOT IN (" & m_userSelection.UnitDeleted & ")")
            Else
                sbSQL.Append(" AND " & DataBase.GetConcatenatedValues("IUS.Indicator_NId,IUS.Unit_NId", m_userSelection.ServerType) & " NOT IN (" & m_userSelection.UnitDeleted & ")")
            End If
        End If
        If m_NumericDataOnly Then
            sbSQL.Append(" AND " & DI5_DB.DataBase.GetNumericValues("D.Data_Value", m_userSelection.ServerType))
        End If

        Return ExtractDataView(sbSQL.ToString)

    End Function

    ''' <summary>
    ''' Returns metadata text for one element, chosen by ElementType. "I" gives indicator info, "A"
    ''' area map layer metadata, "S" the info of a classification of type 'SR', and "IC" the info
    ''' and name of any classification.
    ''' </summary>
    Public Function GetMetadataInfo(ByVal ElementType As String, ByVal ElementNId As String) As DataView

        Dim SQL As String

        Select Case ElementType
            Case "I"
                ' With ShowIUS the id is an IUSNId, so the indicator is reached through
                ' Indicator_Unit_Subgroup.
                If m_userSelection.ShowIUS Then
                    SQL = "SELECT I.Indicator_Info "
                    SQL = SQL & " FROM " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I, "
                    SQL = SQL & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS "
                    ' ElementNId goes through NIdList, which throws ArgumentException on any
                    ' non-numeric part before the query runs.
                    SQL = SQL & " WHERE  I.Indicator_NId = IUS.Indicator_NId AND IUS.IUSNId=" & NIdList(ElementNId)

                Else
                    SQL = "SELECT I.Indicator_Info "
                    SQL = SQL & " FROM " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I "
                    SQL = SQL & " WHERE  I.Indicator_NId=" & NIdList(ElementNId)
                End If
            Case "A"
                SQL = "SELECT AMM.Metadata_Text "
                SQL = SQL & " FROM " & m_userSelection.DataPrefix & "Area_Map_Metadata" & m_userSelection.DefaultLanguage & " AMM, "
                SQL = SQL & m_userSelection.DataPrefix & "Area_Map AM "
                ' Area metadata is stored per map layer. The area's Area_Map rows supply the
                ' Layer_NId used to reach Area_Map_Metadata, so an area in several layers yields
                ' several rows.
                SQL = SQL & " WHERE AMM.Layer_NId = AM.Layer_NId AND AM.Area_NId = " & NIdList(ElementNId)
            Case "S" 'Source Metadata 
                SQL = "SELECT IC.IC_Info "
                SQL = SQL & " FROM " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC "
                SQL = SQL & " WHERE IC.IC_TYPE='SR' AND IC.IC_NId=" & NIdList(ElementNId)
            Case "IC"
                SQL = "SELECT IC.IC_Info,IC.IC_Name "
                SQL = SQL & " FROM " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC "
                SQL = SQL & " WHERE IC.IC_NId=" & NIdList(ElementNId)

        End Select

        Return ExtractDataView(SQL)
    End Function

    ''' <summary>
    ''' Returns the XSLT rows linked to an element through Element_XSLT, where ElementType must
    ''' equal Element_Type.
    ''' </summary>
    Public Function GetXSLT(ByVal ElementType As String, ByVal ElementNId As String, Optional ByVal IUSNId As Boolean = False) As DataView

        Dim SQL As String
        If IUSNId Then 'for Indicator_Unit_Subgroup we need to check XSLT associated with the parent indicator
            SQL = "SELECT X.XSLT_NId, X.XSLT_Text, X.XSLT_File  "
            SQL = SQL & "FROM " & m_userSelection.DataPrefix & "Element_XSLT EX, "
            SQL = SQL & m_userSelection.DataPrefix & "XSLT X, "
            SQL = SQL & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS, "
            SQL = SQL & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I "
            ' EX.Element_NId is compared with the indicator of the given IUSNId, so every IUS of
            ' one indicator gets that indicator's XSLTs.
            SQL = SQL & " WHERE EX.XSLT_NId = X.XSLT_NId AND " & " EX.Element_NId = I.Indicator_NId AND I.Indicator_NId = IUS.Indicator_NId AND IUS.IUSNId = " & NIdList(ElementNId) & _
                        " AND EX.Element_Type='" & Replace(ElementType, "'", "''") & "'"
        Else
            SQL = "SELECT X.XSLT_NId, X.XSLT_Text, X.XSLT_File  "
            SQL = SQL & "FROM " & m_userSelection.DataPrefix & "Element_XSLT EX, "
            SQL = SQL & m_userSelection.DataPrefix & "XSLT X"
            ' ElementType has its quotes doubled, and the id is parsed by NIdList.
            SQL = SQL & " WHERE EX.XSLT_NId = X.XSLT_NId AND " & " EX.Element_NId=" & NIdList(ElementNId) & " AND EX.Element_Type='" & Replace(ElementType, "'", "''") & "'"

        End If
        Return ExtractDataView(SQL)
    End Function

End Class
