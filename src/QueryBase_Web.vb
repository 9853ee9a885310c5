Imports DI5_DB
Imports System
Imports System.Text
Partial Public Class QueryBase_Web
    Implements IDisposable
    Private m_ActiveConnection As DataBase
    Private m_userSelection As UserSelections
    Private m_PagingRequired As Boolean
    Private m_Records, m_Pages As Integer
    Protected m_TreeLevel As Integer
    Private m_NumericDataOnly As Boolean = False
    ''' <summary>
    ''' Extra ORDER BY term that MainQuery appends only to the full-row query when no field list is
    ''' passed. It follows the user sort after a comma, or becomes the whole ORDER BY when there is
    ''' no user sort.
    ''' </summary>
    Public m_SortDataValue As String = ""
    Private m_TALMENEXDataNids As String = ""
    ''' <summary>
    ''' Shared, so one count is seen by every instance in the process. It starts at 1 until
    ''' something assigns it.
    ''' </summary>
    Private Shared _TotatRecordsCount As Integer = 1
    Public Sub New(ByVal p_UserSelection As UserSelections)
        m_userSelection = p_UserSelection
        ' Page numbers are one-based, so zero or negative input is set to 1. The change is made on
        ' the selections object itself, so the caller that passed it sees the corrected value too.
        If m_userSelection.PageNumber <= 0 Then m_userSelection.PageNumber = 1
        Dim typeOfServer As DBServerType = m_userSelection.ServerType
        ' Builds the connection from the server type, database name, password, source and user
        ' name carried by the selections.
        If IsNothing(m_ActiveConnection) Then
            m_ActiveConnection = New DataBase(typeOfServer, m_userSelection.DbName, m_userSelection.Password, m_userSelection.DBSource, m_userSelection.UserName)
        End If
    End Sub


    ''' <summary>
    ''' Disposes the connection and drops the selections reference. After this every query property
    ''' would throw on the Nothing selections, so no builder may be used on a disposed instance.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        m_ActiveConnection.Dispose()
        m_userSelection = Nothing
    End Sub

    ''' <summary>
    ''' When True, MainQuery adds the server-specific numeric test on D.Data_Value, so rows whose
    ''' value is not numeric drop out of every query it builds without explicit Data NIds.
    ''' </summary>
    Public Property IncludeNumericDataOnly() As Boolean
        Get
            Return m_NumericDataOnly
        End Get
        Set(ByVal value As Boolean)
            m_NumericDataOnly = value
        End Set
    End Property

    Public ReadOnly Property TreeLevels() As Integer
        Get
            ' m_TreeLevel >= 1 indicates that a Tree has been loaded
            Return m_TreeLevel
        End Get
    End Property

    ''' <summary>
    ''' Shared accessor over _TotatRecordsCount, so assigning it from one instance changes the value
    ''' that all instances read.
    ''' </summary>
    Public Shared Property TotalRecords() As Integer
        Get
            Return _TotatRecordsCount
        End Get
        Set(ByVal Value As Integer)
            _TotatRecordsCount = Value
        End Set
    End Property

    ''' <summary>
    ''' Getter with a side effect: a Nothing or empty Sort is replaced by "TimePeriod Desc" and
    ''' stored back in the selections. After this property has been read, MainQuery and later reads
    ''' also use that default.
    ''' </summary>
    Public ReadOnly Property Data_SortedColumns() As String
        Get
            If IsNothing(m_userSelection.Sort) Then m_userSelection.Sort = "TimePeriod Desc"
            If m_userSelection.Sort.Length <= 0 Then m_userSelection.Sort = "TimePeriod Desc"
            Return m_userSelection.Sort
        End Get
    End Property 'Data_SortedColumns

    ''' <summary>
    ''' Builds the main data SQL in one of two shapes. With bOnlyNIDs False it selects full rows,
    ''' joining data to indicator, unit, subgroup value, time, area, source and the four subgroup
    ''' dimension aliases. With True it selects only sNIDFields from data and IUS plus whatever
    ''' tables the sort terms need. A non-empty sDataNIds replaces all selection filters with that
    ''' Data_NId list.
    ''' </summary>
    Private ReadOnly Property MainQuery(Optional ByVal sDataNIds As String = "", Optional ByVal bOnlyNIDs As Boolean = False, Optional ByVal sNIDFields As String = "") As String
        Get
            Dim sql As String
            Dim bClassificationAdded As Boolean = False

            If Not bOnlyNIDs Then
                ' The IUSS, IU and ISG columns are server-specific concatenations. They form the
                ' same keys that the deleted-source, deleted-unit and deleted-subgroup exclusions
                ' further down compare against.
                sql = "SELECT " & _
                    "D.Data_NId,D.IUSNID,I.Indicator_NId,I.Indicator_Name,I.Indicator_Global,U.Unit_NId,U.Unit_Name,U.Unit_Global," & _
                    "S.Subgroup_Val_NId,S.Subgroup_Val,S.Subgroup_Val_Global,T.TimePeriod_NId,T.TimePeriod,A.Area_NId,A.Area_ID,A.Area_Name,A.Area_Global,A.Area_Level,IC.IC_Nid,IC.IC_Name,IC.IC_Global," & _
                    "D.Data_Value, " & DI5_DB.DataBase.GetConcatenatedValues("D.IUSNID,D.Source_Nid", m_userSelection.ServerType) & " As IUSS, " _
                    & DI5_DB.DataBase.GetConcatenatedValues("I.Indicator_NId,U.Unit_NId", m_userSelection.ServerType) & " As IU, " _
                    & DI5_DB.DataBase.GetConcatenatedValues("I.Indicator_NId,S.Subgroup_Val_NId", m_userSelection.ServerType) & " As ISG," & _
                    "Age.Subgroup_Name AS Subgroup_Age,Age.Subgroup_Global AS Subgroup_Age_Global,sex.Subgroup_Name AS Subgroup_Sex,sex.Subgroup_Global AS Subgroup_Sex_Global,location.Subgroup_Name AS Subgroup_Location,location.Subgroup_Global AS Subgroup_Location_Global,others.Subgroup_Name AS Subgroup_Others,others.Subgroup_Global AS Subgroup_Others_Global, " & _
                    "D.FootNote_Nid,D.Start_Date, D.End_Date, A.Area_Parent_NId FROM " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S," & _
                    m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," & _
                    m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & _
                    m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & _
                    m_userSelection.DataPrefix & "TimePeriod T," & _
                    m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A," & _
                    m_userSelection.DataPrefix & "Data D ," & _
                    m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC," & _
                    m_userSelection.DataPrefix & "Subgroup" & m_userSelection.DefaultLanguage & " as Age," & _
                    m_userSelection.DataPrefix & "Subgroup" & m_userSelection.DefaultLanguage & " as Sex," & _
                    m_userSelection.DataPrefix & "Subgroup" & m_userSelection.DefaultLanguage & " as Location," & _
                    m_userSelection.DataPrefix & "Subgroup" & m_userSelection.DefaultLanguage & " as Others " & _
                    " WHERE " & _
                    "A.Area_NId = D.Area_NId " & _
                    "AND T.TimePeriod_NId = D.TimePeriod_NId " & _
                    "AND IUS.IUSNId = D.IUSNID " & _
                    "And I.Indicator_NId = IUS.Indicator_NId " & _
                    "And U.Unit_NId = IUS.Unit_NId " & _
                    "AND S.Subgroup_Val_NId = IUS.Subgroup_Val_NId " & _
                    "AND D.Source_Nid=IC.IC_Nid" & _
                    " AND S.Subgroup_Val_Age = Age.Subgroup_NId AND S.Subgroup_Val_Sex = Sex.Subgroup_NId AND S.Subgroup_Val_Location = Location.Subgroup_NId" & _
                    " AND S.Subgroup_Val_Others = Others.Subgroup_NId "
            Else 'If bOnlyNIDs Then - All the DistinctRows Select queries should follow this format.
                ' A caller-supplied field list must end in whitespace, because "FROM" is appended
                ' directly after it; the default " D.Data_NId " does.
                If sNIDFields.Length = 0 Then sNIDFields = " D.Data_NId "
                ' Each comma-separated sort term, for example "Area_Name Asc", is cut at its first
                ' space and the column name is compared case-insensitively. Only the tables that
                ' the ORDER BY refers to are then joined into this lighter NId-only query.
                Dim sorts() As String = Split(m_userSelection.Sort, ",")
                Dim colsNeeded As String = ""
                Dim condi As String = ""
                Dim bAreaAdded As Boolean = False
                For iCnt As Integer = 0 To UBound(sorts)
                    Dim parts() As String = Split(Trim(sorts(iCnt)), " ")
                    Select Case parts(0).ToLower
                        Case "TimePeriod".ToLower
                            colsNeeded = colsNeeded & ", " & m_userSelection.DataPrefix & "TimePeriod T"
                            condi = condi & " AND T.TimePeriod_NId = D.TimePeriod_NId "
                        ' Area_ID and Area_Name both come from alias A. bAreaAdded stops a sort on
                        ' both, such as "Area_ID, Area_Name Desc", from adding the Area table and
                        ' its join twice.
                        Case "Area_ID".ToLower, "Area_Name".ToLower ':::- adding Area_ID for fiixing ERROR RELATED TO DUPLICATE RECORD-:::
                            If Not bAreaAdded Then
                                colsNeeded = colsNeeded & ", " & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A"
                                condi = condi & " AND A.Area_NId = D.Area_NId "
                                bAreaAdded = True
                            End If
                        Case "Indicator_Name".ToLower
                            colsNeeded = colsNeeded & ", " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I"
                            ' IUS and D are always in this branch's FROM list, so conditions on
                            ' IUS need no extra join.
                            condi = condi & " AND I.Indicator_NId = IUS.Indicator_NId "
                        Case "IC_Name".ToLower
                            colsNeeded = colsNeeded & ", " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC"
                            condi = condi & " AND D.Source_Nid=IC.IC_Nid "
                        Case "Unit_Name".ToLower
                            colsNeeded = colsNeeded & ", " & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U"
                            condi = condi & " AND U.Unit_NId = IUS.Unit_NId "
                        Case "Subgroup_Val".ToLower
                            colsNeeded = colsNeeded & ", " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S"
                            condi = condi & " AND S.Subgroup_Val_NId = IUS.Subgroup_Val_NId "
                    End Select
                Next iCnt
                ' For Sort "TimePeriod Desc, IC_Name" with the default fields this gives SELECT
                ' D.Data_NId FROM IUS and D plus TimePeriod T and the classifications table IC,
                ' with WHERE IUS.IUSNId = D.IUSNID AND T.TimePeriod_NId = D.TimePeriod_NId AND
                ' D.Source_Nid=IC.IC_Nid.
                sql = "SELECT " & sNIDFields & "FROM " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & m_userSelection.DataPrefix & "Data D " & colsNeeded & " WHERE IUS.IUSNId = D.IUSNID " & condi
            End If
            ' With explicit Data NIds, the indicator, area, time, filter, deletion and
            ' numeric-only criteria are all skipped and the method returns early. Only the
            ' full-row form gets an ORDER BY.
            If sDataNIds.Length > 0 Then
                ' If the sDataNIds are specified,then Concentrate ONLY on Them.
                sql &= " AND D.Data_NId in(" & sDataNIds & ")"
                If Not bOnlyNIDs Then ' Our FINAL SQL for getting Actual Data must be sorted.
                    ' GetAccurateSort converts the stored sort into the form the current server
                    ' type needs before it is appended.
                    If Not IsNothing(m_userSelection.Sort) AndAlso m_userSelection.Sort.Length > 0 Then sql &= " ORDER BY " & DataBase.GetAccurateSort(m_userSelection.Sort, m_userSelection.ServerType)
                End If
                Return sql 'Simply RETURN The QRY
            End If
            'If sDataNIds NOT SPECIFIED, then Construct Queries CONSIDERING VARIOUS CRITERIA
            If m_userSelection.Indicators.Length > 0 Then
                ' ShowIUS switches what Indicators holds. False means indicator NIds, matched
                ' through IUS; True means IUS NIds, matched on the data row. In both cases a
                ' trailing comma is trimmed, so "3,7," becomes "3,7".
                If Not m_userSelection.ShowIUS Then
                    sql &= " AND IUS.Indicator_Nid in (" & m_userSelection.Indicators.TrimEnd(",") & ") "
                Else
                    sql &= " AND D.IUSNID in (" & m_userSelection.Indicators.TrimEnd(",") & ")"
                End If
            End If
            If m_userSelection.Areas.Length > 0 Then sql &= " AND D.Area_NId in (" & m_userSelection.Areas & ")"
            If m_userSelection.Time.Length > 0 Then sql &= " AND D.Timeperiod_NId in (" & m_userSelection.Time & ")"
            ' Filters is inserted as a ready-made SQL predicate after AND.
            If m_userSelection.Filters.Length > 0 Then sql &= "AND " & m_userSelection.Filters
            ' Data_NIds listed in NormalDeleted are excluded one by one, whatever their indicator
            ' or source.
            If m_userSelection.NormalDeleted.Length > 0 Then sql &= " AND D.Data_Nid NOT IN (" & m_userSelection.NormalDeleted & ")"
            If m_userSelection.SourceDeleted.Length > 0 Then
                ' With FilterBySource, the list goes through ToNumericList and is matched to
                ' Source_Nid alone, which drops a source across every indicator. Otherwise
                ' ToQuotedList is used and the list is matched against the IUSNID+Source_Nid
                ' concatenation (the IUSS key), which drops the source only for the listed IUS
                ' rows.
                If m_userSelection.FilterBySource Then
                    sql &= " AND D.Source_Nid NOT IN (" & ToNumericList(m_userSelection.SourceDeleted) & ")"
                Else
                    sql &= " AND " & DI5_DB.DataBase.GetConcatenatedValues("D.IUSNID,D.Source_Nid", m_userSelection.ServerType) & " NOT IN (" & ToQuotedList(m_userSelection.SourceDeleted) & ")"
                End If
            End If
            If m_userSelection.SubgroupDeleted.Length > 0 Then
                ' Subgroups follow the same pattern. FilterBySubgroup gives a plain
                ' Subgroup_Val_NId exclusion across all indicators; otherwise the
                ' Indicator_NId+Subgroup_Val_NId key, the ISG column, excludes a subgroup per
                ' indicator.
                If m_userSelection.FilterBySubgroup Then
                    sql &= " AND IUS.Subgroup_Val_NId NOT IN (" & ToNumericList(m_userSelection.SubgroupDeleted) & ")"
                Else
                    sql &= " AND " & DI5_DB.DataBase.GetConcatenatedValues("IUS.Indicator_NId,IUS.Subgroup_Val_NId", m_userSelection.ServerType) & " NOT IN (" & ToQuotedList(m_userSelection.SubgroupDeleted) & ")"
                End If
            End If
            If m_userSelection.UnitDeleted.Length > 0 Then
                ' Units use the same two forms with the IU key, but UnitDeleted is inserted as
                ' given. It must therefore already be in the form the chosen comparison expects.
                If m_userSelection.FilterByUnit Then
                    sql &= " AND IUS.Unit_NId NOT IN (" & m_userSelection.UnitDeleted & ")"
                Else
                    sql &= " AND " & DI5_DB.DataBase.GetConcatenatedValues("IUS.Indicator_NId,IUS.Unit_NId", m_userSelection.ServerType) & " NOT IN (" & m_userSelection.UnitDeleted & ")"
                End If
            End If
            If m_NumericDataOnly Then sql &= " AND " & DI5_DB.DataBase.GetNumericValues("D.Data_Value", m_userSelection.ServerType)
            Dim bSortAdded As Boolean = False
            ' A field list containing COUNT( gets no ORDER BY, so an aggregate count query is not
            ' sorted on columns it neither selects nor groups.
            If (sNIDFields.ToLower.IndexOf("count(".ToLower) = -1) Then
                If Not IsNothing(m_userSelection.Sort) Then
                    If m_userSelection.Sort.Length > 0 Then
                        sql &= " ORDER BY " & DataBase.GetAccurateSort(m_userSelection.Sort, m_userSelection.ServerType)
                        bSortAdded = True
                    End If
                End If
            End If
            ' In the NId-only branch sNIDFields already received a default, so this extra sort
            ' reaches only the full-row query called without a field list.
            If sNIDFields.Length = 0 Then
                If m_SortDataValue.Length > 0 Then
                    If bSortAdded Then
                        sql &= "," & m_SortDataValue
                    Else
                        sql &= " ORDER BY " & m_SortDataValue
                    End If
                End If
            End If

            Return sql
        End Get
    End Property 'MainQuery(,bOnlyNIDs,sNIDFields)

    ''' <summary>
    ''' Reduces a data view to one Data_NId per IUS and area: the first row of each IUSNId/Area_NId
    ''' pair after sorting with TimePeriod descending. For rows (IUS 5, area 1, 2010, NId 10), (5,
    ''' 1, 2008, NId 7) and (5, 2, 2009, NId 12), the result is "10,12".
    ''' </summary>
    Private ReadOnly Property MRDQuery_New(ByVal _Dv As DataView) As String
        Get
            Dim IUSNid As Integer
            Dim Area_Nid As Integer
            Dim StrBuilder As New System.Text.StringBuilder
            ' Starting both at -1 makes the first row open a group, unless its IUSNId and Area_NId
            ' are both -1.
            IUSNid = -1 : Area_Nid = -1
            ' The grouping below depends on this order: equal IUSNId/Area_NId rows must be
            ' adjacent, with the top TimePeriod first. Setting Sort also reorders the caller's
            ' DataView.
            _Dv.Sort = " IUSNId, Area_NId, TimePeriod Desc "


            For Each _RowView As DataRowView In _Dv
                If IUSNid <> _RowView("IUSNId") Or Area_Nid <> _RowView("Area_NId") Then
                    IUSNid = _RowView("IUSNId")
                    Area_Nid = _RowView("Area_NId")
                    ' Only the first Data_NId of each group is appended, each followed by a comma
                    ' that is stripped below.
                    StrBuilder.Append(_RowView("Data_NId") & ",")
                End If

            Next
            Dim str As String = StrBuilder.ToString()
            ' Removes the trailing comma; an empty view returns an empty string.
            If str.Length > 0 Then str = str.Substring(0, str.Length - 1)
            Return str

        End Get
    End Property

    ''' <summary>
    ''' Lists distinct sources found in data within the current indicator, area and time selection,
    ''' together with the RecommendedSource flag from the classification-to-IUS link. Without
    ''' FilterBySource, rows are per IUS and source, matching the IUSS-key exclusion in MainQuery;
    ''' with it, rows are keyed by source alone.
    ''' </summary>
    Private ReadOnly Property SourceQuery() As String
        Get
            Dim sql As String = "SELECT DISTINCT "
            If Not m_userSelection.FilterBySource Then
                sql &= "D.IUSNID, D.Source_NId, I.Indicator_Name,I.indicator_Global,I.Indicator_Nid,U.Unit_Name,S.Subgroup_Val,U.Unit_Global,S.Subgroup_Val_Global"
            Else
                sql &= "D.Source_NId"
            End If
            ' The ICIUS join requires each IUS to be linked to that source in
            ' Indicator_Classifications_IUS. Data whose source has no such link is left out.
            sql &= ",IC.IC_Name,IC.IC_Global,ICIUS.RecommendedSource" & _
                " FROM " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC,"
            sql &= m_userSelection.DataPrefix & "Data D," & _
            m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S," & _
            m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & _
            m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," & _
            m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & _
            m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A," & _
            m_userSelection.DataPrefix & "TimePeriod T, " & _
            m_userSelection.DataPrefix & "Indicator_Classifications_IUS ICIUS" & _
            " WHERE S.Subgroup_Val_NId = IUS.Subgroup_Val_NId And IUS.Unit_NId = U.Unit_NId And" & _
            " IUS.Indicator_NId = I.Indicator_NId AND D.IUSNID = IUS.IUSNId AND IC.IC_NId = D.Source_NId AND D.Timeperiod_Nid=T.TimePeriod_Nid AND D.Area_Nid=A.Area_Nid AND IUS.IUSNId=ICIUS.IUSNId AND ICIUS.IC_NId=IC.IC_NId "
            ' Only the indicator, area and time selections apply here. Deletion lists, Filters and
            ' the numeric-only option are not used.
            If m_userSelection.Indicators.Length > 0 Then
                If Not m_userSelection.ShowIUS Then
                    sql = sql & " AND IUS.Indicator_Nid in (" & m_userSelection.Indicators & ") "
                Else
                    sql = sql & " AND D.IUSNID in (" & m_userSelection.Indicators & ")"
                End If
            End If
            If m_userSelection.Areas.Length > 0 Then sql = sql & " AND D.Area_NId in (" & m_userSelection.Areas & ")"
            If m_userSelection.Time.Length > 0 Then sql = sql & " AND D.Timeperiod_NId in (" & m_userSelection.Time & ")"
            Return sql
        End Get
    End Property 'SourceQuery

    ''' <summary>
    ''' Distinct indicators that have data within the current selection. IC, A and T are joined only
    ''' to require matching source, area and time rows.
    ''' </summary>
    Private ReadOnly Property IndicatorQuery() As String
        Get
            Dim sql As String = "SELECT DISTINCT I.Indicator_NId, I.Indicator_Name, I.Indicator_Global"
            sql &= " FROM " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC,"
            sql &= m_userSelection.DataPrefix & "Data D,"
            sql &= m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS,"
            sql &= m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I,"
            sql &= m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A,"
            sql &= m_userSelection.DataPrefix & "TimePeriod T" & _
            " WHERE IUS.Indicator_NId = I.Indicator_NId AND D.IUSNID = IUS.IUSNId AND IC.IC_NId = D.Source_NId AND D.Timeperiod_Nid=T.TimePEriod_Nid AND D.Area_Nid=A.Area_Nid"
            If m_userSelection.Indicators.Length > 0 Then
                If Not m_userSelection.ShowIUS Then
                    sql = sql & " AND IUS.Indicator_Nid in (" & m_userSelection.Indicators & ") "
                Else
                    sql = sql & " AND D.IUSNID in (" & m_userSelection.Indicators & ")"
                End If
            End If
            If m_userSelection.Areas.Length > 0 Then sql = sql & " AND D.Area_NId in (" & m_userSelection.Areas & ")"
            If m_userSelection.Time.Length > 0 Then sql = sql & " AND D.Timeperiod_NId in (" & m_userSelection.Time & ")"
            Return sql
        End Get
    End Property 'IndicatorQuery

    ''' <summary>
    ''' Subgroup counterpart of SourceQuery: rows are per indicator and subgroup value unless
    ''' FilterBySubgroup is set, matching the two forms of the SubgroupDeleted exclusion in
    ''' MainQuery.
    ''' </summary>
    Private ReadOnly Property SubgroupQuery() As String
        Get
            Dim sql As String = "SELECT DISTINCT "
            If Not m_userSelection.FilterBySubgroup Then
                sql &= "I.Indicator_NId, S.Subgroup_Val_NId, I.Indicator_Name, I.indicator_Global, I.Indicator_Nid,"
            Else
                sql &= "S.Subgroup_Val_NId,"
            End If
            sql &= "S.Subgroup_Val,S.Subgroup_Val_Global "
            sql &= " FROM " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC,"
            sql &= m_userSelection.DataPrefix & "Data D," & _
            m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S," & _
            m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & _
            m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," & _
            m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & _
            m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A," & _
            m_userSelection.DataPrefix & "TimePeriod T WHERE S.Subgroup_Val_NId = IUS.Subgroup_Val_NId AND IUS.Unit_NId = U.Unit_NId And IUS.Indicator_NId = I.Indicator_NId AND D.IUSNID = IUS.IUSNId AND IC.IC_NId = D.Source_NId AND D.Timeperiod_Nid=T.TimePEriod_Nid AND D.Area_Nid=A.Area_Nid"
            If m_userSelection.Indicators.Length > 0 Then
                If Not m_userSelection.ShowIUS Then
                    sql = sql & " AND IUS.Indicator_Nid in (" & m_userSelection.Indicators & ") "
                Else
                    sql = sql & " AND D.IUSNID in (" & m_userSelection.Indicators & ")"
                End If
            End If
            If m_userSelection.Areas.Length > 0 Then sql = sql & " AND D.Area_NId in (" & m_userSelection.Areas & ")"
            If m_userSelection.Time.Length > 0 Then sql = sql & " AND D.Timeperiod_NId in (" & m_userSelection.Time & ")"
            Return sql
        End Get
    End Property 'SubgroupQuery

    ''' <summary>
    ''' Unit counterpart of SourceQuery: rows are per indicator and unit unless FilterByUnit is set,
    ''' matching the two forms of the UnitDeleted exclusion in MainQuery.
    ''' </summary>
    Private ReadOnly Property UnitQuery() As String
        Get
            Dim sql As String = "SELECT DISTINCT "
            If Not m_userSelection.FilterByUnit Then
                sql &= "I.Indicator_NId, U.Unit_NId, I.Indicator_Name, I.indicator_Global, I.Indicator_Nid"
            Else
                sql &= "U.Unit_Nid"
            End If
            sql &= ",U.Unit_Name, U.Unit_Global"
            sql &= " FROM " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC,"
            sql &= m_userSelection.DataPrefix & "Data D," & _
            m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S," & _
            m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & _
            m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," & _
            m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & _
            m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A," & _
            m_userSelection.DataPrefix & "TimePeriod T WHERE S.Subgroup_Val_NId = IUS.Subgroup_Val_NId AND IUS.Unit_NId = U.Unit_NId And IUS.Indicator_NId = I.Indicator_NId AND D.IUSNID = IUS.IUSNId AND IC.IC_NId = D.Source_NId AND D.Timeperiod_Nid=T.TimePEriod_Nid AND D.Area_Nid=A.Area_Nid"
            If m_userSelection.Indicators.Length > 0 Then
                If Not m_userSelection.ShowIUS Then
                    sql = sql & " AND IUS.Indicator_Nid in (" & m_userSelection.Indicators & ") "
                Else
                    sql = sql & " AND D.IUSNID in (" & m_userSelection.Indicators & ")"
                End If
            End If
            If m_userSelection.Areas.Length > 0 Then sql = sql & " AND D.Area_NId in (" & m_userSelection.Areas & ")"
            If m_userSelection.Time.Length > 0 Then sql = sql & " AND D.Timeperiod_NId in (" & m_userSelection.Time & ")"
            Return sql
        End Get
    End Property 'UnitQuery

    Public ReadOnly Property PagingRequired() As Boolean
        Get
            Return m_PagingRequired
        End Get
    End Property

    Public ReadOnly Property Pages() As Integer
        Get
            Return m_Pages
        End Get
    End Property

    Public ReadOnly Property Records() As Integer
        Get
            Return m_Records
        End Get
    End Property

    Public Property UserSelections() As UserSelections
        Get
            Return m_userSelection
        End Get
        Set(ByVal value As UserSelections)
            m_userSelection = value
        End Set
    End Property

    ''' <summary>
    ''' Maps IUS global-ID keys to IUSNIds. Each key is Indicator_GId, Unit_GId and Subgroup_Val_GId
    ''' joined by the literal {#}, so p_IUSGIds must be a comma-separated list of quoted strings
    ''' such as 'IND{#}UNIT{#}SG'. The return value is whatever ExecuteReader gives on the instance
    ''' connection.
    ''' </summary>
    Public Function IUS_GetIUSNIdFromGIds(ByVal p_IUSGIds As String) As Object
        Dim sql As System.Text.StringBuilder
        sql = New System.Text.StringBuilder()

        ' The connector sits between column names in the list passed to GetConcatenatedValues, so
        ' '{#}' is concatenated as a literal between each pair of GIds.
        Dim gIDConnector As String = ",'{#}',"
        sql.Append("SELECT ")
        sql.Append("IUS.IUSNId,")
        sql.Append(DataBase.GetConcatenatedValues("I.Indicator_GId" & gIDConnector & "U.Unit_GId" & gIDConnector & "S.Subgroup_Val_GId", m_userSelection.ServerType))
        sql.Append(" AS IUSGId ")
        sql.Append(" FROM ")
        sql.Append(m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS, ")
        sql.Append(m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I, ")
        sql.Append(m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U, ")
        sql.Append(m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S")

        sql.Append(" WHERE ")
        sql.Append("IUS.Indicator_Nid = I.Indicator_NId AND ")
        sql.Append("IUS.Unit_Nid = U.Unit_NId AND ")
        sql.Append("IUS.Subgroup_Val_Nid = S.Subgroup_Val_NId AND ")

        ' Same expression as the selected IUSGId column, repeated because a SELECT alias cannot be
        ' referenced in WHERE.
        sql.Append(DataBase.GetConcatenatedValues("I.Indicator_GId" & gIDConnector & "U.Unit_GId" & gIDConnector & "S.Subgroup_Val_GId", m_userSelection.ServerType))
        sql.Append(" IN (")
        sql.Append(p_IUSGIds)
        sql.Append(")")

        ' Runs on m_ActiveConnection, so this call needs an instance that has not been disposed.
        Return m_ActiveConnection.ExecuteReader(sql.ToString(), CommandBehavior.Default)

    End Function
End Class
