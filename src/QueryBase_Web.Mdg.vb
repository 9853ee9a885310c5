Partial Public Class QueryBase_Web
    Implements IDisposable

#Region "Variables"

#End Region

#Region "Properties"
#End Region

    ''' <summary>
    ''' Function to get the indidcator according to their Gid.
    ''' </summary>
    ''' <returns>Dataview containing the details of the Indicator, Unit, Subgroup </returns>    
    ''' <remarks></remarks>
    Function MDG_IndicatorGid(Optional ByVal p_Gid As String = "", Optional ByVal sItmSortOrder As String = "") As System.Data.DataView
        ' Lists every indicator-unit-subgroup combination with its names, global columns, GIds and
        ' NIds. Both parameters default to empty, and an empty parameter adds no clause.
        Dim sqlquery As String = ""

        ' Table names are DataPrefix plus the base name plus DefaultLanguage. For example, prefix
        ' "UT_" and language "_en" give "UT_Indicator_en". The Indicator_Unit_Subgroup link table
        ' takes no language suffix. The WHERE clause joins IUS to its three parent tables by NId,
        ' so a combination comes back only if its indicator, unit and subgroup rows all exist.
        sqlquery = "SELECT IUS.IUSNId, I.Indicator_Name, I.Indicator_NID, " & _
            " I.Indicator_Global, U.Unit_Name, U.Unit_Global, SG.Subgroup_Val, " & _
            " SG.Subgroup_Val_Global "
        sqlquery = sqlquery & ", I.Indicator_GId,U.Unit_GId,SG.Subgroup_Val_GId"
        sqlquery = sqlquery & " , U.Unit_NId, SG.Subgroup_Val_NId "
        sqlquery = sqlquery & " FROM " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I, " & _
            m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U, " & _
            m_userSelection.DataPrefix & "Subgroup_vals" & m_userSelection.DefaultLanguage & " SG, " & _
            m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS" & _
            " WHERE IUS.Indicator_NId=I.Indicator_NId " & _
            " And IUS.Unit_NID=U.UNit_NId AND IUS.Subgroup_Val_Nid=SG.Subgroup_Val_Nid "

        If p_Gid.Length > 0 Then
            ' Single quotes in the GId are doubled so the value stays inside the literal; for
            ' example, ab'c becomes 'ab''c'.
            sqlquery = sqlquery & " AND I.Indicator_Gid ='" & Replace(p_Gid, "'", "''") & "'"
        End If
        If sItmSortOrder.Length > 0 Then
            ' sItmSortOrder is appended exactly as given, so it must be a column list valid for
            ' this query's aliases, such as "I.Indicator_Name, U.Unit_Name".
            sqlquery = sqlquery & " Order By " & sItmSortOrder
        End If

        ' Replaces the shared m_ActiveConnection with a new DI5_DB.DataBase built from the server
        ' type, database name, password, source and user name held in m_userSelection. Every later
        ' method on this instance then runs on the new connection. The existing connection must
        ' not be Nothing, or Dispose raises a NullReferenceException.
        m_ActiveConnection.Dispose()
        m_ActiveConnection = Nothing
        Dim ServerType As DI5_DB.DBServerType
        ServerType = m_userSelection.ServerType
        m_ActiveConnection = New DI5_DB.DataBase(ServerType, m_userSelection.DbName, m_userSelection.Password, m_userSelection.DBSource, m_userSelection.UserName)

        Return m_ActiveConnection.ExtractDataView(sqlquery)

    End Function

    ''' <summary>
    ''' Returns one row per indicator from the language table. p_GIDs is placed inside IN (...)
    ''' untouched, so the caller must supply quoted, comma-separated literals such as 'G1','G2'. An
    ''' empty value returns all indicators. This method runs through ExtractDataView on the current
    ''' connection instead of reconnecting.
    ''' </summary>
    Function MDG_Indicator_GetByGid(Optional ByVal p_GIDs As String = "") As DataView

        Dim l_sql As String = "SELECT DISTINCT I.Indicator_NId, " & _
           "I.Indicator_Name, I.Indicator_Global " & _
           ", I.Indicator_GId"
        l_sql = l_sql & " FROM " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I "

        If p_GIDs.Length > 0 Then
            l_sql = l_sql & " WHERE I.Indicator_GId in (" & p_GIDs & ")"
        End If
        l_sql = l_sql & " ORDER BY I.Indicator_Name"

        Return ExtractDataView(l_sql)
    End Function
    ''' <summary>
    ''' Lists names, NIds and GIds for the combinations in the saved selection. ShowIUS tells how
    ''' m_userSelection.Indicators is read. When True, the ids are IUSNIds and rows are sorted by
    ''' indicator, unit and subgroup. When False, the ids are indicator NIds, so every combination
    ''' of those indicators comes back, sorted by indicator name only.
    ''' </summary>
    Function MDG_Report_GetIUSGIds() As DataView
        ' The statement ends in "AND ", and one of the two branches below always completes it.
        ' Indicators must hold at least one id for the IN list to form a valid clause.
        Dim l_sql As String = "SELECT DISTINCT I.Indicator_Gid,U.Unit_Gid,S.Subgroup_Val_Gid," & _
                                          "I.Indicator_Name,I.Indicator_Nid ,U.Unit_Name,U.Unit_Nid," & _
                                          "S.Subgroup_Val, S.Subgroup_Val_Nid  FROM " & _
                                           m_userSelection.DataPrefix + "Indicator" & m_userSelection.DefaultLanguage & " I, " & _
                                           m_userSelection.DataPrefix + "Unit" & m_userSelection.DefaultLanguage & " U, " & _
                                           m_userSelection.DataPrefix + "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S, " & _
                                           m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS" & _
                                            " WHERE IUS.Indicator_Nid=I.Indicator_Nid AND IUS.Unit_Nid=U.Unit_NId" & _
                                            " AND IUS.Subgroup_Val_NId=S.Subgroup_Val_NId AND "

        If m_userSelection.ShowIUS = True Then
            l_sql = l_sql & "IUS.IUSNId in (" & m_userSelection.Indicators & ") "
            l_sql = l_sql + " ORDER BY I.Indicator_Name,U.Unit_Name,S.Subgroup_Val "
        Else
            l_sql = l_sql & "I.Indicator_NId in (" & m_userSelection.Indicators & ")"
            l_sql = l_sql + " ORDER BY I.Indicator_Name"
        End If

        ' Uses m_ActiveConnection as it stands, without the reconnect that MDG_IndicatorGid
        ' performs.
        Return m_ActiveConnection.ExtractDataView(l_sql)
    End Function


    ''' <summary>
    ''' Function to get the Indicator, Unit, Subgroup according to their Gid.
    ''' </summary>
    ''' <returns>Dataview containing the details of the Indicator, Unit, Subgroup </returns>    
    ''' <remarks></remarks>
    Function MDG_Get_IUS_GIds(Optional ByVal sGID As String = "", _
                     Optional ByVal sUnitGID As String = "", _
                     Optional ByVal sSubgroupGID As String = "", _
                     Optional ByVal sItmSortOrder As String = "") As System.Data.DataView
        ' Uses the same columns and joins as MDG_IndicatorGid, but the filter can also pin the
        ' unit and subgroup GIds.
        Dim sqlquery As String = ""

        sqlquery = "SELECT IUS.IUSNId, I.Indicator_Name, I.Indicator_NID, " & _
            " I.Indicator_Global, U.Unit_Name, U.Unit_Global, SG.Subgroup_Val, " & _
            " SG.Subgroup_Val_Global "
        sqlquery = sqlquery & ", I.Indicator_GId,U.Unit_GId,SG.Subgroup_Val_GId"
        sqlquery = sqlquery & " , U.Unit_NId, SG.Subgroup_Val_NId "
        sqlquery = sqlquery & " FROM " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I, " & _
            m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U, " & _
            m_userSelection.DataPrefix & "Subgroup_vals" & m_userSelection.DefaultLanguage & " SG, " & _
            m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS" & _
            " WHERE IUS.Indicator_NId=I.Indicator_NId " & _
            " And IUS.Unit_NID=U.UNit_NId AND IUS.Subgroup_Val_Nid=SG.Subgroup_Val_Nid "
        ' Only two filter shapes are recognised: the indicator GId alone, or all three GIds
        ' together. Any other mix adds no filter and returns every combination; for example, an
        ' indicator and unit GId with an empty subgroup GId does this.
        If sGID.Length > 0 And sUnitGID.Length = 0 And sSubgroupGID.Length = 0 Then
            sqlquery = sqlquery & " AND I.Indicator_Gid ='" & Replace(sGID, "'", "''") & "'"
        ElseIf sGID.Length > 0 And sUnitGID.Length > 0 And sSubgroupGID.Length > 0 Then
            sqlquery = sqlquery & " AND I.Indicator_Gid ='" & Replace(sGID, "'", "''") & "' and U.Unit_GId='" & Replace(sUnitGID, "'", "''") & "' and SG.Subgroup_Val_GId='" & Replace(sSubgroupGID, "'", "''") & "'"
        End If
        If sItmSortOrder.Length > 0 Then
            sqlquery = sqlquery & " Order By " & sItmSortOrder
        End If

        ' Performs the same reconnect as MDG_IndicatorGid: the shared connection is rebuilt from
        ' m_userSelection before the query runs.
        m_ActiveConnection.Dispose()
        m_ActiveConnection = Nothing
        Dim ServerType As DI5_DB.DBServerType
        ServerType = m_userSelection.ServerType
        m_ActiveConnection = New DI5_DB.DataBase(ServerType, m_userSelection.DbName, m_userSelection.Password, m_userSelection.DBSource, m_userSelection.UserName)

        Return m_ActiveConnection.ExtractDataView(sqlquery)

    End Function

    ''' <summary>
    ''' Returns distinct time periods whose TimePeriod text lies between sTime1 and sTime2
    ''' inclusive, compared by the database as text. sOrderBy is appended verbatim after ORDER BY
    ''' TimePeriod and defaults to DESC, so the newest text value comes first.
    ''' </summary>
    Function Time_Between(ByVal sTime1 As String, ByVal sTime2 As String, Optional ByVal sOrderBy As String = "DESC") As DataView
        Return ExtractDataView("Select DISTINCT TimePeriod_NID,TimePeriod from " & m_userSelection.DataPrefix & "TimePeriod WHERE TimePeriod BETWEEN '" & Replace(sTime1, "'", "''") & "' AND '" & Replace(sTime2, "'", "''") & "' ORDER BY TimePeriod " & sOrderBy)
    End Function

    ''' <summary>
    ''' Works like MDG_Report_GetIUSGIds but selects only indicator columns. DISTINCT therefore
    ''' folds combinations that share an indicator into one row. For example, with ShowIUS True and
    ''' IUSNIds 5 and 6 both on indicator 2, a single row comes back.
    ''' </summary>
    Function MDG_Report_GetDistinctIndicatorWGid() As DataView
        Dim l_sql As String = String.Empty
        l_sql = "SELECT DISTINCT I.Indicator_Gid,I.Indicator_Name,I.Indicator_Nid FROM " & _
                                           m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I, " & _
                                           m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U, " & _
                                           m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S, " & _
                                           m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS" & _
                                            " WHERE IUS.Indicator_Nid=I.Indicator_Nid AND IUS.Unit_Nid=U.Unit_NId" & _
                                            " AND IUS.Subgroup_Val_NId=S.Subgroup_Val_NId AND "

        ' Follows the same rule as MDG_Report_GetIUSGIds: ShowIUS decides whether Indicators holds
        ' IUSNIds or indicator NIds. Indicators must not be empty, because the WHERE clause
        ' already ends in AND.
        If m_userSelection.ShowIUS = True Then
            l_sql += "IUS.IUSNId in (" & m_userSelection.Indicators & ") "
        Else
            l_sql += "I.Indicator_NId in (" & m_userSelection.Indicators & ")"
        End If
        l_sql += " ORDER BY I.Indicator_Name"
        Return ExtractDataView(l_sql)
    End Function

    ''' <summary>
    ''' Finds the data rows for one cell identified by text: the area, time period, source,
    ''' indicator, unit and subgroup names. It returns their NIds together with the area, indicator,
    ''' unit and subgroup GIds.
    ''' </summary>
    Function MDG_Report_GetNidsFromDataTable(ByVal areaName As String, ByVal timeperiod As String, _
                                             ByVal source As String, ByVal indicator As String, _
                                             ByVal unit As String, ByVal subgroupVal As String) As DataView
        Dim l_sql As String = String.Empty
        Dim l_Data As String = String.Empty
        Dim l_T_Time As String = String.Empty
        Dim l_t_Ind As String = String.Empty
        Dim l_t_Unit As String = String.Empty
        Dim l_t_Subgroup As String = String.Empty
        Dim l_t_Indicator_Classifications As String = String.Empty
        Dim l_t_Area As String = String.Empty
        Dim l_t_Indicator_Unit_Subgroup As String = String.Empty

        l_Data = String.Empty
        l_T_Time = String.Empty
        l_t_Ind = String.Empty
        l_t_Unit = String.Empty
        l_t_Subgroup = String.Empty
        l_t_Area = String.Empty
        l_t_Indicator_Unit_Subgroup = String.Empty
        l_t_Indicator_Classifications = String.Empty
        ' Language tables get DefaultLanguage appended. Data, Timeperiod and
        ' Indicator_Unit_Subgroup take only the prefix.
        l_Data = (m_userSelection.DataPrefix & "Data")
        l_T_Time = (m_userSelection.DataPrefix & "Timeperiod")
        l_t_Ind = (m_userSelection.DataPrefix & "indicator" & m_userSelection.DefaultLanguage)
        l_t_Unit = (m_userSelection.DataPrefix & "unit" & m_userSelection.DefaultLanguage)
        l_t_Subgroup = (m_userSelection.DataPrefix & "subgroup_vals" & m_userSelection.DefaultLanguage)
        l_t_Area = (m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage)
        l_t_Indicator_Unit_Subgroup = (m_userSelection.DataPrefix & "Indicator_Unit_Subgroup")
        l_t_Indicator_Classifications = (m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage)
        l_sql = "SELECT D.Area_nid, D.Timeperiod_Nid, D.Source_Nid,D.IUSNID,D.Data_Nid,A.Area_Gid,I.Indicator_Gid,U.Unit_Gid,SG.Subgroup_Val_Gid "
        ' Nested INNER JOINs link each Data row to its area, its time period and its IUS row with
        ' that row's indicator, unit and subgroup. The source is the Indicator_Classifications row
        ' whose IC_NId equals D.Source_NId. A data row missing any of these partners is dropped.
        l_sql = l_sql & " FROM " & l_T_Time & " AS T INNER JOIN (" & l_t_Unit & " AS U INNER JOIN (" & l_t_Subgroup & " AS SG INNER JOIN ((" & l_t_Ind & " AS I INNER JOIN " & l_t_Indicator_Unit_Subgroup & " AS IUS ON I.Indicator_NId = IUS.Indicator_NId) INNER JOIN (" & l_t_Indicator_Classifications & " AS IC INNER JOIN (" & l_t_Area & " AS A INNER JOIN " & l_Data & " AS D ON A.Area_NId = D.Area_NId) ON IC.IC_NId = D.Source_NId) ON IUS.IUSNId = D.IUSNId) ON SG.Subgroup_Val_NId = IUS.Subgroup_Val_NId) ON U.Unit_NId = IUS.Unit_NId) ON T.TimePeriod_NId = D.TimePeriod_NId "

        ' Every name must match exactly. Names pass through RemoveQuotes, while the time period
        ' has its single quotes doubled. If several data rows share the same six values, each of
        ' them is returned.
        l_sql += " where I.Indicator_Name='" & RemoveQuotes(indicator) & "' " & _
            " and " + "  U.Unit_Name='" & RemoveQuotes(unit) & "' " & _
            " and " + "  SG.Subgroup_Val='" & RemoveQuotes(subgroupVal) & "' " & _
            " and " + "  A.Area_Name='" & RemoveQuotes(areaName) & "' " & _
            " and " + "  T.Timeperiod='" & Replace(timeperiod, "'", "''") & "' " & _
            " and " + "  IC.IC_Name='" & RemoveQuotes(source) & "'  "

        Return ExtractDataView(l_sql)
    End Function

    ''' <summary>
    ''' Returns data values with their source, footnote, area, indicator, unit and subgroup for the
    ''' given areas. The result can be narrowed by time period NIds, IUSNIds and time period texts.
    ''' GetGids True adds the area, indicator, unit and subgroup GIds and Data_Nid to the columns;
    ''' the joins are the same in both branches.
    ''' </summary>
    Function MDG_GetDataForSelectedIUS(ByVal Area_Nids As String, _
                                Optional ByVal TimePeriod_Nids As String = "", _
                                Optional ByVal IUSNid As String = "", _
                                Optional ByVal GetGids As Boolean = False, _
                                Optional ByVal sTimeperiods As String = "") As DataView
        Dim sqlquery As String

        If GetGids = True Then
            ' Footnote and Indicator_Classifications_IUS are inner-joined. A data row is therefore
            ' returned only if its Footnote_Nid has a footnote row. It is returned once for each
            ' ICIUS row that links its IUS to its source, carrying that row's RecommendedSource.
            sqlquery = "SELECT D.IUSNID,IC.IC_Name,A.Area_NID,I.Indicator_NId,I.Indicator_Name,T.TimePeriod,D.Data_Value,ICIUS.RecommendedSource,A.Area_Id,A.Area_Name,U.Unit_Name,S.Subgroup_Val,D.Source_NId,A.Area_Gid,I.Indicator_Gid,U.Unit_Gid,S.Subgroup_Val_Gid,D.Data_Nid,F.Footnote,F.Footnote_nid  FROM " & _
                                m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S," & _
                                m_userSelection.DataPrefix & "Footnote" & m_userSelection.DefaultLanguage & " F," & _
                                m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," & _
                                m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & _
                                m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & _
                                m_userSelection.DataPrefix & "TimePeriod T," & _
                                m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A," & _
                                m_userSelection.DataPrefix & "Data D ," & _
                                m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC," & _
                                m_userSelection.DataPrefix & "Indicator_Classifications_IUS ICIUS  " & _
                                " WHERE A.Area_NId = D.Area_NId AND T.TimePeriod_NId = D.TimePeriod_NId " & _
                                " AND IUS.IUSNId = D.IUSNID And I.Indicator_NId = IUS.Indicator_NId" & _
                                " And U.Unit_NId = IUS.Unit_NId AND S.Subgroup_Val_NId = IUS.Subgroup_Val_NId" & _
                                " AND D.Source_Nid=IC.IC_Nid " & _
                                " AND ICIUS.IUSNid = IUS.IUSNid AND ICIUS.IC_NID=IC.IC_NID" & _
                                " AND D.Footnote_Nid=F.Footnote_Nid "
        Else
            sqlquery = "SELECT D.IUSNID,IC.IC_Name,A.Area_NID,I.Indicator_NId,I.Indicator_Name,T.TimePeriod,D.Data_Value,ICIUS.RecommendedSource,A.Area_Id,A.Area_Name,U.Unit_Name,S.Subgroup_Val,D.Source_NId,F.Footnote,F.Footnote_nid  FROM " & _
                                m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S," & _
                                m_userSelection.DataPrefix & "Footnote" & m_userSelection.DefaultLanguage & " F," & _
                                m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," & _
                                m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & _
                                m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & _
                                m_userSelection.DataPrefix & "TimePeriod T," & _
                                m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A," & _
                                m_userSelection.DataPrefix & "Data D ," & _
                                m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC," & _
                                m_userSelection.DataPrefix & "Indicator_Classifications_IUS ICIUS  " & _
                                " WHERE A.Area_NId = D.Area_NId AND T.TimePeriod_NId = D.TimePeriod_NId " & _
                                " AND IUS.IUSNId = D.IUSNID And I.Indicator_NId = IUS.Indicator_NId" & _
                                " And U.Unit_NId = IUS.Unit_NId AND S.Subgroup_Val_NId = IUS.Subgroup_Val_NId" & _
                                " AND D.Source_Nid=IC.IC_Nid " & _
                                " AND ICIUS.IUSNid = IUS.IUSNid AND ICIUS.IC_NID=IC.IC_NID" & _
                                " AND D.Footnote_Nid=F.Footnote_Nid "
        End If
        ' TrimEnd strips trailing commas from the id lists; for example, "3,7," becomes "3,7".
        ' Area_Nids must hold at least one id, since its clause is always added.
        sqlquery = sqlquery & " AND D.Area_NId in (" & Area_Nids.TrimEnd(",") & ")"

        If TimePeriod_Nids.Length > 0 Then
            sqlquery = sqlquery & " AND D.Timeperiod_NId in (" & TimePeriod_Nids.TrimEnd(",") & ")"
        End If
        If IUSNid.Length > 0 Then
            sqlquery = sqlquery & " AND D.IUSNid IN (" & IUSNid.TrimEnd(",") & ")"
        End If
        If sTimeperiods.Length > 0 Then
            ' sTimeperiods is neither trimmed nor quoted here, so the caller passes ready-made
            ' literals such as '2000','2005'.
            sqlquery = sqlquery & " AND T.Timeperiod in (" & sTimeperiods & ")"
        End If
        ' Rows are ordered with the oldest period text first, then by indicator NId and
        ' RecommendedSource.
        sqlquery = sqlquery & " Order by T.TimePeriod ASC,I.Indicator_NId asc,ICIUS.RecommendedSource "


        ' Reconnects from m_userSelection, as MDG_IndicatorGid does, so later calls share the new
        ' connection.
        m_ActiveConnection.Dispose()
        m_ActiveConnection = Nothing
        Dim ServerType As DI5_DB.DBServerType
        ServerType = m_userSelection.ServerType
        m_ActiveConnection = New DI5_DB.DataBase(ServerType, m_userSelection.DbName, m_userSelection.Password, m_userSelection.DBSource, m_userSelection.UserName)

        Return m_ActiveConnection.ExtractDataView(sqlquery)

    End Function

    ''' <summary>
    ''' Uses the same joins as the non-GId branch of MDG_GetDataForSelectedIUS with fewer columns,
    ''' but sorts by TimePeriod descending. For each indicator, the first row met therefore carries
    ''' the greatest time period text.
    ''' </summary>
    Function MDG_GetLatestAsPerYear(ByVal Area_Nids As String, _
                                 Optional ByVal TimePeriod_Nids As String = "", _
                                 Optional ByVal IUSNid As String = "") As DataView
        Dim sqlquery As String
        sqlquery = "SELECT I.Indicator_NId,I.Indicator_Name,T.TimePeriod,D.Data_Value,ICIUS.RecommendedSource,A.Area_Nid,D.IUSNID,IC.IC_Name,D.Source_NId,F.Footnote,F.Footnote_nid   FROM " & _
                                m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S," & _
                                m_userSelection.DataPrefix & "Footnote" & m_userSelection.DefaultLanguage & " F," & _
                                m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," & _
                                m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & _
                                m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & _
                                m_userSelection.DataPrefix & "TimePeriod T," & _
                                m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A," & _
                                m_userSelection.DataPrefix & "Data D ," & _
                                m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC," & _
                                m_userSelection.DataPrefix & "Indicator_Classifications_IUS ICIUS " & _
                                " WHERE A.Area_NId = D.Area_NId AND T.TimePeriod_NId = D.TimePeriod_NId " & _
                                " AND IUS.IUSNId = D.IUSNID And  I.Indicator_NId = IUS.Indicator_NId" & _
                                " And U.Unit_NId = IUS.Unit_NId AND S.Subgroup_Val_NId = IUS.Subgroup_Val_NId" & _
                                " AND D.Source_Nid=IC.IC_Nid" & _
                                " AND  ICIUS.IUSNid = IUS.IUSNid AND IC.IC_Nid = ICIUS.IC_Nid  AND D.Footnote_Nid=F.Footnote_Nid "
        sqlquery = sqlquery & " AND D.Area_NId in (" & Area_Nids.TrimEnd(",") & ")"

        If TimePeriod_Nids.Length > 0 Then
            sqlquery = sqlquery & " AND D.Timeperiod_NId in (" & TimePeriod_Nids.TrimEnd(",") & ")"
        End If
        If IUSNid.Length > 0 Then
            ' IUSNid is compared with =, so it must be a single id once the trailing comma is
            ' trimmed; for example, "4," becomes 4.
            sqlquery = sqlquery & " AND D.IUSNid=" & IUSNid.TrimEnd(",") & ""
        End If
        ' Ties within a period are ordered by indicator NId, then by RecommendedSource ascending.
        sqlquery = sqlquery & " Order by T.TimePeriod Desc,I.Indicator_NId asc,ICIUS.RecommendedSource asc"


        ' Reconnects from m_userSelection before the query runs, as the other MDG data methods do.
        m_ActiveConnection.Dispose()
        m_ActiveConnection = Nothing
        Dim ServerType As DI5_DB.DBServerType
        ServerType = m_userSelection.ServerType
        m_ActiveConnection = New DI5_DB.DataBase(ServerType, m_userSelection.DbName, m_userSelection.Password, m_userSelection.DBSource, m_userSelection.UserName)

        Return m_ActiveConnection.ExtractDataView(sqlquery)

    End Function

End Class
