Imports DI5_DB
Partial Public Class QueryBase
    Implements IDisposable
#Region "Private Members"
#End Region
    ''' <summary>
    ''' Lists each distinct footnote attached to data rows that match the current indicator, area
    ''' and time selections, ordered by footnote id. The data row's source id must match a
    ''' classification row.
    ''' </summary>
    Public Function GetDistinctFootnote_NIDs() As DataView
        Dim sSQL As String
        sSQL = "SELECT DISTINCT D.FootNote_Nid,F.Footnote FROM " & _
                m_userSelection.DataPrefix & "FootNote" & _
                m_userSelection.DefaultLanguage & " F," & _
                m_userSelection.DataPrefix & "Subgroup_Vals" & _
                m_userSelection.DefaultLanguage & " S," & _
                m_userSelection.DataPrefix & "Unit" & _
                m_userSelection.DefaultLanguage & " U," & _
                m_userSelection.DataPrefix & "Indicator" & _
                m_userSelection.DefaultLanguage & " I," & _
                m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & _
                m_userSelection.DataPrefix & "TimePeriod T," & _
                m_userSelection.DataPrefix & "Area" & _
                m_userSelection.DefaultLanguage & " A," & _
                m_userSelection.DataPrefix & "Data D ," & _
                m_userSelection.DataPrefix & "Indicator_Classifications" & _
                m_userSelection.DefaultLanguage & " IC " & _
                " WHERE F.FootNote_Nid=D.FootNote_Nid and A.Area_NId = D.Area_NId AND T.TimePeriod_NId = D.TimePeriod_NId AND IUS.IUSNId = D.IUSNID And I.Indicator_NId = IUS.Indicator_NId And U.Unit_NId = IUS.Unit_NId AND S.Subgroup_Val_NId = IUS.Subgroup_Val_NId AND D.Source_Nid=IC.IC_Nid"

        ' Indicators holds IUS ids when ShowIUS is set and indicator ids otherwise, so the
        ' filtered column switches with the flag. TrimEnd drops trailing commas, turning "3,7,"
        ' into "3,7".
        If m_userSelection.Indicators.Length > 0 Then
            If Not m_userSelection.ShowIUS Then
                sSQL = sSQL & " AND IUS.Indicator_Nid in (" & m_userSelection.Indicators.TrimEnd(","c) & ") "
            Else
                sSQL = sSQL & " AND D.IUSNID in (" & m_userSelection.Indicators.TrimEnd(","c) & ")"
            End If
        End If

        ' An empty area or time selection adds no filter, so every area or period matches.
        If m_userSelection.Areas.Length > 0 Then
            sSQL = sSQL & " AND D.Area_NId in (" & m_userSelection.Areas.TrimEnd(","c) & ")"
        End If

        If m_userSelection.Time.Length > 0 Then
            sSQL = sSQL & " AND D.Timeperiod_NId in (" & m_userSelection.Time.TrimEnd(","c) & ")"
        End If

        sSQL = sSQL & " ORDER BY D.FootNote_Nid"
        ' The current connection is disposed and replaced by a new DataBase built from the
        ' selection's server type, database, credentials and source before the query runs.
        ' m_ActiveConnection must already be set, since calling Dispose on Nothing throws a
        ' NullReferenceException.
        m_ActiveConnection.Dispose()
        m_ActiveConnection = Nothing
        m_ActiveConnection = New DataBase(m_userSelection.ServerType, m_userSelection.DbName, m_userSelection.Password, m_userSelection.DBSource, m_userSelection.UserName)
        Return m_ActiveConnection.ExtractDataView(sSQL)

    End Function
    ''' <summary>
    ''' Indicator_Nids and Area_Nids are placed as given into IN clauses, so each must be a
    ''' non-empty comma list. The optional time list and single IUS id add a filter only when they
    ''' are non-empty.
    ''' </summary>
    Public Function Data_CAPGetLatestAsPerYear(ByVal Indicator_Nids As String, ByVal Area_Nids As String, Optional ByVal TimePeriod_Nids As String = "", Optional ByVal IUSNid As String = "", Optional ByVal bExcludeYear2015 As Boolean = False) As DataView
        Dim sSQL As String
        sSQL = "SELECT I.Indicator_NId,I.Indicator_Name,T.TimePeriod,D.Data_Value,D.FootNote_Nid,S.Subgroup_val ,U.Unit_Name,D.IUSNID,IC.IC_Name FROM " & _
                m_userSelection.DataPrefix & "Subgroup_Vals" & _
                m_userSelection.DefaultLanguage & " S," & m_userSelection.DataPrefix & "Unit" & _
                m_userSelection.DefaultLanguage & " U," & _
                m_userSelection.DataPrefix & "Indicator" & _
                m_userSelection.DefaultLanguage & " I," & _
                m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & _
                m_userSelection.DataPrefix & "TimePeriod T," & _
                m_userSelection.DataPrefix & "Area" & _
                m_userSelection.DefaultLanguage & " A," & _
                m_userSelection.DataPrefix & "Data D ," & _
                m_userSelection.DataPrefix & "Indicator_Classifications" & _
                m_userSelection.DefaultLanguage & " IC " & _
                " WHERE A.Area_NId = D.Area_NId AND T.TimePeriod_NId = D.TimePeriod_NId AND IUS.IUSNId = D.IUSNID And I.Indicator_NId = IUS.Indicator_NId And U.Unit_NId = IUS.Unit_NId AND S.Subgroup_Val_NId = IUS.Subgroup_Val_NId AND D.Source_Nid=IC.IC_Nid AND I.Indicator_Nid in (" & Indicator_Nids & ") "

        sSQL = sSQL & " AND D.Area_NId in (" & Area_Nids & ")"
        If TimePeriod_Nids.Length > 0 Then
            sSQL = sSQL & " AND D.Timeperiod_NId in (" & TimePeriod_Nids & ")"
        End If
        ' A single IUS id is compared with =, so this narrows the result to one combination.
        If IUSNid.Length > 0 Then
            sSQL = sSQL & " AND D.IUSNid=" & IUSNid & ""
        End If

        ' When set, rows whose period text is exactly '2015' are dropped.
        If bExcludeYear2015 = True Then
            sSQL = sSQL & " AND T.Timeperiod NOT IN ('2015') "
        End If
        ' The newest period comes first, so the first row met for each indicator is its latest
        ' value. Rows with the same period are ordered by indicator id.
        sSQL = sSQL & " Order by T.TimePeriod Desc,I.Indicator_NId asc"
        ' Uses the same dispose-and-recreate connection step as GetDistinctFootnote_NIDs.
        m_ActiveConnection.Dispose()
        m_ActiveConnection = Nothing
        m_ActiveConnection = New DataBase(m_userSelection.ServerType, m_userSelection.DbName, m_userSelection.Password, m_userSelection.DBSource, m_userSelection.UserName)
        Return m_ActiveConnection.ExtractDataView(sSQL)
    End Function
    ''' <summary>
    ''' Returns only Data_Value for an area list and an optional IUS id. With the default descending
    ''' order, the first row holds the largest value in the period range.
    ''' </summary>
    Public Function MAXDataValue_Between_Two_Years(ByVal iusNID As String, ByVal areaNid As String, ByVal timeperiod1 As String, ByVal timeperiod2 As String, Optional ByVal orderByDesc As Boolean = True) As DataView
        Dim sSQL As String
        sSQL = "SELECT D.Data_Value FROM " & _
                m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & _
                m_userSelection.DataPrefix & "TimePeriod T," & _
                m_userSelection.DataPrefix & "Area" & _
                m_userSelection.DefaultLanguage & " A," & _
                m_userSelection.DataPrefix & "Data D WHERE A.Area_NId = D.Area_NId AND T.TimePeriod_NId = D.TimePeriod_NId AND  IUS.IUSNId = D.IUSNID"
        sSQL = sSQL & " AND D.Area_NId in (" & areaNid & ")"
        ' The range applies only when both bounds are given. BETWEEN compares the quoted period
        ' strings as text, so '2005' and '2010' include '2008'. Quotes inside a bound are doubled.
        If timeperiod1.Length > 0 And timeperiod2.Length > 0 Then
            sSQL = sSQL & " AND T.Timeperiod between '" & timeperiod1.Replace("'", "''") & "' and '" & timeperiod2.Replace("'", "''") & "'"
        End If
        If iusNID.Length > 0 Then
            sSQL = sSQL & " AND D.IUSNid=" & iusNID & ""
        End If
        If orderByDesc = True Then
            ' The sort text goes through GetAccurateSort with the server type instead of being
            ' appended directly.
            sSQL = sSQL & " ORDER BY " & DI5_DB.DataBase.GetAccurateSort("Data_Value DESC", m_userSelection.ServerType)
        Else
            sSQL = sSQL & " ORDER BY " & DI5_DB.DataBase.GetAccurateSort("Data_Value ASC", m_userSelection.ServerType)
        End If

        m_ActiveConnection.Dispose()
        m_ActiveConnection = Nothing
        m_ActiveConnection = New DataBase(m_userSelection.ServerType, m_userSelection.DbName, m_userSelection.Password, m_userSelection.DBSource, m_userSelection.UserName)
        Return m_ActiveConnection.ExtractDataView(sSQL)
    End Function
    ''' <summary>
    ''' Lists indicators, or indicator-unit-subgroup combinations when ShowIUS is set, that are
    ''' linked to classifications of one type. It also sets m_Records, m_Pages and m_PagingRequired,
    ''' which callers read afterwards.
    ''' </summary>
    Public Function CAP_Indicator_GetAvailable(ByVal p_NID As Integer, ByVal p_SupressPaging As Boolean, ByVal p_Classification As Integer) As DataView
        Dim data As DataView
        Dim sSQL As String
        ' The IUS branch also joins the unit and subgroup tables, so each combination gets its own
        ' row with names and GIds. The other branch gives one row per indicator.
        If m_userSelection.ShowIUS Then
            sSQL = "SELECT DISTINCT I.Indicator_NId, I.Indicator_Name, I.Indicator_Global, IUS.IUSNId, U.Unit_NId, U.Unit_Name, U.Unit_Global, S.Subgroup_Val_NId, S.Subgroup_Val,S.Subgroup_Val_Global,I.Indicator_GId,U.Unit_GId,S.Subgroup_Val_GId FROM " & m_userSelection.DataPrefix & "Subgroup_vals" & m_userSelection.DefaultLanguage & " S," & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS, " & m_userSelection.DataPrefix & "Indicator_Classifications_IUS CIUS," & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC WHERE I.Indicator_NId = IUS.Indicator_NId And IUS.IUSNId = CIUS.IUSNID AND  CIUS.IC_NId = IC.IC_NId AND IUS.Unit_NID=U.UNit_NId AND IUS.Subgroup_Val_Nid=S.Subgroup_Val_Nid"
        Else
            sSQL = "SELECT DISTINCT I.Indicator_NId,I.Indicator_Name,I.Indicator_Global,I.Indicator_GId  FROM " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS, " & m_userSelection.DataPrefix & "Indicator_Classifications_IUS CIUS," & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC WHERE I.Indicator_NId = IUS.Indicator_NId And IUS.IUSNId = CIUS.IUSNID AND  CIUS.IC_NId = IC.IC_NId"
        End If
        sSQL = sSQL & " AND IC.IC_TYPE='"
        ' p_Classification is compared with ClassificationType values, and each value maps to a
        ' two-letter type code placed between the quotes.
        Select Case p_Classification
            Case ClassificationType.Sector
                sSQL = sSQL & "SC"
            Case ClassificationType.CF
                sSQL = sSQL & "CF"
            Case ClassificationType.Convention
                sSQL = sSQL & "CN"
            Case ClassificationType.Goal
                sSQL = sSQL & "GL"
            Case ClassificationType.Institution
                sSQL = sSQL & "IT"
            Case ClassificationType.Source
                sSQL = sSQL & "SR"
            Case ClassificationType.Theme
                sSQL = sSQL & "TH"

        End Select
        sSQL = sSQL & "' "
        ' Zero or a negative id keeps every classification of the type, while a positive id
        ' narrows the result to that one node.
        If p_NID > 0 Then
            sSQL = sSQL & " AND IC.IC_NId =" & p_NID
        End If
        If m_userSelection.ShowIUS Then
            sSQL = sSQL & " ORDER BY I.Indicator_Name,U.Unit_Name,S.Subgroup_Val "
        Else
            sSQL = sSQL & " ORDER BY I.Indicator_Name"
        End If

        ' This query runs through the unqualified ExtractDataView, without the
        ' dispose-and-recreate connection step used by the methods above.
        data = ExtractDataView(sSQL)
        ' m_Records keeps the full row count even when only one page is returned.
        m_Records = data.Count
        If p_SupressPaging = False Then
            ' Paging starts only above PageAfter rows, but the page count uses PageSize. For
            ' example, 25 rows with PageSize 10 give Ceiling(2.5) = 3 pages.
            If data.Count > m_userSelection.PageAfter Then
                m_PagingRequired = True
                m_Pages = CInt(Math.Ceiling(data.Count / m_userSelection.PageSize))
                Return PagedData(data)
            End If
        End If
        ' Without paging, the whole view is returned and reported as a single page.
        m_PagingRequired = False
        m_Pages = 1
        Return data
    End Function
    ''' <summary>
    ''' Returns distinct areas at a required level below a parent, or areas whose name contains
    ''' p_sAreaLike. With auto-select, only areas that have data rows matching the current indicator
    ''' and time selections are kept.
    ''' </summary>
    Public Function CAP_Area_GetAutoSelect(ByVal p_Parent_Nid As Integer, ByVal p_CurrentLevel As Integer, ByVal p_RequiredLevel As Integer, Optional ByVal p_AutoSelect As Boolean = True, Optional ByVal p_SupressInclusion As Boolean = False, Optional ByVal p_UseIndicators As Boolean = True, Optional ByVal p_UseTime As Boolean = True, Optional ByVal p_sAreaLike As String = "") As DataView

        Dim nLevel As Integer
        Dim sSQL As String
        Dim sWHERE As String = ""
        Dim x As Integer
        Dim dv As DataView
        ' A parent of -1 means starting from the top, so the current level is taken as 0.
        If p_Parent_Nid = -1 Then p_CurrentLevel = 0
        ' nLevel is the number of extra area aliases needed to reach the required level. For
        ' current 1 and required 3 it is 3-1-1 = 1, which gives aliases A0 and A1 and selects A1's
        ' columns. Levels are compared by absolute value, and a required level at most one below
        ' the current one gives 0, so only A0 is used.
        nLevel = Math.Abs(p_RequiredLevel) - Math.Abs(p_CurrentLevel)
        If nLevel < 0 Then nLevel = 0
        If nLevel > 0 Then nLevel = nLevel - 1
        sSQL = "SELECT DISTINCT A" & nLevel & ".Area_Nid, A" & nLevel & ".Area_Name,A" & nLevel & ".Area_ID,A" & nLevel & ".Area_Global,A" & nLevel & ".Area_Level,A" & nLevel & ".Area_GID FROM " & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A0 "
        ' Joining the data table limits the result to areas that have at least one data row, and
        ' DISTINCT removes the duplicates this join creates.
        If p_AutoSelect Then
            sSQL = sSQL & "," & m_userSelection.DataPrefix & "Data D "
        End If
        If nLevel > 0 Then
            For x = 1 To nLevel
                sSQL = sSQL & "," & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A" & x
            Next
            ' Each alias is chained to the one before it by parent id, so A0 is the topmost level
            ' and A{nLevel} the deepest.
            For x = 1 To nLevel
                If sWHERE.Length > 0 Then sWHERE = sWHERE & " AND "
                sWHERE = sWHERE & " A" & x & ".Area_Parent_Nid=A" & x - 1 & ".Area_NId"
            Next
        End If
        ' The indicator and IUS tables are added to FROM under exactly the conditions that later
        ' add their join, so they never appear without it.
        If p_AutoSelect Then
            If p_SupressInclusion = False Then
                If m_userSelection.ShowIUS = False Then
                    If m_userSelection.Indicators.Length > 0 Then
                        If p_UseIndicators = True Then sSQL = sSQL & ", " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS, " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I "
                    End If
                End If
            End If
            ' Every condition uses the same pattern: " AND " is added only when sWHERE already has
            ' text, so the first condition has no leading AND.
            If sWHERE.Length > 0 Then sWHERE = sWHERE & " AND "
            sWHERE = sWHERE & "A" & nLevel & ".Area_NId=D.Area_NId"
            If p_SupressInclusion = False Then
                If m_userSelection.Indicators.Length > 0 Then
                    If p_UseIndicators = True Then
                        ' With ShowIUS the selection holds IUS ids and is matched on the data row
                        ' directly; otherwise it holds indicator ids, matched through the joined
                        ' IUS and indicator tables.
                        If m_userSelection.ShowIUS Then
                            If sWHERE.Length > 0 Then sWHERE = sWHERE & " AND "
                            sWHERE = sWHERE & " D.IUSNID in (" & m_userSelection.Indicators & ") "
                        Else
                            If sWHERE.Length > 0 Then sWHERE = sWHERE & " AND "
                            sWHERE = sWHERE & " IUS.IUSNid=D.IUSNId AND IUS.Indicator_Nid=I.Indicator_NId AND I.Indicator_NID in (" & m_userSelection.Indicators & ") "
                        End If
                    End If
                End If
                If m_userSelection.Time.Length > 0 Then
                    If p_UseTime = True Then
                        If sWHERE.Length > 0 Then sWHERE = sWHERE & " AND "
                        sWHERE = sWHERE & " D.TimePeriod_NId in (" & m_userSelection.Time & ") "
                    End If
                End If
            End If
        End If
        If p_sAreaLike.Length = 0 Then
            ' When the parent's first row has a non-blank Area_Block list, the deepest alias is
            ' limited to those ids and no parent-id filter is added.
            dv = Area_GetParentData(p_Parent_Nid)
            If Not IsNothing(dv) AndAlso dv.Count <> 0 AndAlso Not IsDBNull(dv(0)("Area_Block")) AndAlso dv(0)("Area_Block").ToString.Trim <> "" Then
                If sWHERE.Length > 0 Then sWHERE = sWHERE & " AND "
                sWHERE = sWHERE & " A" & nLevel & ".Area_NId IN (" & dv(0)("Area_Block").ToString & ")"
            Else
                ' With auto-select, A0 is limited to the parent's children when both levels are -1
                ' or the required level is positive. Without auto-select, only a positive required
                ' level adds that limit.
                If p_AutoSelect = True Then
                    If p_CurrentLevel = -1 AndAlso p_RequiredLevel = -1 Then
                        If sWHERE.Length > 0 Then sWHERE = sWHERE & " AND "
                        sWHERE = sWHERE & " A0.Area_Parent_NId=" & p_Parent_Nid
                    Else
                        If p_RequiredLevel > 0 Then
                            If sWHERE.Length > 0 Then sWHERE = sWHERE & " AND "
                            sWHERE = sWHERE & " A0.Area_Parent_NId=" & p_Parent_Nid
                        End If

                    End If
                Else
                    ' Return Children of parent
                    If p_RequiredLevel > 0 Then
                        If sWHERE.Length > 0 Then sWHERE = sWHERE & " AND "
                        sWHERE = sWHERE & " A0.Area_Parent_NId=" & p_Parent_Nid
                    End If
                End If
            End If
        Else
            If sWHERE.Length > 0 Then sWHERE = sWHERE & " AND "
            ' A name search replaces all parent and block filtering. The text is matched anywhere
            ' in the deepest alias's name, with quotes doubled.
            sWHERE = sWHERE & " A" & nLevel & ".Area_Name LIKE '%" & p_sAreaLike.Replace("'", "''") & "%'"
        End If
        If sWHERE.Length > 0 Then sSQL = sSQL & " WHERE " & sWHERE
        ' Rows are sorted on the deepest alias, by Area_ID or by name as the selection chooses.
        If m_userSelection.SortByAreaID Then
            sSQL = sSQL & " Order by A" & nLevel & ".Area_ID"
        Else
            sSQL = sSQL & " Order by A" & nLevel & ".Area_Name"
        End If
        Return Me.ExtractDataView(sSQL)
    End Function
    ''' <summary>
    ''' Returns every IUS id of the given indicator ids in ascending order, with sIndicatorNids used
    ''' as the IN list as given.
    ''' </summary>
    Public Function GetIUSNIDs(ByVal sIndicatorNids As String) As DataView
        Dim sSql As New System.Text.StringBuilder
        sSql.Append(String.Format("SELECT IUSNID "))
        sSql.Append(String.Format(" FROM {0}Indicator_Unit_Subgroup IUS ", m_userSelection.DataPrefix))
        sSql.Append(String.Format(" WHERE Indicator_nid IN ({0})", sIndicatorNids))
        sSql.Append(" ORDER BY IUSNID ")
        Return ExtractDataView(sSql.ToString)
    End Function
    ''' <summary>
    ''' Lists each distinct period that has data for the optional indicator and area lists, newest
    ''' first. The period range applies only when both bounds are non-empty.
    ''' </summary>
    Public Function GetTimePeriodRange(ByVal sStartTimePeriod As String, ByVal sEndTimePeriod As String, Optional ByVal sIndicator_Nids As String = "", Optional ByVal sArea_Nids As String = "") As DataView
        Dim sSql As String
        sSql = "SELECT Distinct T.TimePeriod FROM " & _
                    m_userSelection.DataPrefix & "Indicator" & _
                    m_userSelection.DefaultLanguage & " I," & _
                    m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & _
                    m_userSelection.DataPrefix & "TimePeriod T," & _
                    m_userSelection.DataPrefix & "Area" & _
                    m_userSelection.DefaultLanguage & " A," & _
                    m_userSelection.DataPrefix & "Data D WHERE A.Area_NId = D.Area_NId AND T.TimePeriod_NId = D.TimePeriod_NId AND IUS.IUSNId = D.IUSNID And I.Indicator_NId = IUS.Indicator_NId "
        If sIndicator_Nids.Length > 0 Then
            sSql = sSql & " AND I.Indicator_Nid in (" & sIndicator_Nids & ") "
        End If
        If sArea_Nids.Length > 0 Then
            sSql = sSql & " AND D.Area_NId in (" & sArea_Nids & ")"
        End If
        If sStartTimePeriod.Length > 0 And sEndTimePeriod.Length > 0 Then
            sSql = sSql & " AND T.TimePeriod between '" & sStartTimePeriod.Replace("'", "''") & "' and '" & sEndTimePeriod.Replace("'", "''") & "'"
        End If
        sSql = sSql & " Order by T.TimePeriod Desc"
        m_ActiveConnection.Dispose()
        m_ActiveConnection = Nothing
        m_ActiveConnection = New DataBase(m_userSelection.ServerType, m_userSelection.DbName, m_userSelection.Password, m_userSelection.DBSource, m_userSelection.UserName)
        Return m_ActiveConnection.ExtractDataView(sSql)
    End Function
    ''' <summary>
    ''' Returns the same rows as Data_CAPGetLatestAsPerYear minus IUSNID and IC_Name, with periods
    ''' filtered by substring instead of by id list.
    ''' </summary>
    Public Function Data_TimePeriodLike(ByVal Indicator_Nids As String, ByVal Area_Nids As String, Optional ByVal TimePeriodLike As String = "", Optional ByVal IUSNid As String = "") As DataView
        Dim sSQL As String
        sSQL = "SELECT I.Indicator_NId,I.Indicator_Name,T.TimePeriod,D.Data_Value,D.FootNote_Nid,S.Subgroup_val ,U.Unit_Name FROM " & _
                m_userSelection.DataPrefix & "Subgroup_Vals" & _
                m_userSelection.DefaultLanguage & " S," & m_userSelection.DataPrefix & "Unit" & _
                m_userSelection.DefaultLanguage & " U," & _
                m_userSelection.DataPrefix & "Indicator" & _
                m_userSelection.DefaultLanguage & " I," & _
                m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & _
                m_userSelection.DataPrefix & "TimePeriod T," & _
                m_userSelection.DataPrefix & "Area" & _
                m_userSelection.DefaultLanguage & " A," & _
                m_userSelection.DataPrefix & "Data D ," & _
                m_userSelection.DataPrefix & "Indicator_Classifications" & _
                m_userSelection.DefaultLanguage & " IC " & _
                " WHERE A.Area_NId = D.Area_NId AND T.TimePeriod_NId = D.TimePeriod_NId AND IUS.IUSNId = D.IUSNID And I.Indicator_NId = IUS.Indicator_NId And U.Unit_NId = IUS.Unit_NId AND S.Subgroup_Val_NId = IUS.Subgroup_Val_NId AND D.Source_Nid=IC.IC_Nid AND I.Indicator_Nid in (" & Indicator_Nids & ") "

        sSQL = sSQL & " AND D.Area_NId in (" & Area_Nids & ")"
        ' LIKE with % on both sides matches the text anywhere in the period, so "2010" also
        ' matches a period such as "2010-2011".
        If TimePeriodLike.Length > 0 Then
            sSQL = sSQL & " AND T.Timeperiod Like ('%" & TimePeriodLike.Replace("'", "''") & "%')"
        End If
        If IUSNid.Length > 0 Then
            sSQL = sSQL & " AND D.IUSNid=" & IUSNid & ""
        End If
        sSQL = sSQL & " Order by T.TimePeriod Desc,I.Indicator_NId asc"
        m_ActiveConnection.Dispose()
        m_ActiveConnection = Nothing
        m_ActiveConnection = New DataBase(m_userSelection.ServerType, m_userSelection.DbName, m_userSelection.Password, m_userSelection.DBSource, m_userSelection.UserName)
        Return m_ActiveConnection.ExtractDataView(sSQL)
    End Function
    ''' <summary>
    ''' Returns indicator, period and value rows for an area list, ordered with the oldest period
    ''' first.
    ''' </summary>
    Public Function MDG_DataValueAgainstIUS(ByVal Area_Nids As String, Optional ByVal TimePeriod As String = "", Optional ByVal IUSNid As String = "") As DataView
        Dim sSQL As String
        sSQL = "SELECT I.Indicator_NId,I.Indicator_Name,T.TimePeriod,D.Data_Value FROM " & _
                m_userSelection.DataPrefix & "Subgroup_Vals" & _
                m_userSelection.DefaultLanguage & " S," & m_userSelection.DataPrefix & "Unit" & _
                m_userSelection.DefaultLanguage & " U," & _
                m_userSelection.DataPrefix & "Indicator" & _
                m_userSelection.DefaultLanguage & " I," & _
                m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & _
                m_userSelection.DataPrefix & "TimePeriod T," & _
                m_userSelection.DataPrefix & "Area" & _
                m_userSelection.DefaultLanguage & " A," & _
                m_userSelection.DataPrefix & "Data D ," & _
                m_userSelection.DataPrefix & "Indicator_Classifications" & _
                m_userSelection.DefaultLanguage & " IC " & _
                " WHERE A.Area_NId = D.Area_NId AND T.TimePeriod_NId = D.TimePeriod_NId AND IUS.IUSNId = D.IUSNID And I.Indicator_NId = IUS.Indicator_NId And U.Unit_NId = IUS.Unit_NId AND S.Subgroup_Val_NId = IUS.Subgroup_Val_NId AND D.Source_Nid=IC.IC_Nid"

        sSQL = sSQL & " AND D.Area_NId in (" & Area_Nids & ")"
        ' TimePeriod is inserted into IN (...) without added quotes, so callers pass an
        ' already-quoted list such as '2010','2011'. Elsewhere in this class the Timeperiod column
        ' is compared with quoted strings.
        If TimePeriod.Length > 0 Then
            sSQL = sSQL & " AND T.Timeperiod IN (" & TimePeriod & ")"
        End If
        If IUSNid.Length > 0 Then
            sSQL = sSQL & " AND D.IUSNid=" & IUSNid & ""
        End If

        sSQL = sSQL & " Order by T.TimePeriod ASC,I.Indicator_NId asc"
        m_ActiveConnection.Dispose()
        m_ActiveConnection = Nothing
        m_ActiveConnection = New DataBase(m_userSelection.ServerType, m_userSelection.DbName, m_userSelection.Password, m_userSelection.DBSource, m_userSelection.UserName)
        Return m_ActiveConnection.ExtractDataView(sSQL)
    End Function

End Class
