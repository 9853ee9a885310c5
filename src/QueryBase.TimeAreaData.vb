' Builds SQL text for the time period, area and data lookups of QueryBase and returns each result
' as a DataView. Every table name is m_userSelection.DataPrefix plus a base name, with
' m_userSelection.DefaultLanguage appended for the language tables, and most filters come from the
' user's current Areas, Indicators and Time selections, passed through ToNIdList into IN lists.
' ShowIUS decides whether the indicator selection is compared with subgroup ids in Data directly
' or reached through the Indicator table. Area_GetAutoSelect and Area_GetAvailable first read the
' parent through Area_GetParentData, and a filled Area_Block on that parent replaces the usual
' parent-child lookup.
Imports DI5_DB

Partial Public Class QueryBase
    Implements IDisposable

#Region "TIME"

    ''' <summary>
    ''' Returns the periods that have Data rows for the current selection, newest first.
    ''' bUseIndicators and bUseAreas let a caller ignore one of the selections, for example to list
    ''' periods for the chosen areas under any indicator.
    ''' </summary>
    Public Function Time_GetAutoSelect(Optional ByVal bUseIndicators As Boolean = True, Optional ByVal bUseAreas As Boolean = True) As DataView
        Dim strSQL As String
        strSQL = "SELECT DISTINCT T.TimePeriod_NId, T.TimePeriod FROM " & m_userSelection.DataPrefix & "Data D," & m_userSelection.DataPrefix & "TimePeriod T "

        ' Each optional table added to FROM here is matched by a join condition in the WHERE block
        ' below under the same three tests. A change to one test without the other would leave a
        ' table unjoined and multiply the rows.
        If m_userSelection.Areas.Length > 0 Then
            If bUseAreas Then
                strSQL &= ", " & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A "
            End If
        End If
        If m_userSelection.Indicators.Length > 0 Then
            If bUseIndicators Then
                strSQL &= ", " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS "
                ' With ShowIUS set, the Indicators selection is compared with IUSNID, so only the
                ' IUS table is needed. Otherwise the selection holds indicator ids, and the
                ' Indicator table is joined through IUS.
                If m_userSelection.ShowIUS = False Then
                    strSQL &= ", " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I "
                End If
            End If
        End If

        strSQL &= " WHERE T.Timeperiod_NId=D.Timeperiod_NId "
        If m_userSelection.Areas.Length > 0 Then
            If bUseAreas Then
                strSQL &= " AND A.Area_Nid=D.Area_Nid AND A.Area_Nid in (" & ToNIdList(m_userSelection.Areas) & ") "
            End If
        End If
        If m_userSelection.Indicators.Length > 0 Then
            If bUseIndicators Then
                strSQL &= " AND IUS.IUSNid=D.IUSNId "
                If m_userSelection.ShowIUS Then
                    strSQL &= " AND IUS.IUSNID in (" & ToNIdList(m_userSelection.Indicators) & ") "
                Else
                    strSQL &= "AND I.Indicator_Nid=IUS.Indicator_NId AND I.Indicator_NID in (" & ToNIdList(m_userSelection.Indicators) & ") "
                End If
            End If
        End If
        ' TimePeriod is compared as text, so the DESC order is text order.
        strSQL &= " order by T.TimePeriod DESC"
        Return ExtractDataView(strSQL)
    End Function

    Public Function Time_GetAvailable() As DataView
        Return ExtractDataView("Select TimePeriod_NID,TimePeriod from " & m_userSelection.DataPrefix & "TimePeriod order by TimePeriod DESC")
    End Function

    ''' <summary>
    ''' Single quotes in sTime are doubled so the period text stays inside its SQL literal, and
    ''' iDate is written to TimePeriod_DataExists.
    ''' </summary>
    Public Sub DB_InsertUpdate_Time(ByVal sTime As String, ByVal iDate As Integer)
        m_ActiveConnection.ExecuteNonQuery("INSERT INTO " & m_userSelection.DataPrefix & "TimePeriod(TimePeriod,TimePeriod_DataExists) Values('" & Replace(sTime, "'", "''") & "'," & iDate & ")")
    End Sub

    ''' <summary>
    ''' An empty p_Selections falls back to m_userSelection.Time. IIf evaluates both branches and
    ''' returns Object, so ToString turns the chosen value back into the string that ToNIdList
    ''' receives.
    ''' </summary>
    Public Function Time_GetSelections(Optional ByVal p_Selections As String = "") As DataView
        Return ExtractDataView("Select TimePeriod_NID,TimePeriod from " & m_userSelection.DataPrefix & "TimePeriod WHERE TimePeriod_NID in (" & ToNIdList(IIf(p_Selections.Length > 0, p_Selections, m_userSelection.Time).ToString) & ") ORDER BY TimePeriod DESC")
    End Function

    ''' <summary>
    ''' Matches the period text exactly, with single quotes doubled, and returns every row whose
    ''' period equals it.
    ''' </summary>
    Public Function Time_GetByPeriod(ByVal sPeriod As String) As DataView
        Return ExtractDataView("Select TimePeriod_NID,TimePeriod from " & m_userSelection.DataPrefix & "TimePeriod WHERE TimePeriod = '" & Replace(sPeriod, "'", "''") & "'")
    End Function

    Public Function Time_Get() As DataView
        Return ExtractDataView("Select TimePeriod_NID,TimePeriod from " & m_userSelection.DataPrefix & "TimePeriod ORDER BY TimePeriod DESC")
    End Function

    ''' <summary>
    ''' Only the text "ASC", in any case and with any spacing, or a blank value keeps what the
    ''' caller passed. Anything else becomes DESC, so "asc " is kept as it is and "up" is replaced
    ''' by DESC. A blank value leaves ORDER BY without a direction, which SQL treats as ascending.
    ''' </summary>
    Public Function Time_Between(ByVal sTime1 As String, ByVal sTime2 As String, Optional ByVal sOrderBy As String = "DESC") As DataView
        Dim sDirection As String = UCase(Trim(sOrderBy))
        If sDirection <> "ASC" AndAlso sDirection <> "" Then sOrderBy = "DESC"
        Return ExtractDataView("Select DISTINCT TimePeriod_NID,TimePeriod from " & m_userSelection.DataPrefix & "TimePeriod WHERE TimePeriod BETWEEN '" & Replace(sTime1, "'", "''") & "' AND '" & Replace(sTime2, "'", "''") & "' ORDER BY TimePeriod " & sOrderBy)

    End Function

#End Region

#Region "Area"

    ''' <summary>
    ''' Returns every area when p_NIDs is empty. Otherwise it returns only the listed area ids.
    ''' Either way the rows are sorted by name.
    ''' </summary>
    Public Function Area_GetDistinct(Optional ByVal p_NIDs As String = "") As DataView
        Dim strSQL As String
        strSQL = "SELECT DISTINCT A.Area_NId, A.Area_Name, A.Area_Global, A.Area_Level, A.Area_ID  FROM " & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A "
        If p_NIDs.Length > 0 Then
            strSQL &= " WHERE A.Area_NId in (" & ToNIdList(p_NIDs) & ")"
        End If
        strSQL &= " ORDER BY A.Area_Name"
        Return ExtractDataView(strSQL)
    End Function

    ''' <summary>
    ''' Works in one of three modes. p_ShowAll lists every level. If areas are selected, it lists
    ''' the levels of those areas. Otherwise it lists the levels of areas that have Data rows for
    ''' the selected indicators and periods.
    ''' </summary>
    Public Function Area_GetLevels(Optional ByVal p_ShowAll As Boolean = False) As DataView
        Dim strSQL As String
        If p_ShowAll Then
            strSQL = "SELECT DISTINCT AL.Area_Level_Name,AL.Area_Level FROM " & m_userSelection.DataPrefix & "Area_Level" & m_userSelection.DefaultLanguage & " AL"
        ElseIf m_userSelection.Areas.Length > 0 Then
            strSQL = "SELECT DISTINCT AL.Area_Level_Name, AL.Area_Level FROM " & m_userSelection.DataPrefix & "Area_Level" & m_userSelection.DefaultLanguage & " AL, " _
                & " " & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A " _
                & " WHERE AL.Area_Level=A.Area_Level AND A.Area_Nid in (" & ToNIdList(m_userSelection.Areas) & ") "
        Else
            strSQL = "SELECT DISTINCT AL.Area_Level_Name, AL.Area_Level FROM " & m_userSelection.DataPrefix & "Area_Level" & m_userSelection.DefaultLanguage & " AL, " _
                & " " & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A, " & m_userSelection.DataPrefix & "Data D"
            ' The IUS table is joined only when it is needed, which is when indicator ids (not IUS
            ' ids) must be mapped to the IUSNID values in Data.
            If m_userSelection.Indicators.Length > 0 AndAlso m_userSelection.ShowIUS = False Then
                strSQL &= "," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS"
            End If
            strSQL &= " WHERE AL.Area_Level=A.Area_Level AND D.Area_Nid=A.Area_Nid"
            If m_userSelection.Indicators.Length > 0 Then
                If m_userSelection.ShowIUS Then
                    strSQL &= " AND D.IUSNID in (" & ToNIdList(m_userSelection.Indicators) & ")"
                Else
                    strSQL &= " AND IUS.IUSNID=D.IUSNID AND IUS.Indicator_NId in (" & ToNIdList(m_userSelection.Indicators) & ")"
                End If
            End If
            If m_userSelection.Time.Length > 0 Then
                strSQL &= " AND D.TimePeriod_Nid in (" & ToNIdList(m_userSelection.Time) & ")"
            End If
        End If
        strSQL &= " ORDER BY AL.Area_Level"
        Return ExtractDataView(strSQL)
    End Function

    ''' <summary>
    ''' Returns the Area_Level of every area, deepest first. Callers read the first row for the
    ''' maximum, and an empty area table gives no rows.
    ''' </summary>
    Public Function Area_GetMaxLevel() As DataView
        Return ExtractDataView("Select Area_Level FROM " & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " ORDER BY Area_Level desc")
    End Function

    ''' <summary>
    ''' Returns the areas at p_RequiredLevel that lie under p_Parent_Nid. With p_AutoSelect set,
    ''' only areas that have Data rows are kept. Unless p_SupressInclusion is set, those rows must
    ''' also match the selected indicators and periods. A non-empty p_sAreaLike replaces the parent
    ''' filter with a name search.
    ''' </summary>
    Public Function Area_GetAutoSelect(ByVal p_Parent_Nid As Integer, ByVal p_CurrentLevel As Integer, ByVal p_RequiredLevel As Integer, _
        Optional ByVal p_AutoSelect As Boolean = True, Optional ByVal p_SupressInclusion As Boolean = False, _
        Optional ByVal p_UseIndicators As Boolean = True, Optional ByVal p_UseTime As Boolean = True, Optional ByVal p_sAreaLike As String = "") As DataView
        Dim iFromLevel As Integer
        Dim strSQL As String
        Dim strWhere As String = ""
        ' A parent of -1 means the top of the tree, so the depth is counted from level 0.
        If p_Parent_Nid = -1 Then p_CurrentLevel = 0
        ' iFromLevel counts how many extra copies of the Area table must be chained below A0,
        ' whose rows are the direct children of the parent. For example, required 3 and current 1
        ' gives 2, then 1, so A1 holds the grandchildren at level 3. Required 2 and current 1
        ' gives 1, then 0, and only A0 is used. The column list always reads from the last alias,
        ' A & iFromLevel.
        iFromLevel = Math.Abs(p_RequiredLevel) - Math.Abs(p_CurrentLevel)
        If iFromLevel < 0 Then iFromLevel = 0
        If iFromLevel > 0 Then iFromLevel -= 1
        strSQL = "SELECT DISTINCT A" & iFromLevel & ".Area_Nid, A" & iFromLevel & ".Area_Name,A" & iFromLevel & ".Area_ID,A" & iFromLevel & ".Area_Global,A" & iFromLevel & ".Area_Level,A" & iFromLevel & ".Area_GID FROM " & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A0 "

        If p_AutoSelect Then
            strSQL &= "," & m_userSelection.DataPrefix & "Data D "
        End If
        If iFromLevel > 0 Then
            For i As Integer = 1 To iFromLevel
                strSQL &= "," & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A" & i
            Next
            ' Each alias is linked to the one before it as child to parent, so the chain descends
            ' one level for each alias.
            For i As Integer = 1 To iFromLevel
                If strWhere.Length > 0 Then strWhere &= " AND "
                strWhere &= " A" & i & ".Area_Parent_Nid=A" & i - 1 & ".Area_NId"
            Next
        End If
        If p_AutoSelect Then
            If p_SupressInclusion = False Then
                If m_userSelection.ShowIUS = False Then
                    If m_userSelection.Indicators.Length > 0 Then
                        If p_UseIndicators Then
                            strSQL &= ", " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS, " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I "
                        End If
                    End If
                End If
            End If
            ' Every WHERE clause is prefixed with AND only when a clause already exists, so the
            ' clauses can be added in any combination without a leading AND.
            If strWhere.Length > 0 Then strWhere &= " AND "
            ' The data join is made on the deepest alias, so only areas at the required level that
            ' have Data rows are kept.
            strWhere &= "A" & iFromLevel & ".Area_NId=D.Area_NId"
            If p_SupressInclusion = False Then
                If m_userSelection.Indicators.Length > 0 Then
                    If p_UseIndicators Then
                        If m_userSelection.ShowIUS Then
                            If strWhere.Length > 0 Then strWhere &= " AND "
                            strWhere &= " D.IUSNID in (" & ToNIdList(m_userSelection.Indicators) & ") "
                        Else
                            If strWhere.Length > 0 Then strWhere &= " AND "
                            strWhere &= " IUS.IUSNid=D.IUSNId AND IUS.Indicator_Nid=I.Indicator_NId AND I.Indicator_NID in (" & ToNIdList(m_userSelection.Indicators) & ") "
                        End If
                    End If
                End If
                If m_userSelection.Time.Length > 0 Then
                    If p_UseTime Then
                        If strWhere.Length > 0 Then strWhere &= " AND "
                        strWhere &= " D.TimePeriod_NId in (" & ToNIdList(m_userSelection.Time) & ") "
                    End If
                End If
            End If
        End If

        ' The parent row is read only in browse mode, since a name search ignores the parent.
        If p_sAreaLike.Length = 0 Then
            Dim rowParent As DataView = Area_GetParentData(p_Parent_Nid)
            ' A parent with no row, a null block or a blank block uses the tree. A parent with a
            ' block restricts the result to the area ids listed in Area_Block.
            If IsNothing(rowParent) OrElse rowParent.Count = 0 OrElse IsDBNull(rowParent.Item(0).Item("Area_Block")) OrElse rowParent.Item(0).Item("Area_Block").ToString.Trim = "" Then
                If p_AutoSelect Then
                    ' With auto-selection, the parent filter is applied when both levels are -1 or
                    ' when a positive level is required. Without auto-selection, it is applied
                    ' only for a positive required level. In the other cases every area at that
                    ' depth is returned.
                    If p_CurrentLevel = -1 AndAlso p_RequiredLevel = -1 Then
                        If strWhere.Length > 0 Then strWhere &= " AND "
                        strWhere &= " A0.Area_Parent_NId=" & p_Parent_Nid
                    Else
                        If p_RequiredLevel > 0 Then
                            If strWhere.Length > 0 Then strWhere &= " AND "
                            strWhere &= " A0.Area_Parent_NId=" & p_Parent_Nid
                        End If
                    End If
                Else
                    If p_RequiredLevel > 0 Then
                        If strWhere.Length > 0 Then strWhere &= " AND "
                        strWhere &= " A0.Area_Parent_NId=" & p_Parent_Nid
                    End If
                End If
            Else
                If strWhere.Length > 0 Then strWhere &= " AND "
                strWhere &= " A" & iFromLevel & ".Area_NId IN (" & ToNIdList(rowParent.Item(0).Item("Area_Block").ToString) & ")"
            End If
        Else
            If strWhere.Length > 0 Then strWhere &= " AND "
            ' Single quotes in the search text are doubled, and the % on each side makes it a
            ' substring match on the area name at the required level.
            strWhere &= " A" & iFromLevel & ".Area_Name LIKE '%" & Replace(p_sAreaLike, "'", "''") & "%'"
        End If

        If strWhere.Length > 0 Then strSQL &= " WHERE " & strWhere
        ' SortByAreaID switches the order from area name to area id. The same switch is used in
        ' the other area lists below.
        If m_userSelection.SortByAreaID Then
            strSQL &= " Order by A" & iFromLevel & ".Area_ID"
        Else
            strSQL &= " Order by A" & iFromLevel & ".Area_Name"
        End If
        Return ExtractDataView(strSQL)
    End Function

    ''' <summary>
    ''' A parent id above -1 has its row read first. If that parent has a non-blank Area_Block, the
    ''' block's ids are returned through Area_GetSelections instead of the parent's children. A
    ''' parent of -1 skips the read and lists the areas whose Area_Parent_Nid is -1.
    ''' </summary>
    Public Function Area_GetAvailable(ByVal p_Parent_Nid As Integer) As DataView
        Dim rowParent As DataView = Nothing
        If p_Parent_Nid > -1 Then
            rowParent = Area_GetParentData(p_Parent_Nid)
        End If
        If IsNothing(rowParent) OrElse rowParent.Count = 0 OrElse IsDBNull(rowParent.Item(0).Item("Area_Block")) OrElse rowParent.Item(0).Item("Area_Block").ToString.Trim.Length = 0 Then
            Dim strSQL As String
            strSQL = "SELECT Area_Nid, Area_Name, Area_ID, Area_Global, Area_Level,Area_Gid FROM " & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " WHERE Area_Parent_Nid=" & p_Parent_Nid
            If m_userSelection.SortByAreaID Then
                strSQL &= " ORDER BY Area_ID"
            Else
                strSQL &= " ORDER BY Area_Name"
            End If
            Return ExtractDataView(strSQL)
        Else
            Return Area_GetSelections(rowParent.Item(0).Item("Area_Block").ToString)
        End If
    End Function

    Public Function Area_GetByAreaId(ByVal p_AreaId As String) As DataView
        Dim strSQL As String
        strSQL = "SELECT Area_Nid, Area_Name, Area_ID, Area_Global, Area_Level FROM " & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " WHERE Area_ID='" & Replace(p_AreaId, "'", "''") & "'"
        Return ExtractDataView(strSQL)
    End Function
    ''' <summary>
    ''' p_AreaGId may be a comma-separated list, quoted or not. ToQuotedList turns it into quoted
    ''' SQL literals, so several GIDs can be looked up at once.
    ''' </summary>
    Public Function Area_GetByAreaGId(ByVal p_AreaGId As String) As DataView
        Dim strSQL As String
        strSQL = "SELECT Area_Nid, Area_Name, Area_ID,Area_GID, Area_Global, Area_Level FROM " & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " WHERE Area_GID IN (" & ToQuotedList(p_AreaGId) & ")"

        Return ExtractDataView(strSQL)
    End Function

    Public Function Area_GetByAreaIds(ByVal p_AreaIds As String) As DataView
        Dim strSQL As String
        strSQL = "SELECT Area_NId, Area_ID FROM " & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " WHERE Area_ID IN (" & ToQuotedList(p_AreaIds) & ")"
        Return ExtractDataView(strSQL)
    End Function

    ''' <summary>
    ''' The keyword goes through RemoveQuotes and RemoveWildcardChar before it is placed between %
    ''' signs, so the match is a substring search on Area_Name.
    ''' </summary>
    Public Function Area_GetKeySearch(ByVal p_Keyword As String) As DataView
        Dim strSQL As String = ""
        p_Keyword = RemoveQuotes(p_Keyword)
        p_Keyword = RemoveWildcardChar(p_Keyword)

        strSQL = "SELECT Area_Nid, Area_Name, Area_ID, Area_Global, Area_Level FROM " & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " WHERE Area_Name like '%" & p_Keyword & "%'"
        If m_userSelection.SortByAreaID Then
            strSQL &= " ORDER BY Area_ID"
        Else
            strSQL &= " ORDER BY Area_Name"
        End If
        Return ExtractDataView(strSQL)
    End Function

    ''' <summary>
    ''' An empty p_Selections falls back to the user's selected Areas. The ids go straight into the
    ''' IN list.
    ''' </summary>
    Public Function Area_GetSelections(Optional ByVal p_Selections As String = "") As DataView
        Dim strSQL As String = ""
        strSQL = "SELECT Area_NId, Area_Name, Area_Id, Area_Global, Area_Level,Area_GID FROM " & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " WHERE Area_NId IN ("
        If p_Selections.Length > 0 Then
            strSQL = strSQL & ToNIdList(p_Selections)
        Else
            strSQL = strSQL & ToNIdList(m_userSelection.Areas)
        End If
        strSQL &= ")"
        If m_userSelection.SortByAreaID Then
            strSQL &= " ORDER BY Area_ID"
        Else
            strSQL &= " ORDER BY Area_Name"
        End If
        Return ExtractDataView(strSQL)
    End Function

    ''' <summary>
    ''' Also returns Area_Block, which Area_GetAutoSelect and Area_GetAvailable test to decide
    ''' between the tree and a block list.
    ''' </summary>
    Public Function Area_GetParentData(ByVal p_Parent_Nid As Integer) As DataView
        Dim strSQL As String
        strSQL = "SELECT Area_NId,Area_Name,Area_Global,Area_Block FROM " & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " WHERE Area_NId=" & p_Parent_Nid
        Return ExtractDataView(strSQL)
    End Function

    ''' <summary>
    ''' Returns the direct children of a node for a tree display. Area_Block is included so the
    ''' caller can see which children carry a block.
    ''' </summary>
    Public Function Area_GetTreeNodes(ByVal p_Parent_Nid As Integer) As DataView
        Dim strSQL As String = ""
        strSQL = "SELECT A.Area_NId, A.Area_Name, A.Area_Global, A.Area_Block,A.Area_Gid FROM " & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " as A Where Area_Parent_NId =" & p_Parent_Nid
        If m_userSelection.SortByAreaID Then
            strSQL &= " ORDER BY Area_ID"
        Else
            strSQL &= " ORDER BY Area_Name"
        End If
        Return ExtractDataView(strSQL)
    End Function

#End Region

#Region "Data"

    ''' <summary>
    ''' Dispatches on the filter type: MRD gives the most recent data and Normal gives the fast
    ''' query. Any other filter type reaches End Function, so the function returns Nothing.
    ''' </summary>
    Public Function AvailableDataView(ByVal p_SupressPaging As Boolean) As DataView
        Select Case m_userSelection.FilterType
            Case CurrentFilterType.MRD
                Return Data_GetMostRecent(p_SupressPaging)
            Case CurrentFilterType.Normal
                Return Data_GetDataView_Fast(p_SupressPaging)
        End Select
    End Function

    ''' <summary>
    ''' Has the same dispatch as AvailableDataView, and both run the same two queries.
    ''' </summary>
    Public Function AvailableDataView_Fast(ByVal p_SupressPaging As Boolean) As DataView
        Select Case m_userSelection.FilterType
            Case CurrentFilterType.MRD
                Return Data_GetMostRecent(p_SupressPaging)
            Case CurrentFilterType.Normal
                Return Data_GetDataView_Fast(p_SupressPaging)
        End Select
    End Function

    ''' <summary>
    ''' Takes the Data_NIds from the view that the current filter type gives, then reads those rows
    ''' again and groups them by indicator, unit and subgroup. For each group it returns the count,
    ''' minimum, maximum, average and standard deviation of the values, plus the largest Global flag
    ''' of each part.
    ''' </summary>
    Public Function Data_GetStatistics() As DataView
        Dim strSQl As String
        Dim dvActual As DataView
        Select Case m_userSelection.FilterType
            Case CurrentFilterType.MRD
                dvActual = Data_GetMostRecent(True)
            Case CurrentFilterType.Normal
                dvActual = m_ActiveConnection.ExtractDataView(MainQuery("", True, ""))
        End Select
        Dim rowView As DataRowView
        Dim strData_nIDs As String = ""
        ' Appends one id per row. The order does not matter, because the ids only feed an IN list.
        For Each rowView In dvActual
            strData_nIDs &= "," & rowView.Item("Data_NId").ToString
        Next

        ' The list is built with a leading comma that Mid removes. For example, rows 4 and 9
        ' give ",4,9", which becomes "4,9". No rows give ",0", an id that no row has, so the
        ' statistics come back without rows.
        If strData_nIDs.Length = 0 Then strData_nIDs = ",0"
        If strData_nIDs.Length > 0 Then
            strData_nIDs = Mid(strData_nIDs, 2)
            strSQl = "SELECT I.Indicator_Name,U.Unit_Name,S.Subgroup_val, " _
                & "Count(D.Data_Value) as DV_COUNTS, " _
                & "MIN(" & DataBase.MakeRegionalNumericData(m_userSelection.ServerType, "D.Data_Value") & ") as MINIMUM, " _
                & "MAX(" & DataBase.MakeRegionalNumericData(m_userSelection.ServerType, "D.Data_Value") & ") as MAXIMUM, " _
                & "Avg(" & DataBase.MakeRegionalNumericData(m_userSelection.ServerType, "D.Data_Value") & ") as AVERAGE, " _
                & DataBase.GetStdDevFunction(m_userSelection.ServerType) & "(" & DataBase.MakeRegionalNumericData(m_userSelection.ServerType, "D.Data_Value") & ") as STANDARD_DEV, " _
                & "MAX(" & DataBase.MakeNumericData(m_userSelection.ServerType, "I.Indicator_Global") & ") as IG, " _
                & "MAX(" & DataBase.MakeNumericData(m_userSelection.ServerType, "U.Unit_Global") & ") as UG, " _
                & "MAX(" & DataBase.MakeNumericData(m_userSelection.ServerType, "S.Subgroup_val_global") & ") as SG " _
                & "FROM " & m_userSelection.DataPrefix & "DATA D," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," & m_userSelection.DataPrefix & "Subgroup_vals" & m_userSelection.DefaultLanguage & " S " _
                & " WHERE D.IUSNID = IUS.IUSNID AND IUS.Indicator_Nid=I.Indicator_nid " _
                & " AND IUS.Unit_Nid=U.Unit_nid AND IUS.Subgroup_Val_Nid=S.Subgroup_Val_nid " _
                & " AND D.Data_NId in (" & strData_nIDs & ") " _
                & " AND " & DataBase.GetNumericValues("D.Data_Value", m_userSelection.ServerType) _
                & " Group BY I.Indicator_Name, U.Unit_Name, S.Subgroup_val"
        End If

        ' The statistics query is run through ExecuteDataset, and the default view of its first
        ' table is returned.
        Return m_ActiveConnection.ExecuteDataset(strSQl).Tables(0).DefaultView
    End Function

    ''' <summary>
    ''' Returns the view of MainQuery("", True, ""), which is the same query that Data_GetStatistics
    ''' uses for the Normal filter type.
    ''' </summary>
    Public Function Data_GetDataNID_Fast() As DataView
        Dim dsActual As DataSet
        Dim dvHack As DataView
        ' Any exception is passed on to the caller.
        Dim dv As New DataView
        Try

            dsActual = New DataSet

            dvHack = m_ActiveConnection.ExtractDataView(MainQuery("", True, ""))
            Dim strData_NId As String
            strData_NId = ""
            dv = dvHack

        Catch ex As Exception
            Throw
        End Try


        Return dv
    End Function

#End Region

    ''' <summary>
    ''' Turns a comma-separated string into SQL string literals. Each part is trimmed, and one pair
    ''' of surrounding quotes is removed (with doubled quotes inside it undone), then quotes are
    ''' doubled again and the part is wrapped. For example, "IND, 'AF', O'Neil" gives
    ''' 'IND','AF','O''Neil'. An empty string gives one empty literal (''), and a comma inside a
    ''' value splits it into two parts.
    ''' </summary>
    Private Shared Function ToQuotedList(ByVal p_List As String) As String
        Dim parts() As String = p_List.Split(","c)
        For i As Integer = 0 To parts.Length - 1
            Dim sValue As String = parts(i).Trim()
            ' A part must have at least two characters to be unwrapped. So a lone quote is not
            ' stripped, and it becomes a literal holding one quote.
            If sValue.Length >= 2 AndAlso sValue.StartsWith("'") AndAlso sValue.EndsWith("'") Then
                sValue = sValue.Substring(1, sValue.Length - 2).Replace("''", "'")
            End If
            parts(i) = "'" & sValue.Replace("'", "''") & "'"
        Next
        Return String.Join(",", parts)
    End Function

End Class
