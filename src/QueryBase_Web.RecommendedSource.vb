Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Math
Imports System.String
Imports System.Enum

Imports DI5_DB

Partial Public Class QueryBase_Web
    Implements IDisposable

    ''' <summary>
    ''' Builds and runs SQL that returns data values together with their indicator, unit, subgroup,
    ''' time, area, source, footnote and recommended-source details from a database whose table
    ''' names start with a DataPrefix. Tables that hold language-specific text also end with
    ''' DefaultLanguage. Each query is assembled by string concatenation from a UserSelections
    ''' object. Every non-empty selection list adds an AND ... IN or NOT IN clause.
    ''' getMainQueryWithRecommendedSource builds the text that MainQueryWithRecommendedSource runs,
    ''' and MDG_MRDQuery runs one grouping query and returns the text of a second. The public
    ''' methods that run queries through m_ActiveConnection first dispose it and open a new DataBase
    ''' from m_userSelection's server type, database name, password, source and user name, so that
    ''' field must already be set.
    ''' </summary>
    Private Function getMainQueryWithRecommendedSource(ByVal tempUserSelection As UserSelections, ByVal sort As String, Optional ByVal sDataNIds As String = "", Optional ByVal bOnlyNIDs As Boolean = False, Optional ByVal sNIDFields As String = "") As String
        Dim this_query As String
        ' bOnlyNIDs chooses between the full row query over ten tables and a slim query over Data
        ' and IUS that adds only the tables the sort columns need.
        If (bOnlyNIDs = False) Then
            ' Every dimension, including Footnote and the classification link ICIUS, is an inner
            ' join. A data row is returned only when its source is an IC row linked to its IUS in
            ' ICIUS and its Footnote_Nid exists in the footnote table. IUSS, IU and ISG are
            ' composite keys from GetConcatenatedValues; IUSS is the same IUS and source pair that
            ' SourceDeleted is compared against below.
            this_query = "SELECT D.Data_NId,D.IUSNID,I.Indicator_NId,I.Indicator_Name,I.Indicator_Global,U.Unit_NId,U.Unit_Name,U.Unit_Global,S.Subgroup_Val_NId,S.Subgroup_Val,S.Subgroup_Val_Global,T.TimePeriod_NId,T.TimePeriod,A.Area_NId,A.Area_ID,A.Area_Gid,A.Area_Name,A.Area_Global,A.Area_Level,IC.IC_Nid,IC.IC_Name,IC.IC_Global,D.Data_Value,D.Source_Nid, D.Data_Denominator,F.Footnote," & DI5_DB.DataBase.GetConcatenatedValues("D.IUSNID,D.Source_Nid", tempUserSelection.ServerType) & " As IUSS, " & DI5_DB.DataBase.GetConcatenatedValues("I.Indicator_NId,U.Unit_NId", tempUserSelection.ServerType) & " As IU, " & DI5_DB.DataBase.GetConcatenatedValues("I.Indicator_NId,S.Subgroup_Val_NId", tempUserSelection.ServerType) & " As ISG, S.Subgroup_Val_Age, S.Subgroup_Val_Location, S.Subgroup_Val_Sex, S.Subgroup_Val_Others, D.FootNote_Nid,  D.Start_Date, D.End_Date, A.Area_Parent_NId, I.Indicator_GId, U.Unit_GId, S.Subgroup_Val_GId,ICIUS.RecommendedSource  FROM " & tempUserSelection.DataPrefix & "Subgroup_Vals" & tempUserSelection.DefaultLanguage & " S," & tempUserSelection.DataPrefix & "Unit" & tempUserSelection.DefaultLanguage & " U," & tempUserSelection.DataPrefix & "Indicator" & tempUserSelection.DefaultLanguage & " I," & tempUserSelection.DataPrefix & "Footnote" & tempUserSelection.DefaultLanguage & " F," & tempUserSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & tempUserSelection.DataPrefix & "TimePeriod T," & tempUserSelection.DataPrefix & "Area" & tempUserSelection.DefaultLanguage & " A," & tempUserSelection.DataPrefix & "Data D ," & tempUserSelection.DataPrefix & "Indicator_Classifications" & tempUserSelection.DefaultLanguage & " IC," & tempUserSelection.DataPrefix & "Indicator_Classifications_IUS ICIUS  WHERE A.Area_NId = D.Area_NId AND T.TimePeriod_NId = D.TimePeriod_NId AND IUS.IUSNId = D.IUSNID And I.Indicator_NId = IUS.Indicator_NId And U.Unit_NId = IUS.Unit_NId AND S.Subgroup_Val_NId = IUS.Subgroup_Val_NId AND D.Source_Nid=IC.IC_Nid  AND IUS.IUSNId = ICIUS.IUSNId AND IC.IC_NID=ICIUS.IC_NID AND D.Footnote_Nid=F.Footnote_Nid "

        Else
            ' With no field list given, the slim query returns only D.Data_NId; the spaces around
            ' it keep it apart from SELECT and FROM.
            If (sNIDFields.Length = 0) Then
                sNIDFields = " D.Data_NId "
            End If
            Dim Sort_Wise_Split_Array As String()
            Dim Sort_Split_Array As String()
            ' The sort items come from tempUserSelection.Sort, not from the sort parameter. Each
            ' comma-separated item is trimmed and split on spaces, so only its column name is
            ' compared, case-insensitively. For "Area_Name ASC, TimePeriod DESC" the names are
            ' area_name and timeperiod, which add the Area and TimePeriod tables with their joins.
            Sort_Wise_Split_Array = Microsoft.VisualBasic.Split(tempUserSelection.Sort, ",")
            Dim strSortTables As String = ""
            Dim strWhereString As String = ""
            Dim bAreaTableFlag As Boolean = False
            Dim i As Integer
            ' A sort column that matches no Case adds no table or join.
            For i = 0 To UBound(Sort_Wise_Split_Array)
                Sort_Split_Array = Microsoft.VisualBasic.Split(Sort_Wise_Split_Array(i).Trim(), " ")
                Select Case Sort_Split_Array(0).ToLower
                    Case "TimePeriod".ToLower
                        strSortTables = strSortTables & ", " & tempUserSelection.DataPrefix & "TimePeriod T"
                        strWhereString = strWhereString & " AND T.TimePeriod_NId = D.TimePeriod_NId "
                    Case "Area_ID".ToLower, "Area_Name".ToLower
                        ' Area_ID and Area_Name come from the same table, so the flag stops a
                        ' second Area A from being added when both appear in the sort.
                        If bAreaTableFlag = False Then
                            strSortTables = strSortTables & ", " & tempUserSelection.DataPrefix & "Area" & tempUserSelection.DefaultLanguage & " A"
                            strWhereString = strWhereString & " AND A.Area_NId = D.Area_NId "
                            bAreaTableFlag = True
                        End If
                    Case "Indicator_Name".ToLower
                        strSortTables = strSortTables & ", " & tempUserSelection.DataPrefix & "Indicator" & tempUserSelection.DefaultLanguage & " I"
                        strWhereString = strWhereString & " AND I.Indicator_NId = IUS.Indicator_NId "
                    Case "IC_Name".ToLower
                        strSortTables = strSortTables & ", " & tempUserSelection.DataPrefix & "Indicator_Classifications" & tempUserSelection.DefaultLanguage & " IC"
                        strWhereString = strWhereString & " AND D.Source_Nid=IC.IC_Nid "
                    Case "Unit_Name".ToLower
                        strSortTables = strSortTables & ", " & tempUserSelection.DataPrefix & "Unit" & tempUserSelection.DefaultLanguage & " U"
                        strWhereString = strWhereString & " AND U.Unit_NId = IUS.Unit_NId "
                    Case "Subgroup_Val".ToLower
                        strSortTables = strSortTables & ", " & tempUserSelection.DataPrefix & "Subgroup_Vals" & tempUserSelection.DefaultLanguage & " S"
                        strWhereString = strWhereString & " AND S.Subgroup_Val_NId = IUS.Subgroup_Val_NId "
                End Select
            Next
            ' IUS and D are in every slim query, so the IUS-based joins added above for Indicator,
            ' Unit and Subgroup always have their other side present.
            this_query = "SELECT " & sNIDFields & "FROM " & tempUserSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & tempUserSelection.DataPrefix & "Data D " & strSortTables & " WHERE IUS.IUSNId = D.IUSNID " & strWhereString

        End If

        ' A non-empty sDataNIds names the rows directly, and the query returns right after this IN
        ' clause. Every selection filter, the numeric-only condition and the sort parameter are
        ' skipped. Only tempUserSelection.Sort, when set, orders the result.
        If sDataNIds.Length > 0 Then
            this_query = this_query & " AND D.Data_NId in(" & sDataNIds & ")" 'sort orders are intentionally ignored for sdatanids 
            If Not IsNothing(tempUserSelection.Sort) Then
                If tempUserSelection.Sort.Length > 0 Then
                    ' GetAccurateSort is given m_userSelection's server type, while the rest of
                    ' this query uses tempUserSelection's.
                    this_query = this_query & " ORDER BY " & DI5_DB.DataBase.GetAccurateSort(tempUserSelection.Sort, m_userSelection.ServerType)
                End If
            End If
            Return this_query
        End If

        '''EXTRACT FILTERED INDICATIORS
        If tempUserSelection.Indicators.Length > 0 Then
            ' ShowIUS decides what the Indicators list holds: indicator NIds matched on IUS, or
            ' IUS NIds matched on D.IUSNID. TrimEnd drops trailing commas, so "4,9," becomes
            ' "4,9".
            If Not tempUserSelection.ShowIUS Then
                this_query = this_query & " AND IUS.Indicator_Nid in (" & tempUserSelection.Indicators.TrimEnd(",") & ") "
            Else
                this_query = this_query & " AND D.IUSNID in (" & tempUserSelection.Indicators.TrimEnd(",") & ")"
            End If

        End If
        '''EXTRACT FILTERED AREAS
        If tempUserSelection.Areas.Length > 0 Then
            this_query = this_query & " AND D.Area_NId in (" & tempUserSelection.Areas.TrimEnd(",") & ")"
        End If

        '''EXTRACT FILTERED TIMES
        If tempUserSelection.Time.Length > 0 Then
            this_query = this_query & " AND D.Timeperiod_NId in (" & tempUserSelection.Time.TrimEnd(",") & ")"
        End If

        If tempUserSelection.Filters.Length > 0 Then
            ' Filters goes in as raw SQL after AND, so it must be a complete condition on the
            ' aliases used in this query.
            this_query = this_query & "AND " & tempUserSelection.Filters

        End If
        ' NormalDeleted is a list of Data_NId values to leave out of the result.
        If tempUserSelection.NormalDeleted.Length > 0 Then
            this_query = this_query & " AND D.Data_Nid NOT IN (" & tempUserSelection.NormalDeleted & ")"
        End If
        ' Without FilterBySource, SourceDeleted entries are matched as IUS and source pairs
        ' against the same concatenated expression as IUSS, after ToQuotedList. With
        ' FilterBySource they are bare source NIds passed through ToNumericList.
        If tempUserSelection.SourceDeleted.Length > 0 Then
            If Not tempUserSelection.FilterBySource Then
                this_query = this_query & " AND " & DI5_DB.DataBase.GetConcatenatedValues("D.IUSNID,D.Source_Nid", tempUserSelection.ServerType) & " NOT IN (" & ToQuotedList(tempUserSelection.SourceDeleted) & ")"
            Else
                this_query = this_query & " AND D.Source_Nid NOT IN (" & ToNumericList(tempUserSelection.SourceDeleted) & ")"
            End If
        End If
        ' Subgroups follow the same pattern: indicator and subgroup pairs against a concatenated
        ' key, or bare subgroup NIds.
        If tempUserSelection.SubgroupDeleted.Length > 0 Then
            If Not tempUserSelection.FilterBySubgroup Then
                this_query = this_query & " AND " & DI5_DB.DataBase.GetConcatenatedValues("IUS.Indicator_NId,IUS.Subgroup_Val_NId", tempUserSelection.ServerType) & " NOT IN (" & ToQuotedList(tempUserSelection.SubgroupDeleted) & ")"
            Else
                this_query = this_query & " AND IUS.Subgroup_Val_NId NOT IN (" & ToNumericList(tempUserSelection.SubgroupDeleted) & ")"
            End If

        End If
        ' UnitDeleted is inserted as it stands in both branches, unlike the source and subgroup
        ' lists. The caller must therefore pass it already quoted for the pair form, or numeric
        ' for the unit form.
        If tempUserSelection.UnitDeleted.Length > 0 Then
            If Not tempUserSelection.FilterByUnit Then
                this_query = this_query & " AND " & DI5_DB.DataBase.GetConcatenatedValues("IUS.Indicator_NId,IUS.Unit_NId", tempUserSelection.ServerType) & " NOT IN (" & tempUserSelection.UnitDeleted & ")"
            Else
                this_query = this_query & " AND IUS.Unit_NId NOT IN (" & tempUserSelection.UnitDeleted & ")"
            End If

        End If
        ' m_NumericDataOnly adds the server-specific condition that GetNumericValues returns for
        ' D.Data_Value.
        If m_NumericDataOnly = True Then
            this_query = this_query & " AND " & DI5_DB.DataBase.GetNumericValues("D.Data_Value", tempUserSelection.ServerType)
        End If

        ' ORDER BY is appended last, after all the AND clauses, and only for a non-empty sort.
        If Not IsNothing(sort) Then
            If sort.Length > 0 Then
                this_query = this_query & " ORDER BY " & DI5_DB.DataBase.GetAccurateSort(sort, m_userSelection.ServerType)
            End If
        End If

        Return this_query

    End Function

    ''' <summary>
    ''' Builds the text through getMainQueryWithRecommendedSource and runs it on a fresh connection.
    ''' The connection is opened from m_userSelection while the table names come from
    ''' tempUserSelection, so both must refer to the same database.
    ''' </summary>
    Public Function MainQueryWithRecommendedSource(ByVal tempUserSelection As UserSelections, ByVal sortString As String, Optional ByVal sDataNIds As String = "", Optional ByVal bOnlyNIDs As Boolean = False, Optional ByVal sNIDFields As String = "") As System.Data.DataSet
        Dim this_query As String = getMainQueryWithRecommendedSource(tempUserSelection, sortString, sDataNIds, bOnlyNIDs, sNIDFields)
        ' m_ActiveConnection must not be Nothing here, since Dispose is called on it
        ' unconditionally. The new DataBase remains in m_ActiveConnection after the call.
        m_ActiveConnection.Dispose()
        m_ActiveConnection = Nothing
        m_ActiveConnection = New DataBase(m_userSelection.ServerType, m_userSelection.DbName, m_userSelection.Password, m_userSelection.DBSource, m_userSelection.UserName)
        Return m_ActiveConnection.ExecuteDataset(this_query)


    End Function
    ''' <summary>
    ''' Runs any SQL text, using the same dispose-and-recreate step before executing.
    ''' </summary>
    Public Function ExecuteDataset(ByVal query As String) As System.Data.DataSet
        m_ActiveConnection.Dispose()
        m_ActiveConnection = Nothing
        m_ActiveConnection = New DataBase(m_userSelection.ServerType, m_userSelection.DbName, m_userSelection.Password, m_userSelection.DBSource, m_userSelection.UserName)
        Return m_ActiveConnection.ExecuteDataset(query)
    End Function


    ''' <summary>
    ''' This getter runs a query rather than just returning a value. For each IUS and area under the
    ''' selection filters, it finds the maximum TimePeriod. It then returns a second SQL text that
    ''' selects the Data_Nid of the rows at those time periods.
    ''' </summary>
    Public ReadOnly Property MDG_MRDQuery(ByVal userSelectionObj As UserSelections) As String
        Get
            Dim this_query As String
            ' DISTINCT together with GROUP BY D.IUSNID, D.Area_Nid gives one row per pair. Max
            ' works on the T.TimePeriod value itself, not on its NId.
            this_query = "SELECT DISTINCT Max(T.TimePeriod) AS TIMEPERIOD, D.IUSNID, D.Area_Nid FROM " & " " & userSelectionObj.DataPrefix & "Data D," & userSelectionObj.DataPrefix & "TimePeriod T "
            this_query = this_query & ", " & userSelectionObj.DataPrefix & "Indicator_Unit_Subgroup IUS "
            this_query = this_query & " WHERE D.TimePeriod_Nid = T.TimePeriod_Nid AND IUS.IUSNID=D.IUSNID "

            '''EXTRACT FILTERED INDICATIORS
            If userSelectionObj.Indicators.Length > 0 Then
                ' These lists are used without TrimEnd, so they must arrive without a trailing
                ' comma. This query applies no Filters clause and no numeric-only condition.
                If Not userSelectionObj.ShowIUS Then
                    this_query = this_query & " AND IUS.Indicator_NId in (" & userSelectionObj.Indicators & ") "
                Else
                    this_query = this_query & " AND D.IUSNID in (" & userSelectionObj.Indicators & ")"

                End If
            End If
            '''EXTRACT FILTERED AREAS
            If userSelectionObj.Areas.Length > 0 Then
                this_query = this_query & " AND D.Area_NId in (" & userSelectionObj.Areas & ")"
            End If

            '''EXTRACT FILTERED TIMES
            If userSelectionObj.Time.Length > 0 Then
                this_query = this_query & " AND D.Timeperiod_NId in (" & userSelectionObj.Time & ")"
            End If
            If userSelectionObj.NormalDeleted.Length > 0 Then
                this_query = this_query & " AND D.Data_Nid NOT IN (" & userSelectionObj.NormalDeleted & ")"
            End If
            If userSelectionObj.SourceDeleted.Length > 0 Then
                If Not userSelectionObj.FilterBySource Then
                    this_query = this_query & " AND " & DI5_DB.DataBase.GetConcatenatedValues("D.IUSNID,D.Source_Nid", userSelectionObj.ServerType) & " NOT IN (" & ToQuotedList(userSelectionObj.SourceDeleted) & ")"
                Else
                    this_query = this_query & " AND D.Source_Nid NOT IN (" & ToNumericList(userSelectionObj.SourceDeleted) & ")"
                End If
            End If
            If userSelectionObj.SubgroupDeleted.Length > 0 Then
                If Not userSelectionObj.FilterBySubgroup Then
                    this_query = this_query & " AND " & DI5_DB.DataBase.GetConcatenatedValues("IUS.Indicator_NId,IUS.Subgroup_Val_NId", userSelectionObj.ServerType) & " NOT IN (" & ToQuotedList(userSelectionObj.SubgroupDeleted) & ")"
                Else
                    this_query = this_query & " AND IUS.Subgroup_Val_NId NOT IN (" & ToNumericList(userSelectionObj.SubgroupDeleted) & ")"
                End If

            End If

            If userSelectionObj.UnitDeleted.Length > 0 Then
                If Not userSelectionObj.FilterByUnit Then
                    this_query = this_query & " AND " & DI5_DB.DataBase.GetConcatenatedValues("IUS.Indicator_NId,IUS.Unit_NId", userSelectionObj.ServerType) & " NOT IN (" & userSelectionObj.UnitDeleted & ")"
                Else
                    this_query = this_query & " AND IUS.Unit_NId NOT IN (" & userSelectionObj.UnitDeleted & ")"
                End If
            End If

            this_query = this_query & " GROUP BY D.IUSNID,D.Area_Nid"
            ' This round trip goes through this class's own ExtractDataView, not through
            ' m_ActiveConnection directly.
            Dim dataView As DataView = ExtractDataView(this_query)
            Dim sDatanids As String = ""
            For Each dr As DataRowView In dataView
                ' Each key joins the time period, the IUS NId and the area NId with underscores,
                ' in the same order as the concatenation in the second query.
                sDatanids = sDatanids & ",'" & dr("TimePeriod").ToString & "_" & dr("IUSNID").ToString & "_" & dr("Area_Nid").ToString & "'" '7889_1_36','8163_1_34'
            Next

            ' Mid from position 2 drops the leading comma. With no rows, the list becomes '' so
            ' the IN clause is never empty.
            If sDatanids.Length > 0 Then
                sDatanids = Mid(sDatanids, 2)
            Else
                sDatanids = "''"
            End If
            ' Matching is by text: TimePeriod, IUSNID and Area_NId are cast to strings and
            ' concatenated, and a Data_Nid is returned only when that text equals one of the keys
            ' above. Several rows at the same time, IUS and area, such as rows from different
            ' sources, all match the same key.
            this_query = "SELECT D.Data_Nid " & " FROM  " & userSelectionObj.DataPrefix & "Data D," & userSelectionObj.DataPrefix & "TimePeriod T " & " WHERE D.TimePeriod_Nid = T.TimePeriod_Nid AND " & DI5_DB.DataBase.GetConcatenatedValues(DI5_DB.DataBase.TypeCastToString("T.TimePeriod", m_userSelection.ServerType) & "," & DI5_DB.DataBase.TypeCastToString("D.IUSNID", m_userSelection.ServerType) & "," & DI5_DB.DataBase.TypeCastToString("D.Area_NId", m_userSelection.ServerType), m_userSelection.ServerType) & " in (" & sDatanids & ")"

            Return this_query
        End Get
    End Property

    ''' <summary>
    ''' Lists the time period, IUS and source of each data row whose source is marked as recommended
    ''' for that IUS in ICIUS, meaning RecommendedSource is not 0. An empty area or time list skips
    ''' that filter. No indicator list, deleted list or other selection setting is applied.
    ''' </summary>
    Public Function CAP_GetRecommendSource(ByVal sAreaNids As String, Optional ByVal sTimeperiodNids As String = "") As Data.DataView


        Dim this_query As String
        this_query = "SELECT  D.TimePeriod_NId, D.IUSNID,D.Source_NId FROM " & _
                     m_userSelection.DataPrefix & "Indicator_Classifications_IUS ICIUS," & _
                     m_userSelection.DataPrefix & "Data D  WHERE ICIUS.IC_Nid = D.Source_NId AND ICIUS.IUSNid = D.IUSNid"

        this_query = this_query & " AND ICIUS.RecommendedSource <> 0 "

        If sAreaNids.Length > 0 Then
            this_query = this_query & " AND D.Area_NId in (" & sAreaNids & ")"
        End If


        If sTimeperiodNids.Length > 0 Then
            this_query = this_query & " AND D.Timeperiod_NId in (" & sTimeperiodNids & ")"
        End If


        m_ActiveConnection.Dispose()
        m_ActiveConnection = Nothing
        m_ActiveConnection = New DataBase(m_userSelection.ServerType, m_userSelection.DbName, m_userSelection.Password, m_userSelection.DBSource, m_userSelection.UserName)
        Return m_ActiveConnection.ExtractDataView(this_query)
    End Function

    Public Function Data_CAPGetFilteredDataView_Fast_NEW(Optional ByVal all As Boolean = False) As DataView

        Dim this_query As String

        ' ICA is a 'GL' classification linked to the IUS through ICIUS and shown as TARGET; ICB is
        ' its parent, shown as GOAL; ICC is the grandparent. ICC is joined only so that rows whose
        ' chain stops early, with a parent of -1, drop out. ICIUS here links to ICA, not to the
        ' data source IC, so RecommendedSource comes from that link. A data row repeats once for
        ' each qualifying GL classification of its IUS.
        this_query = "SELECT I.Indicator_NId,I.Indicator_Name,T.TimePeriod,D.Data_Value,D.FootNote_Nid,S.Subgroup_val ,U.Unit_Name,IC.IC_Nid,IC.IC_NAME,D.IUSNID, ICB.IC_Name AS 'GOAL',ICA.IC_Name AS 'TARGET',ICIUS.RecommendedSource,T.TimePeriod_Nid,D.Source_Nid,A.Area_Name  FROM " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S," & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & m_userSelection.DataPrefix & "TimePeriod T," & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A," & m_userSelection.DataPrefix & "Data D ," & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC, " & m_userSelection.DataPrefix & "Indicator_Classifications_IUS ICIUS," & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " ICA," & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " ICB," & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " ICC WHERE A.Area_NId = D.Area_NId AND T.TimePeriod_NId = D.TimePeriod_NId AND IUS.IUSNId = D.IUSNID And I.Indicator_NId = IUS.Indicator_NId And U.Unit_NId = IUS.Unit_NId AND S.Subgroup_Val_NId = IUS.Subgroup_Val_NId AND D.Source_Nid=IC.IC_Nid AND ICA.IC_Nid = ICIUS.IC_Nid AND ICIUS.IUSNid = IUS.IUSNid AND ICA.IC_Type = 'GL' AND ICB.IC_Nid = ICA.IC_Parent_Nid  AND ICA.IC_Parent_Nid <> -1  AND ICC.IC_Nid = ICB.IC_Parent_Nid  AND ICB.IC_Parent_Nid <> -1 "
        '''EXTRACT FILTERED INDICATIORS
        If m_userSelection.Indicators.Length > 0 Then
            If Not m_userSelection.ShowIUS Then
                this_query = this_query & " AND IUS.Indicator_Nid in (" & m_userSelection.Indicators.TrimEnd(",") & ") "
            Else
                this_query = this_query & " AND D.IUSNID in (" & m_userSelection.Indicators.TrimEnd(",") & ")"
            End If

        End If
        '''EXTRACT FILTERED AREAS
        If m_userSelection.Areas.Length > 0 Then
            ' Areas is not passed through TrimEnd here, unlike Indicators and Time.
            this_query = this_query & " AND D.Area_NId in (" & m_userSelection.Areas & ")"
        End If

        '''EXTRACT FILTERED TIMES
        If m_userSelection.Time.Length > 0 Then
            this_query = this_query & " AND D.Timeperiod_NId in (" & m_userSelection.Time.TrimEnd(",") & ")"
        End If

        ' TARGET is the alias of ICA.IC_Name, so rows are ordered by target, then goal, indicator,
        ' IUS and the recommended flag.
        this_query = this_query & " ORDER BY TARGET ASC,ICB.IC_Name,I.Indicator_Nid,D.IUSNID,ICIUS.RecommendedSource"

        m_ActiveConnection.Dispose()
        m_ActiveConnection = Nothing
        m_ActiveConnection = New DataBase(m_userSelection.ServerType, m_userSelection.DbName, m_userSelection.Password, m_userSelection.DBSource, m_userSelection.UserName)
        Return m_ActiveConnection.ExtractDataView(this_query)



    End Function

    ''' <summary>
    ''' Collects the distinct footnote NIds and texts used by data rows under the indicator, area
    ''' and time selection. Because every dimension is joined, a row counts only when all of its
    ''' dimension records exist.
    ''' </summary>
    Public Function GetDistinctFootnote_NIDs() As System.Data.DataView

        Dim this_query As String

        this_query = "SELECT DISTINCT D.FootNote_Nid,F.Footnote FROM " & m_userSelection.DataPrefix & "FootNote" & m_userSelection.DefaultLanguage & " F," & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S," & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & m_userSelection.DataPrefix & "TimePeriod T," & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A," & m_userSelection.DataPrefix & "Data D ," & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC  WHERE F.FootNote_Nid=D.FootNote_Nid and A.Area_NId = D.Area_NId AND T.TimePeriod_NId = D.TimePeriod_NId AND IUS.IUSNId = D.IUSNID And I.Indicator_NId = IUS.Indicator_NId And U.Unit_NId = IUS.Unit_NId AND S.Subgroup_Val_NId = IUS.Subgroup_Val_NId AND D.Source_Nid=IC.IC_Nid"

        '''EXTRACT FILTERED INDICATIORS
        If m_userSelection.Indicators.Length > 0 Then
            If Not m_userSelection.ShowIUS Then
                this_query = this_query & " AND IUS.Indicator_Nid in (" & m_userSelection.Indicators.TrimEnd(",") & ") "
            Else
                this_query = this_query & " AND D.IUSNID in (" & m_userSelection.Indicators.TrimEnd(",") & ")"
            End If

        End If
        '''EXTRACT FILTERED AREAS
        If m_userSelection.Areas.Length > 0 Then
            this_query = this_query & " AND D.Area_NId in (" & m_userSelection.Areas.TrimEnd(",") & ")"
        End If

        '''EXTRACT FILTERED TIMES
        If m_userSelection.Time.Length > 0 Then
            this_query = this_query & " AND D.Timeperiod_NId in (" & m_userSelection.Time.TrimEnd(",") & ")"
        End If

        ' Results are ordered by footnote NId; the deleted lists, Filters and the numeric-only
        ' setting are not applied here.
        this_query = this_query & " ORDER BY D.FootNote_Nid"

        m_ActiveConnection.Dispose()
        m_ActiveConnection = Nothing
        m_ActiveConnection = New DataBase(m_userSelection.ServerType, m_userSelection.DbName, m_userSelection.Password, m_userSelection.DBSource, m_userSelection.UserName)
        Return m_ActiveConnection.ExtractDataView(this_query)

    End Function


End Class
