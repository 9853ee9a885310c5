' Builds SQL text from the selection's DataPrefix and DefaultLanguage and runs it on
' m_ActiveConnection to read note-linked data, the assistant tables, and goal and target views of
' indicator data. Numeric id lists pass through ToIdList, which reparses every piece as an
' integer. Text lists pass through ToQuotedList, and single text values have their quotes doubled.
' Data_Notes_RecordsOnly fills m_userSelection and saves it, while CAP_DataTimeBased and
' CAP_GetDataView read its Areas and Indicators, so they depend on that selection being filled.
' CAP_GetDataView replaces m_ActiveConnection with a new connection, and later calls on this
' instance use that new one.
Imports DI5_DB

Partial Public Class QueryBase_Web
    Implements IDisposable

    ''' <summary>
    ''' Loads the data rows linked to a note, stores their indicators, time periods, areas and
    ''' Data_Nid filter in the user selection, saves it, and then runs Data_Notes_Filter. A note
    ''' without data rows gives Nothing and leaves the selection as it was.
    ''' </summary>
    Public Function Data_Notes_RecordsOnly(ByVal p_NotesNid As String)
        Dim l_DataNids() As String
        Dim l_AreasNid() As String
        Dim l_TimeNids() As String
        Dim l_IUSNids() As String
        ' The field is cleared on every call, before any query runs.
        m_TALMENEXDataNids = ""

        Try
            ' The first pass collects every Data_Nid tied to the note, and those ids later form
            ' the Data_Nid filter.
            Dim l_DataNidReader = m_ActiveConnection.ExecuteReader("SELECT DISTINCT Data_Nid FROM " & m_userSelection.DataPrefix & "Notes_Data WHERE Notes_NId=" & ToIdList(p_NotesNid), CommandBehavior.Default)
            Do While l_DataNidReader.read
                ' The array grows by one slot per row: ReDim on the first row, then ReDim Preserve
                ' to the current length, and each row's value fills the new last slot.
                If IsNothing(l_DataNids) Then
                    ReDim l_DataNids(0)
                Else
                    ReDim Preserve l_DataNids(l_DataNids.Length)
                End If
                l_DataNids(l_DataNids.Length - 1) = l_DataNidReader.item("Data_NId").ToString
            Loop
            l_DataNidReader.close()
            l_DataNidReader = Nothing
            ' The join on the language-specific Notes table means a note only counts when it has a
            ' row in that table.
            Dim l_DataReader = m_ActiveConnection.ExecuteReader("SELECT DISTINCT D.IUSNId, D.Timeperiod_Nid, D.Area_Nid FROM " & m_userSelection.DataPrefix & "DATA AS D," & m_userSelection.DataPrefix & "Notes_Data AS ND," & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage & " AS N WHERE ND.Data_Nid=D.Data_Nid AND ND.Notes_Nid=N.Notes_Nid AND ND.Notes_Nid=" & ToIdList(p_NotesNid), CommandBehavior.Default)
            Do While l_DataReader.read
                ' Each list keeps distinct values only. The array grows only when the value is
                ' new, and the value is written only if absent. For example, IUS rows 5, 5, 8 give
                ' {"5"}, then the same {"5"}, then {"5","8"}.
                If IsNothing(l_IUSNids) Then
                    ReDim l_IUSNids(0)
                Else
                    If Array.IndexOf(l_IUSNids, l_DataReader.item("IUSNID").ToString) = -1 Then
                        ReDim Preserve l_IUSNids(l_IUSNids.Length)
                    End If
                End If
                If Array.IndexOf(l_IUSNids, l_DataReader.item("IUSNID").ToString) = -1 Then
                    l_IUSNids(l_IUSNids.Length - 1) = l_DataReader.item("IUSNID").ToString
                End If
                If IsNothing(l_TimeNids) Then
                    ReDim l_TimeNids(0)
                Else
                    If Array.IndexOf(l_TimeNids, l_DataReader.item("timeperiod_Nid").ToString) = -1 Then
                        ReDim Preserve l_TimeNids(l_TimeNids.Length)
                    End If
                End If
                If Array.IndexOf(l_TimeNids, l_DataReader.item("timeperiod_Nid").ToString) = -1 Then
                    l_TimeNids(l_TimeNids.Length - 1) = l_DataReader.item("timeperiod_Nid").ToString
                End If

                If IsNothing(l_AreasNid) Then
                    ReDim l_AreasNid(0)
                Else
                    If Array.IndexOf(l_AreasNid, l_DataReader.item("area_Nid").ToString) = -1 Then
                        ReDim Preserve l_AreasNid(l_AreasNid.Length)
                    End If
                End If
                If Array.IndexOf(l_AreasNid, l_DataReader.item("area_Nid").ToString) = -1 Then
                    l_AreasNid(l_AreasNid.Length - 1) = l_DataReader.item("area_Nid").ToString
                End If
            Loop
            l_DataReader.close()
            l_DataReader = Nothing
        Catch ex As Exception
            Throw
        End Try
        ' With no data rows the method leaves before touching m_userSelection, so the earlier
        ' selection stays in place.
        If IsNothing(l_IUSNids) Then Return Nothing
        ' When the selection holds indicators rather than IUS combinations, the distinct IUS ids
        ' are swapped for the distinct indicator ids behind them.
        If Not m_userSelection.ShowIUS Then
            Dim l_IndicatorReader = m_ActiveConnection.ExecuteReader("SELECT DISTINCT I.Indicator_Nid FROM " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " AS I," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup AS IUS WHERE I.Indicator_Nid=IUS.Indicator_Nid AND IUS.IUSNID IN (" & String.Join(",", l_IUSNids) & ")", CommandBehavior.Default)
            ' The list is reset so the loop below rebuilds it from indicator ids alone.
            l_IUSNids = Nothing
            Do While l_IndicatorReader.read
                If IsNothing(l_IUSNids) Then
                    ReDim l_IUSNids(0)
                Else
                    ReDim Preserve l_IUSNids(l_IUSNids.Length)
                End If
                l_IUSNids(l_IUSNids.Length - 1) = l_IndicatorReader.item("Indicator_Nid").ToString
            Loop
            l_IndicatorReader.close()
            l_IndicatorReader = Nothing
        End If
        ' All four selection values are comma-joined lists. Filters becomes a SQL condition such
        ' as "Data_Nid IN (11,12)".
        m_userSelection.Indicators = String.Join(",", l_IUSNids)
        m_userSelection.Time = String.Join(",", l_TimeNids)
        m_userSelection.Areas = String.Join(",", l_AreasNid)
        m_userSelection.Filters = "Data_Nid IN (" & String.Join(",", l_DataNids) & ")"
        ' The selection is saved before Data_Notes_Filter is called with (True, -1, -1, True), and
        ' that call's result is returned unchanged.
        m_userSelection.Save()
        Return Data_Notes_Filter(True, -1, -1, True)
    End Function
    Public Function isTALMENEXAssistantAvailable() As Boolean
        Dim bAvailable As Boolean
        Dim l_TALMENEXAssistantCount As Boolean
        ' Availability depends only on whether the COUNT query runs without an exception. An
        ' existing but empty Assistant table still gives True, and the count's value plays no
        ' part.
        Try
            l_TALMENEXAssistantCount = CBool(m_ActiveConnection.ExecuteScalar("SELECT COUNT(*) FROM " & m_userSelection.DataPrefix & "Assistant" & m_userSelection.DefaultLanguage))
            bAvailable = True
        Catch ex As Exception
            bAvailable = False
        End Try
        Return bAvailable
    End Function
    Public Function getDataAssistant(ByVal p_ShowGeneralTopic As Boolean)

        Dim drAssistant As Object
        Try
            ' The topic branch uses a right outer join, so every Assistant_Topic row appears even
            ' without a matching indicator, with Indicator_Name then NULL. The other branch
            ' returns the whole Assistant_ebook table.
            If p_ShowGeneralTopic Then

                drAssistant = m_ActiveConnection.ExecuteReader("SELECT UT_Ind.Indicator_Name, UT_ASS.Topic_Name, UT_ASS.Topic_Nid FROM  " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " AS UT_Ind RIGHT OUTER JOIN " & m_userSelection.DataPrefix & "Assistant_Topic" & m_userSelection.DefaultLanguage & " AS UT_ASS ON UT_Ind.Indicator_GId = UT_ASS.Indicator_GID", CommandBehavior.Default)
            Else
                drAssistant = m_ActiveConnection.ExecuteReader("SELECT * FROM " & m_userSelection.DataPrefix & "Assistant_ebook" & m_userSelection.DefaultLanguage, CommandBehavior.Default)
            End If

        Catch ex As Exception
        End Try
        ' Any failure is swallowed and Nothing is returned, because drAssistant is never assigned
        ' in that case.
        Return drAssistant
    End Function
    Public Function getFilterDataAssitant(ByVal p_Indicator_Nid As String)
        Dim sSQL As String = ""
        Try
            ' The argument is compared against Topic_NId. A non-numeric value makes ToIdList throw
            ' inside the Try, and the function then returns Nothing.
            sSQL = "SELECT  Topic_Intro FROM " & m_userSelection.DataPrefix & "Assistant_Topic" & m_userSelection.DefaultLanguage & " WHERE Topic_NId=" & ToIdList(p_Indicator_Nid)

            Return m_ActiveConnection.ExecuteReader(sSQL, CommandBehavior.Default)
        Catch ex As Exception
        End Try
    End Function
    Public Function getAssistantType(ByVal p_Topic_Nid As String)
        Dim sSQL As String = ""
        Try
            ' Returns a reader of Assistant_Type values for the topic, or Nothing if building or
            ' running the query fails.
            sSQL = "SELECT Assistant_Type FROM " & m_userSelection.DataPrefix & "Assistant" & m_userSelection.DefaultLanguage & " WHERE Topic_Nid =" & ToIdList(p_Topic_Nid)

            Return m_ActiveConnection.ExecuteReader(sSQL, CommandBehavior.Default)
        Catch ex As Exception

        End Try
    End Function
    Public Function getSelctedDropDownAssistantType(ByVal p_Topic_Nid As String, ByVal p_Assistant_Type As String)
        Dim sSQL As String = ""
        Try
            ' The topic id is reparsed as an integer, and the type text has its single quotes
            ' doubled before being placed in the literal.
            sSQL = "SELECT Assistant FROM " & m_userSelection.DataPrefix & "Assistant" & m_userSelection.DefaultLanguage & " WHERE Topic_Nid =" & ToIdList(p_Topic_Nid) & " and  Assistant_Type ='" & Replace(p_Assistant_Type, "'", "''") & "'"
            Return m_ActiveConnection.ExecuteReader(sSQL, CommandBehavior.Default)
        Catch ex As Exception

        End Try
    End Function

    Public Function CAP_GetGoals(ByVal p_Indicators As String) As DataTable
        Dim sSQL As String = ""
        ' The query walks a three-level classification tree. IC1 is a root (parent -1), IC2 is its
        ' child reported as GOAL, and IC3 is IC2's child of type 'GL' reported as TARGET. IC3
        ' links through Indicator_Classifications_IUS to the IUS rows of the given indicators.
        sSQL = "SELECT DISTINCT IC2.IC_Name AS GOAL ,IC3.IC_Name AS TARGET,IUS.IUSNid "
        sSQL += " FROM " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " AS IC1," & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " AS IC2," & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " AS IC3," & m_userSelection.DataPrefix & "Indicator_Classifications_IUS AS ICIUS," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup AS IUS," & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " AS I WHERE IC1.IC_Parent_Nid = -1 AND IC3.IC_Parent_Nid=IC2.IC_Nid AND IC2.IC_Parent_Nid=IC1.IC_Nid AND IC3.IC_Nid=ICIUS.IC_Nid AND ICIUS.IUSNID=IUS.IUSNID AND IUS.Indicator_Nid=I.Indicator_Nid AND I.Indicator_Nid IN(" & ToIdList(p_Indicators) & ") AND IC3.IC_type='GL' ORDER BY IC2.IC_Name,IC3.IC_Name"
        Dim ds As DataSet = m_ActiveConnection.ExecuteDataset(sSQL)
        ' The table is copied before the DataSet is disposed, so the returned table stands on its
        ' own. Query errors are not caught here and reach the caller.
        CAP_GetGoals = ds.Tables(0).Copy()
        ds.Dispose()
        ds = Nothing
    End Function
    Public Function CAP_GetAreaName(ByVal p_AreaNid As Integer) As String
        Dim sSQL As String
        ' p_AreaNid is an Integer, so it is appended directly without ToIdList.
        sSQL = "SELECT DISTINCT Area_ID,Area_Name FROM " & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " WHERE Area_Nid=" & p_AreaNid
        Dim reader
        reader = m_ActiveConnection.ExecuteReader(sSQL, CommandBehavior.Default)
        Dim l_Area_Info As String
        ' Only the first row is read, giving "ID||Name". For example, Area_ID "A01" and Area_Name
        ' "North" give "A01||North". With no matching row the result is Nothing.
        While reader.read()
            l_Area_Info = reader.item("Area_ID").ToString & "||" & reader.item("Area_Name").ToString
            Exit While
        End While

        reader.close()
        reader = Nothing

        Return l_Area_Info

    End Function


    Public Function CAP_DataTimeBased(ByVal p_IUSNid As Integer, ByVal p_LowerDate As String, Optional ByVal p_UpperDate As String = "", Optional ByVal p_Ascending As Boolean = False) As System.Data.DataView


        Dim sSQL As String
        ' Areas come from m_userSelection.Areas, so an empty area selection makes ToIdList throw.
        ' The inner join on FootNote drops data rows whose Footnote_Nid has no footnote row.
        sSQL = "SELECT D.Data_Nid,D.Data_Value,D.Footnote_Nid,F.FootNote,T.TimePeriod FROM  " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " AS I," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup AS IUS," & m_userSelection.DataPrefix & "Data As D," & m_userSelection.DataPrefix & "FootNote" & m_userSelection.DefaultLanguage & " As F," & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " as A," & m_userSelection.DataPrefix & "Timeperiod AS T WHERE I.Indicator_NId=IUS.Indicator_NId AND IUS.IUSNId=D.IUSNId AND T.Timeperiod_NId=D.TimePeriod_NId AND A.Area_NId=D.Area_NId AND F.Footnote_NId=D.Footnote_NId AND IUS.IUSNid=" & p_IUSNid & " AND A.Area_Nid IN (" & ToIdList(m_userSelection.Areas) & ")"
        ' With no upper date, only the exact period p_LowerDate matches. Otherwise the range is
        ' inclusive and compared as text, so "2000" to "2005" includes both ends.
        If p_UpperDate.Length > 0 Then
            sSQL = sSQL & " AND T.Timeperiod>='" & Replace(p_LowerDate, "'", "''") & "' AND T.TimePeriod <='" & Replace(p_UpperDate, "'", "''") & "'"
        Else
            sSQL = sSQL & " AND T.Timeperiod='" & Replace(p_LowerDate, "'", "''") & "'"
        End If

        ' The default is newest first (DESC). Pass p_Ascending True for oldest first.
        If p_Ascending Then
            sSQL = sSQL & " ORDER BY T.TimePeriod ASC"
        Else
            sSQL = sSQL & " ORDER BY T.TimePeriod DESC"
        End If
        Return ExtractDataView(sSQL)
    End Function

    ''' <summary>
    ''' Each filter argument left empty adds no condition, so calling with no arguments scans all
    ''' data.
    ''' </summary>
    Public Function GetIUSTimePeriodWithMultipleSources(Optional sIndNids As String = "", Optional sIUSNIds As String = "", Optional sTimeperiods As String = "", Optional sAreaId As String = "") As IDataReader
        Dim sbSql As New System.Text.StringBuilder
        sbSql.Append(String.Format("SELECT D.IUSNID,D.Timeperiod_Nid,A.Area_Name,D.Area_Nid "))
        sbSql.Append(String.Format(" FROM {0}Data D, {0}Indicator_Unit_Subgroup IUS, {0}Area{1} A, ", m_userSelection.DataPrefix, m_userSelection.DefaultLanguage))
        sbSql.Append(String.Format(" {0}Timeperiod T ", m_userSelection.DataPrefix))
        sbSql.Append(String.Format(" WHERE D.IUSNID = IUS.IUSNId and D.Area_Nid=A.Area_Nid and D.Timeperiod_Nid=T.Timeperiod_Nid "))
        If sAreaId.Length > 0 Then sbSql.Append(String.Format(" AND D.AREA_NID IN ({0})", ToIdList(sAreaId)))
        If sTimeperiods.Length > 0 Then sbSql.Append(String.Format(" AND T.TIMEPERIOD IN ({0})", ToQuotedList(sTimeperiods)))
        If (sIndNids.Length <> 0) Then
            sbSql.Append(" AND IUS.Indicator_Nid IN (" + ToIdList(sIndNids) + ")")
        End If
        If (sIUSNIds.Length <> 0) Then
            sbSql.Append(" AND D.IUSNid IN (" + ToIdList(sIUSNIds) + ")")
        End If
        ' Grouping on IUS, time period and area keeps only combinations with more than one data
        ' row, meaning the same value point is stored more than once, for example under several
        ' sources.
        sbSql.Append(" GROUP BY D.IUSNID,D.Timeperiod_Nid,A.Area_Name,D.Area_Nid HAVING COUNT(D.IUSNID)>1")
        sbSql.Append(" ORDER BY D.IUSNID,D.Timeperiod_Nid ")
        Return m_ActiveConnection.ExecuteReader(sbSql.ToString(), CommandBehavior.Default)

    End Function
    ''' <summary>
    ''' GetGIDs only widens the column list with GIDs and Data_Nid. The joins and filters are the
    ''' same in both branches.
    ''' </summary>
    Public Function CAP_GetDataView(ByVal sAreaNid As String, Optional ByVal sIUSNIDs As String = "", Optional ByVal sTimePeriods As String = "", Optional ByVal OrderbyTimeperiod As Boolean = False, Optional ByVal GetGIDs As Boolean = False) As System.Data.DataView
        Dim sSQL As String
        If GetGIDs Then
            ' Rows need D.Source_Nid to be a classification (IC), and their IUS must be classified
            ' under a 'GL' target (ICA). That target's parent (ICB, returned as GOAL) must itself
            ' have a parent (ICC), and neither parent link may be -1.
            sSQL = "SELECT I.Indicator_NId,I.Indicator_Name,T.TimePeriod,D.Data_Value,D.FootNote_Nid,S.Subgroup_val ,U.Unit_Name,IC.IC_Nid,IC.IC_NAME,D.IUSNID, ICB.IC_Name AS 'GOAL',ICA.IC_Name AS 'TARGET',T.TimePeriod_Nid,ICIUS.RecommendedSource,D.Source_Nid,A.Area_Name,I.Indicator_GID,U.Unit_GID,S.Subgroup_Val_GID,A.Area_Gid,D.Data_Nid " & _
                    " FROM " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S," & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & m_userSelection.DataPrefix & "TimePeriod T," & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A," & m_userSelection.DataPrefix & "Data D ," & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC, " & m_userSelection.DataPrefix & "Indicator_Classifications_IUS ICIUS," & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " ICA," & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " ICB," & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " ICC WHERE A.Area_NId = D.Area_NId AND T.TimePeriod_NId = D.TimePeriod_NId AND IUS.IUSNId = D.IUSNID And I.Indicator_NId = IUS.Indicator_NId And U.Unit_NId = IUS.Unit_NId AND S.Subgroup_Val_NId = IUS.Subgroup_Val_NId AND D.Source_Nid=IC.IC_Nid AND ICA.IC_Nid = ICIUS.IC_Nid AND ICIUS.IUSNid = IUS.IUSNid AND ICA.IC_Type = 'GL' AND ICB.IC_Nid = ICA.IC_Parent_Nid  AND ICA.IC_Parent_Nid <> -1  AND ICC.IC_Nid = ICB.IC_Parent_Nid  AND ICB.IC_Parent_Nid <> -1 "
        Else
            sSQL = "SELECT I.Indicator_NId,I.Indicator_Name,T.TimePeriod,D.Data_Value,D.FootNote_Nid,S.Subgroup_val ,U.Unit_Name,IC.IC_Nid,IC.IC_NAME,D.IUSNID, ICB.IC_Name AS 'GOAL',ICA.IC_Name AS 'TARGET',T.TimePeriod_Nid,ICIUS.RecommendedSource,D.Source_Nid,A.Area_Name " & _
                    " FROM " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S," & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & m_userSelection.DataPrefix & "TimePeriod T," & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A," & m_userSelection.DataPrefix & "Data D ," & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC, " & m_userSelection.DataPrefix & "Indicator_Classifications_IUS ICIUS," & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " ICA," & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " ICB," & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " ICC WHERE A.Area_NId = D.Area_NId AND T.TimePeriod_NId = D.TimePeriod_NId AND IUS.IUSNId = D.IUSNID And I.Indicator_NId = IUS.Indicator_NId And U.Unit_NId = IUS.Unit_NId AND S.Subgroup_Val_NId = IUS.Subgroup_Val_NId AND D.Source_Nid=IC.IC_Nid AND ICA.IC_Nid = ICIUS.IC_Nid AND ICIUS.IUSNid = IUS.IUSNid AND ICA.IC_Type = 'GL' AND ICB.IC_Nid = ICA.IC_Parent_Nid  AND ICA.IC_Parent_Nid <> -1  AND ICC.IC_Nid = ICB.IC_Parent_Nid  AND ICB.IC_Parent_Nid <> -1 "
        End If
        ' ShowIUS decides whether the stored Indicators are matched as indicator ids or as IUS
        ' ids.
        If m_userSelection.Indicators.Length > 0 Then
            If Not m_userSelection.ShowIUS Then
                ' TrimEnd removes trailing commas first, because an empty last piece would fail
                ' ToIdList's integer parse. For example, "4,9," becomes "4,9".
                sSQL &= " AND IUS.Indicator_Nid in (" & ToIdList(m_userSelection.Indicators.TrimEnd(",")) & ") "
            Else
                sSQL &= " AND D.IUSNID in (" & ToIdList(m_userSelection.Indicators.TrimEnd(",")) & ")"
            End If
        End If

        If sIUSNIDs.Length <> 0 Then
            sSQL &= " AND D.IUSNID in (" & ToIdList(sIUSNIDs.TrimEnd(",")) & ")"
        End If
        If sTimePeriods.Length <> 0 Then
            sSQL &= " AND T.Timeperiod in (" & ToQuotedList(sTimePeriods.TrimEnd(",")) & ")"
        End If
        If sAreaNid.Length > 0 Then
            sSQL = sSQL & " AND D.Area_NId in (" & ToIdList(sAreaNid.TrimEnd(",")) & ")"
        End If
        ' The two orderings differ only in whether area or recommended source sorts right after
        ' the time period.
        If OrderbyTimeperiod Then
            sSQL = sSQL & " ORDER BY I.Indicator_Name,T.TimePeriod,A.Area_Name,ICIUS.RecommendedSource"
        Else
            sSQL = sSQL & " ORDER BY I.Indicator_Name,T.TimePeriod,ICIUS.RecommendedSource,A.Area_Name"
        End If
        'Queries in one process not running - use a separate connection
        m_ActiveConnection.Dispose()
        ' The field itself is replaced, so every later call on this instance uses the new
        ' connection built from the selection's server, database and credentials.
        m_ActiveConnection = Nothing


        m_ActiveConnection = New DataBase(m_userSelection.ServerType, m_userSelection.DbName, m_userSelection.Password, m_userSelection.DBSource, m_userSelection.UserName)
        Return m_ActiveConnection.ExtractDataView(sSQL)
    End Function

    ''' <summary>
    ''' returns the time list for which data is available 
    ''' </summary>
    ''' <returns>data reader</returns>
    Public Function GetTimeList(ByVal p_startDate As String, ByVal p_endDate As String) As IDataReader
        ' BETWEEN is inclusive and compares TimePeriod as text. Both bounds have their quotes
        ' doubled, and the newest period comes first.
        Dim sSQL As String = "SELECT TimePeriod_NId, TimePeriod FROM " & m_userSelection.DataPrefix & "TimePeriod WHERE ( TimePeriod BETWEEN '" & Replace(p_startDate, "'", "''") & "' AND '" & Replace(p_endDate, "'", "''") & "') ORDER BY TimePeriod DESC"
        Return m_ActiveConnection.ExecuteReader(sSQL, CommandBehavior.Default)
    End Function

    ''' <summary>
    ''' Splits on commas, trims each piece, parses it as an integer with invariant culture and
    ''' rejoins it. For example, " 3, 07 ,12" becomes "3,7,12". An empty or non-numeric piece,
    ''' including an empty input string, throws FormatException.
    ''' </summary>
    Private Function ToIdList(ByVal p_Ids As String) As String
        Dim l_Ids() As String = p_Ids.Split(","c)
        For i As Integer = 0 To l_Ids.Length - 1
            l_Ids(i) = Long.Parse(l_Ids(i).Trim(), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Next
        Return String.Join(",", l_Ids)
    End Function

    ''' <summary>
    ''' Each trimmed piece loses one pair of surrounding single quotes and has doubled quotes
    ''' undone. It is then re-escaped and wrapped in quotes. For example, "2000, '2001'" becomes
    ''' "'2000','2001'", and O'Neil becomes 'O''Neil'.
    ''' </summary>
    Private Function ToQuotedList(ByVal p_Values As String) As String
        Dim l_Values() As String = p_Values.Split(","c)
        For i As Integer = 0 To l_Values.Length - 1
            Dim l_Value As String = l_Values(i).Trim()
            If l_Value.Length >= 2 AndAlso l_Value.StartsWith("'") AndAlso l_Value.EndsWith("'") Then
                l_Value = l_Value.Substring(1, l_Value.Length - 2).Replace("''", "'")
            End If
            l_Values(i) = "'" & l_Value.Replace("'", "''") & "'"
        Next
        Return String.Join(",", l_Values)
    End Function
End Class
