Imports DI5_DB
Imports DI5_DB.DataBase
Imports System.Text
Imports System.Data.OleDb

Partial Public Class QueryBase
    Implements IDisposable

#Region "Member Variables"
    ''' <summary>
    ''' Backs IncludeNumericDataOnly. When True, MainQuery and MainQueryWithRecommendedSource add
    ''' the GetNumericValues condition on D.Data_Value.
    ''' </summary>
    Private m_NumericDataOnly As Boolean = False
#End Region

#Region "Constructor/Destructor"

    'Constructors
    Public Sub New(ByVal p_UserSelection As UserSelections)
        MyBase.New()

        m_userSelection = p_UserSelection

        'Make sure we are on page 1 when a new selection is made
        If m_userSelection.PageNumber <= 0 Then
            m_userSelection.PageNumber = 1
        End If

        ' The connection is built from the selection's server type, database name, password,
        ' source and user name. Later queries reuse it unless a method replaces it.
        If IsNothing(m_ActiveConnection) Then
            m_ActiveConnection = New DataBase(m_userSelection.ServerType, m_userSelection.DbName, m_userSelection.Password, m_userSelection.DBSource, m_userSelection.UserName)
        End If

    End Sub

    ''' <summary>
    ''' Explicit call to dispose database connections
    ''' </summary>
    ''' <remarks>Call instead of finalise</remarks>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' After Dispose the selection reference is cleared, so members that read m_userSelection
        ' can no longer be used on this instance.
        m_ActiveConnection.Dispose()
        m_userSelection = Nothing
    End Sub

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Gets and Sets if the generated query should only return numeric data
    ''' </summary>
    Public Property IncludeNumericDataOnly() As Boolean
        Get
            Return m_NumericDataOnly
        End Get
        Set(ByVal Value As Boolean)
            m_NumericDataOnly = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets the number of Tree levels
    ''' </summary>
    ''' <returns>Tree Level</returns>
    Public ReadOnly Property TreeLevels() As Integer
        Get
            Return m_TreeLevel
        End Get
    End Property

    ''' <summary>
    ''' Gets the columns name that the data should be sorted on after selection
    ''' </summary>
    ''' <returns>Sorted Columns</returns>
    Public ReadOnly Property Data_SortedColumns() As String
        Get
            ' A missing or empty sort is replaced by "TimePeriod Desc" and written back to the
            ' selection. Once this property has been read, ORDER BY clauses built from
            ' m_userSelection.Sort use that default too.
            If IsNothing(m_userSelection.Sort) Then
                m_userSelection.Sort = "TimePeriod Desc"
            End If
            If m_userSelection.Sort.Length <= 0 Then
                m_userSelection.Sort = "TimePeriod Desc"
            End If
            Return m_userSelection.Sort
        End Get
    End Property
#End Region

#Region "Query Creation properties"

    ''' <summary>
    ''' Builds the main data query text in one of two modes. In full mode (bOnlyNIDs False) it joins
    ''' Data to the indicator, unit, subgroup, time, area and source tables. It returns names, GIds,
    ''' value, subgroup dimension ids and three keys from GetConcatenatedValues: IUSS (IUS+source),
    ''' IU (indicator+unit) and ISG (indicator+subgroup). In NID-only mode it returns just
    ''' sNIDFields and joins only the tables the sort needs. Data_GetNotesDataView_Fast uses NID
    ''' mode to order ids and full mode to fetch a page.
    ''' </summary>
    Private ReadOnly Property MainQuery(Optional ByVal sDataNIds As String = "", Optional ByVal bOnlyNIDs As Boolean = False, Optional ByVal sNIDFields As String = "") As String
        Get
            Dim strQuery As String
            If bOnlyNIDs = False Then
                'NEW SQL for no FOOTNOTES but INDICATOR_CLASSIFICATION_TYPE
                strQuery = "SELECT D.Data_NId,D.IUSNID,I.Indicator_NId,I.Indicator_Name,I.Indicator_Global,U.Unit_NId,U.Unit_Name,U.Unit_Global,S.Subgroup_Val_NId,S.Subgroup_Val,S.Subgroup_Val_Global,T.TimePeriod_NId,T.TimePeriod,A.Area_NId,A.Area_ID,A.Area_Name,A.Area_Global,A.Area_Level,IC.IC_Nid,IC.IC_Name,IC.IC_Global,D.Data_Value, D.Data_Denominator," & _
                        GetConcatenatedValues("D.IUSNID,D.Source_Nid", m_userSelection.ServerType) & " As IUSS, " & _
                        GetConcatenatedValues("I.Indicator_NId,U.Unit_NId", m_userSelection.ServerType) & " As IU, " & _
                        GetConcatenatedValues("I.Indicator_NId,S.Subgroup_Val_NId", m_userSelection.ServerType) & " As ISG, S.Subgroup_Val_Age, S.Subgroup_Val_Location, S.Subgroup_Val_Sex, S.Subgroup_Val_Others, D.FootNote_Nid,  D.Start_Date, D.End_Date, A.Area_Parent_NId, I.Indicator_GId, U.Unit_GId, S.Subgroup_Val_GId" & _
                        " FROM " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S," & _
                         m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," & _
                         m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & _
                         m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & _
                         m_userSelection.DataPrefix & "TimePeriod T," & _
                         m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A," & _
                         m_userSelection.DataPrefix & "Data D ," & _
                         m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC  WHERE A.Area_NId = D.Area_NId AND T.TimePeriod_NId = D.TimePeriod_NId AND IUS.IUSNId = D.IUSNID And I.Indicator_NId = IUS.Indicator_NId And U.Unit_NId = IUS.Unit_NId AND S.Subgroup_Val_NId = IUS.Subgroup_Val_NId AND D.Source_Nid=IC.IC_Nid "
            Else
                'ONLY NIDs are being selected so do even quicker code
                If sNIDFields.Length = 0 Then sNIDFields = " D.Data_NId "

                ' The default field list " D.Data_NId " keeps its surrounding spaces because it is
                ' joined directly to "FROM" below.
                Dim strSplit() As String
                Dim vSplit() As String
                Dim strSortTable As String = ""
                Dim strSortCriteria As String = ""
                Dim bAddedArea As Boolean = False
                Dim iPointer As Integer


                ' Sort is split on commas, and the first word of each term, compared
                ' case-insensitively, picks the table to join. For example, "Area_Name Asc,
                ' TimePeriod Desc" adds the Area and TimePeriod joins. Names not listed here add
                ' nothing.
                vSplit = Split(m_userSelection.Sort, ",")
                For iPointer = 0 To UBound(vSplit) Step 1
                    strSplit = Split(Trim(vSplit(iPointer)), " ")
                    Select Case strSplit(0).ToLower
                        Case "TimePeriod".ToLower
                            strSortTable = strSortTable & ", " & m_userSelection.DataPrefix & "TimePeriod T"
                            strSortCriteria = strSortCriteria & " AND T.TimePeriod_NId = D.TimePeriod_NId "
                        Case "Area_ID".ToLower, "Area_Name".ToLower
                            If bAddedArea = False Then
                                'Only add the Area join to the strings once for multiple fields
                                strSortTable = strSortTable & ", " & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A"
                                strSortCriteria = strSortCriteria & " AND A.Area_NId = D.Area_NId "
                                bAddedArea = True
                            End If
                        Case "Indicator_Name".ToLower
                            strSortTable = strSortTable & ", " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I"
                            strSortCriteria = strSortCriteria & " AND I.Indicator_NId = IUS.Indicator_NId "
                        Case "IC_Name".ToLower
                            strSortTable = strSortTable & ", " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC"
                            strSortCriteria = strSortCriteria & " AND D.Source_Nid=IC.IC_Nid "
                        Case "Unit_Name".ToLower
                            strSortTable = strSortTable & ", " & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U"
                            strSortCriteria = strSortCriteria & " AND U.Unit_NId = IUS.Unit_NId "
                        Case "Subgroup_Val".ToLower
                            strSortTable = strSortTable & ", " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S"
                            strSortCriteria = strSortCriteria & " AND S.Subgroup_Val_NId = IUS.Subgroup_Val_NId "
                        Case Else
                            'Undefined column to sort on
                    End Select

                Next iPointer

                ' Each join condition starts with " AND " and ends with a space, so the base WHERE
                ' and the later " AND ..." clauses chain without extra separators.
                strQuery = "SELECT " & sNIDFields & "FROM " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & m_userSelection.DataPrefix & "Data D " & strSortTable & " WHERE IUS.IUSNId = D.IUSNID " & strSortCriteria
            End If

            ' When explicit Data_NIds are given, the query returns right after adding the id list
            ' and the sort. The selection filters and deleted-data exclusions below are skipped.
            If sDataNIds.Length > 0 Then
                'each user selection would have a limit on the amount of data NIDs they could grab
                'First get the data NIDs
                strQuery = strQuery & " AND D.Data_NId in(" & sDataNIds & ")"
                'Then add safety check right at the end before returning
                If Not IsNothing(m_userSelection.Sort) AndAlso m_userSelection.Sort.Length > 0 Then
                    strQuery = strQuery & " ORDER BY " & GetAccurateSort(m_userSelection.Sort, m_userSelection.ServerType)
                End If
                Return strQuery
            End If

            'Now add any other criteria outside of the cartesian selection
            If m_userSelection.Indicators.Length > 0 Then
                'If not Showing IUS then make sure to use the Indicator_Nid only in the filter
                If m_userSelection.ShowIUS = False Then
                    ' Indicators holds indicator ids when ShowIUS is False and IUS ids otherwise.
                    ' A trailing comma is trimmed.
                    strQuery = strQuery & " AND IUS.Indicator_Nid in (" & m_userSelection.Indicators.TrimEnd(",") & ") "
                Else
                    strQuery = strQuery & " AND D.IUSNID in (" & m_userSelection.Indicators.TrimEnd(",") & ")"
                End If

            End If
            If m_userSelection.Areas.Length > 0 Then
                strQuery = strQuery & " AND D.Area_NId in (" & m_userSelection.Areas & ")"
            End If
            If m_userSelection.Time.Length > 0 Then
                strQuery = strQuery & " AND D.Timeperiod_NId in (" & m_userSelection.Time & ")"
            End If
            ' Filters is appended as raw SQL. The text before it ends with a space, so "AND "
            ' joins on cleanly.
            If m_userSelection.Filters.Length > 0 Then
                strQuery = strQuery & "AND " & m_userSelection.Filters
            End If

            'Add the check for deleted data outside of the cartesian join as well
            If m_userSelection.NormalDeleted.Length > 0 Then
                strQuery = strQuery & " AND D.Data_Nid NOT IN (" & m_userSelection.NormalDeleted & ")"
            End If

            If m_userSelection.SourceDeleted.Length > 0 Then
                If m_userSelection.FilterBySource Then
                    ' With FilterBySource, the deleted list holds source ids. Otherwise it holds
                    ' IUS+source keys, compared as quoted strings against the same concatenation
                    ' used for IUSS. Subgroups (ISG) and units (IU) follow the same pattern below.
                    strQuery = strQuery & " AND D.Source_Nid NOT IN (" & ToNIdList(m_userSelection.SourceDeleted) & ")"
                Else
                    'ON IUSS
                    strQuery = strQuery & " AND " & GetConcatenatedValues("D.IUSNID,D.Source_Nid", m_userSelection.ServerType) & " NOT IN (" & ToQuotedList(m_userSelection.SourceDeleted) & ")"
                End If
            End If

            If m_userSelection.SubgroupDeleted.Length > 0 Then
                If m_userSelection.FilterBySubgroup Then
                    strQuery = strQuery & " AND IUS.Subgroup_Val_NId NOT IN (" & ToNIdList(m_userSelection.SubgroupDeleted) & ")"
                Else
                    'ON ISG
                    strQuery = strQuery & " AND " & GetConcatenatedValues("IUS.Indicator_NId,IUS.Subgroup_Val_NId", m_userSelection.ServerType) & " NOT IN (" & ToQuotedList(m_userSelection.SubgroupDeleted) & ")"
                End If
            End If

            If m_userSelection.UnitDeleted.Length > 0 Then
                If m_userSelection.FilterByUnit Then
                    strQuery = strQuery & " AND IUS.Unit_NId NOT IN (" & m_userSelection.UnitDeleted & ")"
                Else
                    'ON IU
                    strQuery = strQuery & " AND " & GetConcatenatedValues("IUS.Indicator_NId,IUS.Unit_NId", m_userSelection.ServerType) & " NOT IN (" & m_userSelection.UnitDeleted & ")"

                End If
            End If

            If m_NumericDataOnly = True Then
                ' Adds the server-specific condition from GetNumericValues on D.Data_Value.
                strQuery = strQuery & " AND " & GetNumericValues("D.Data_Value", m_userSelection.ServerType)
            End If

            ' GetAccurateSort turns the Sort text into the ORDER BY list for the server type. In
            ' NID-only mode, the sort loop has already joined the tables that the sort terms name.
            If Not IsNothing(m_userSelection.Sort) AndAlso m_userSelection.Sort.Length > 0 Then
                strQuery = strQuery & " ORDER BY " & GetAccurateSort(m_userSelection.Sort, m_userSelection.ServerType)
            End If

            Return strQuery
        End Get
    End Property

    ''' <summary>
    ''' Works like MainQuery but also returns the footnote text, Area_Gid, Source_Nid and the
    ''' RecommendedSource flag from Indicator_Classifications_IUS. IC_Type limits the source
    ''' classification type, and bExcludeYear2015 drops rows whose TimePeriod text is '2015'. Full
    ''' mode requires a Footnote row and an Indicator_Classifications_IUS row for each Data row, so
    ''' data lacking either is left out.
    ''' </summary>
    Private ReadOnly Property MainQueryWithRecommendedSource(Optional ByVal sDataNIds As String = "", Optional ByVal bOnlyNIDs As Boolean = False, Optional ByVal sNIDFields As String = "", Optional ByVal bExcludeYear2015 As Boolean = False, Optional IC_Type As String = "") As String
        Get
            Dim strQuery As String
            If bOnlyNIDs = False Then
                'NEW SQL for no FOOTNOTES but INDICATOR_CLASSIFICATION_TYPE
                strQuery = "SELECT D.Data_NId,D.IUSNID,I.Indicator_NId,I.Indicator_Name,I.Indicator_Global,U.Unit_NId,U.Unit_Name,U.Unit_Global,S.Subgroup_Val_NId,S.Subgroup_Val,S.Subgroup_Val_Global,T.TimePeriod_NId,T.TimePeriod,A.Area_NId,A.Area_ID,A.Area_Gid,A.Area_Name,A.Area_Global,A.Area_Level,IC.IC_Nid,IC.IC_Name,IC.IC_Global," & _
                        "D.Data_Value,D.Source_Nid, D.Data_Denominator,F.Footnote," & _
                        GetConcatenatedValues("D.IUSNID,D.Source_Nid", m_userSelection.ServerType) & " As IUSS, " & _
                        GetConcatenatedValues("I.Indicator_NId,U.Unit_NId", m_userSelection.ServerType) & " As IU, " & _
                        GetConcatenatedValues("I.Indicator_NId,S.Subgroup_Val_NId", m_userSelection.ServerType) & " As ISG, S.Subgroup_Val_Age, S.Subgroup_Val_Location, S.Subgroup_Val_Sex, S.Subgroup_Val_Others, D.FootNote_Nid,  D.Start_Date, D.End_Date, A.Area_Parent_NId, I.Indicator_GId, U.Unit_GId, S.Subgroup_Val_GId,ICIUS.RecommendedSource  FROM " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S," & _
                         m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," & _
                         m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & _
                         m_userSelection.DataPrefix & "Footnote" & m_userSelection.DefaultLanguage & " F," & _
                         m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & _
                         m_userSelection.DataPrefix & "TimePeriod T," & _
                         m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A," & _
                         m_userSelection.DataPrefix & "Data D ," & _
                         m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC," & _
                         m_userSelection.DataPrefix & "Indicator_Classifications_IUS ICIUS " & _
                         " WHERE A.Area_NId = D.Area_NId AND T.TimePeriod_NId = D.TimePeriod_NId AND IUS.IUSNId = D.IUSNID And I.Indicator_NId = IUS.Indicator_NId And U.Unit_NId = IUS.Unit_NId AND S.Subgroup_Val_NId = IUS.Subgroup_Val_NId AND D.Source_Nid=IC.IC_Nid  AND IUS.IUSNId = ICIUS.IUSNId AND IC.IC_NID=ICIUS.IC_NID AND D.Footnote_Nid=F.Footnote_Nid "


            Else
                'ONLY NIDs are being selected so do even quicker code
                If sNIDFields.Length = 0 Then sNIDFields = " D.Data_NId "

                Dim strSplit() As String
                Dim vSplit() As String
                Dim strSortTable As String = ""
                Dim strSortCriteria As String = ""
                Dim bAddedArea As Boolean = False
                Dim iPointer As Integer


                vSplit = Split(m_userSelection.Sort, ",")
                For iPointer = 0 To UBound(vSplit) Step 1
                    strSplit = Split(Trim(vSplit(iPointer)), " ")
                    Select Case strSplit(0).ToLower
                        Case "TimePeriod".ToLower
                            strSortTable = strSortTable & ", " & m_userSelection.DataPrefix & "TimePeriod T"
                            strSortCriteria = strSortCriteria & " AND T.TimePeriod_NId = D.TimePeriod_NId "
                        Case "Area_ID".ToLower, "Area_Name".ToLower
                            If bAddedArea = False Then
                                'Only add the Area join to the strings once for multiple fields
                                strSortTable = strSortTable & ", " & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A"
                                strSortCriteria = strSortCriteria & " AND A.Area_NId = D.Area_NId "
                                bAddedArea = True
                            End If
                        Case "Indicator_Name".ToLower
                            strSortTable = strSortTable & ", " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I"
                            strSortCriteria = strSortCriteria & " AND I.Indicator_NId = IUS.Indicator_NId "
                        Case "IC_Name".ToLower
                            strSortTable = strSortTable & ", " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC"
                            strSortCriteria = strSortCriteria & " AND D.Source_Nid=IC.IC_Nid "
                        Case "Unit_Name".ToLower
                            strSortTable = strSortTable & ", " & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U"
                            strSortCriteria = strSortCriteria & " AND U.Unit_NId = IUS.Unit_NId "
                        Case "Subgroup_Val".ToLower
                            strSortTable = strSortTable & ", " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S"
                            strSortCriteria = strSortCriteria & " AND S.Subgroup_Val_NId = IUS.Subgroup_Val_NId "
                        Case Else
                            'Undefined column to sort on
                    End Select

                Next iPointer
                'The classification type filter and the year exclusion below need IC and T
                If IC_Type.Length > 0 AndAlso InStr(strSortCriteria, "IC.IC_Nid") = 0 Then
                    strSortTable = strSortTable & ", " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC"
                    strSortCriteria = strSortCriteria & " AND D.Source_Nid=IC.IC_Nid "
                End If
                If bExcludeYear2015 = True AndAlso InStr(strSortCriteria, "T.TimePeriod_NId") = 0 Then
                    strSortTable = strSortTable & ", " & m_userSelection.DataPrefix & "TimePeriod T"
                    strSortCriteria = strSortCriteria & " AND T.TimePeriod_NId = D.TimePeriod_NId "
                End If

                strQuery = "SELECT " & sNIDFields & "FROM " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & m_userSelection.DataPrefix & "Data D " & strSortTable & " WHERE IUS.IUSNId = D.IUSNID " & strSortCriteria
            End If

            'Filter on the classification type
            If IC_Type.Length > 0 Then strQuery = strQuery & " AND IC.IC_Type ='" & IC_Type.Replace("'", "''") & "'"

            ' The classification type filter above comes before this early return, so it also
            ' applies when explicit ids are given. The year exclusion below does not.
            If sDataNIds.Length > 0 Then
                'each user selection would have a limit on the amount of data NIDs they could grab
                'First get the data NIDs
                strQuery = strQuery & " AND D.Data_NId in(" & sDataNIds & ")"
                'Then add safety check right at the end before returning
                If Not IsNothing(m_userSelection.Sort) AndAlso m_userSelection.Sort.Length > 0 Then
                    strQuery = strQuery & " ORDER BY " & GetAccurateSort(m_userSelection.Sort, m_userSelection.ServerType)
                End If
                Return strQuery
            End If

            'Now add any other criteria outside of the cartesian selection
            If m_userSelection.Indicators.Length > 0 Then
                'If not Showing IUS then make sure to use the Indicator_Nid only in the filter
                If m_userSelection.ShowIUS = False Then
                    strQuery = strQuery & " AND IUS.Indicator_Nid in (" & m_userSelection.Indicators.TrimEnd(",") & ") "
                Else
                    strQuery = strQuery & " AND D.IUSNID in (" & m_userSelection.Indicators.TrimEnd(",") & ")"
                End If
            End If
            If m_userSelection.Areas.Length > 0 Then
                ' Unlike MainQuery, this version trims a trailing comma from Areas and Time.
                strQuery = strQuery & " AND D.Area_NId in (" & m_userSelection.Areas.TrimEnd(",") & ")"
            End If
            If m_userSelection.Time.Length > 0 Then
                strQuery = strQuery & " AND D.Timeperiod_NId in (" & m_userSelection.Time.TrimEnd(",") & ")"
            End If
            'ADDED FOR 2015Data filtering
            If bExcludeYear2015 = True Then
                ' Compares the TimePeriod text, not its id, with the literal '2015'.
                strQuery = strQuery & " AND T.Timeperiod  NOT IN ('2015') "
            End If

            If m_userSelection.Filters.Length > 0 Then
                strQuery = strQuery & " AND " & m_userSelection.Filters
            End If

            'Add the check for deleted data outside of the cartesian join as well
            If m_userSelection.NormalDeleted.Length > 0 Then
                strQuery = strQuery & " AND D.Data_Nid NOT IN (" & m_userSelection.NormalDeleted & ")"
            End If

            If m_userSelection.SourceDeleted.Length > 0 Then
                If m_userSelection.FilterBySource Then
                    strQuery = strQuery & " AND D.Source_Nid NOT IN (" & ToNIdList(m_userSelection.SourceDeleted) & ")"
                Else
                    'ON IUSS
                    strQuery = strQuery & " AND " & GetConcatenatedValues("D.IUSNID,D.Source_Nid", m_userSelection.ServerType) & " NOT IN (" & ToQuotedList(m_userSelection.SourceDeleted) & ")"
                End If
            End If

            If m_userSelection.SubgroupDeleted.Length > 0 Then
                If m_userSelection.FilterBySubgroup Then
                    strQuery = strQuery & " AND IUS.Subgroup_Val_NId NOT IN (" & ToNIdList(m_userSelection.SubgroupDeleted) & ")"
                Else
                    'ON ISG
                    strQuery = strQuery & " AND " & GetConcatenatedValues("IUS.Indicator_NId,IUS.Subgroup_Val_NId", m_userSelection.ServerType) & " NOT IN (" & ToQuotedList(m_userSelection.SubgroupDeleted) & ")"
                End If
            End If

            If m_userSelection.UnitDeleted.Length > 0 Then
                If m_userSelection.FilterByUnit Then
                    strQuery = strQuery & " AND IUS.Unit_NId NOT IN (" & m_userSelection.UnitDeleted & ")"
                Else
                    'ON IU
                    strQuery = strQuery & " AND " & GetConcatenatedValues("IUS.Indicator_NId,IUS.Unit_NId", m_userSelection.ServerType) & " NOT IN (" & m_userSelection.UnitDeleted & ")"

                End If
            End If

            If m_NumericDataOnly = True Then
                strQuery = strQuery & " AND " & GetNumericValues("D.Data_Value", m_userSelection.ServerType)
            End If

            If Not IsNothing(m_userSelection.Sort) AndAlso m_userSelection.Sort.Length > 0 Then
                strQuery = strQuery & " ORDER BY " & GetAccurateSort(m_userSelection.Sort, m_userSelection.ServerType)
            End If

            Return strQuery
        End Get
    End Property


    ''' <summary>
    ''' Reduces a data view to the most recent record for each IUS and area. After sorting by
    ''' IUSNId, Area_NId and TimePeriod descending, the first row of each pair is kept and its
    ''' Data_NId collected. For example, rows (IUS 5, area 2, 2010, id 40), (5, 2, 2008, id 31) and
    ''' (5, 3, 2009, id 44) give "40,44". The view needs IUSNId, Area_NId, TimePeriod and Data_NId
    ''' columns.
    ''' </summary>
    Private ReadOnly Property MRDQuery_New(ByVal _Dv As DataView) As String
        Get
            Dim sb As New System.Text.StringBuilder
            Dim oldiusnid As Integer = -1
            Dim oldareanid As Integer = -1
            ' Setting Sort changes the caller's view, which stays sorted this way after the call.
            _Dv.Sort = " IUSNId, Area_NId, TimePeriod Desc "

            For Each drv As DataRowView In _Dv
                ' The -1 starting values make the first row begin a new pair. A row starts a new
                ' pair when either its IUS or its area differs from the previous row.
                If oldiusnid <> drv("IUSNId") Or oldareanid <> drv("Area_NId") Then
                    oldiusnid = drv("IUSNId")
                    oldareanid = drv("Area_NId")
                    sb.Append(drv("Data_NId") & ",")
                End If
            Next


            Dim nids As String = sb.ToString
            If nids.Length > 0 Then
                ' The trailing comma is dropped. An empty view gives an empty string.
                nids = nids.Substring(0, nids.Length - 1)
            End If

            Return nids
        End Get
    End Property
#End Region

#Region "Recommendation"
    ''' <summary>
    ''' Builds a DISTINCT query listing the sources behind the selected data, with source name,
    ''' global flag and RecommendedSource. Without FilterBySource, each row is an IUS-source pair
    ''' with its IUSS key and its indicator, unit and subgroup names. With FilterBySource, only
    ''' Source_NId is selected. Because RecommendedSource is stored per IUS, one source can still
    ''' appear twice if its flag differs between IUS.
    ''' </summary>
    Private ReadOnly Property SourceQuery() As String
        Get

            Dim strSourceQuery As String
            strSourceQuery = "SELECT DISTINCT "
            If Not m_userSelection.FilterBySource Then
                strSourceQuery = strSourceQuery & GetConcatenatedValues("D.IUSNID,D.Source_Nid", m_userSelection.ServerType) & " As IUSS, D.IUSNID, D.Source_NId, I.Indicator_Name,I.indicator_Global,I.Indicator_Nid,U.Unit_Name,S.Subgroup_Val,U.Unit_Global,S.Subgroup_Val_Global"
            Else
                strSourceQuery = strSourceQuery & "D.Source_NId"
            End If
            ' Area and TimePeriod add no selected columns. Joining them keeps only Data rows whose
            ' area and period exist.
            strSourceQuery = strSourceQuery & ",IC.IC_Name,IC.IC_Global,ICIUS.RecommendedSource" & _
            " FROM " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC," & _
            m_userSelection.DataPrefix & "Data D," & _
            m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S," & _
            m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & _
            m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," & _
            m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & _
            m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A," & _
            m_userSelection.DataPrefix & "TimePeriod T, " & _
            m_userSelection.DataPrefix & "Indicator_Classifications_IUS ICIUS" & _
            " WHERE S.Subgroup_Val_NId = IUS.Subgroup_Val_NId" & _
            " And IUS.Unit_NId = U.Unit_NId" & _
            " And IUS.Indicator_NId = I.Indicator_NId" & _
            " AND D.IUSNID = IUS.IUSNId" & _
            " AND IC.IC_NId = D.Source_NId" & _
            " AND D.Timeperiod_Nid=T.TimePeriod_Nid" & _
            " AND D.Area_Nid=A.Area_Nid" & _
            " AND IUS.IUSNId=ICIUS.IUSNId" & _
            " AND ICIUS.IC_NId=IC.IC_NId "

            ' As in MainQuery, Indicators is read as indicator ids or IUS ids depending on
            ' ShowIUS. The list is inserted here without trimming.
            If m_userSelection.Indicators.Length > 0 Then
                If m_userSelection.ShowIUS = False Then
                    strSourceQuery = strSourceQuery & " AND IUS.Indicator_Nid in (" & m_userSelection.Indicators & ") "
                Else
                    strSourceQuery = strSourceQuery & " AND D.IUSNID in (" & m_userSelection.Indicators & ")"
                End If
            End If

            If m_userSelection.Areas.Length > 0 Then
                strSourceQuery = strSourceQuery & " AND D.Area_NId in (" & m_userSelection.Areas & ")"
            End If

            If m_userSelection.Time.Length > 0 Then
                strSourceQuery = strSourceQuery & " AND D.Timeperiod_NId in (" & m_userSelection.Time & ")"
            End If


            ' The notes restriction applies only when NotesFilter is on and Notes_DataNIds is not
            ' empty.
            If m_userSelection.NotesFilter = True And m_userSelection.Notes_DataNIds <> "" Then
                strSourceQuery = strSourceQuery & " AND D.Data_NId IN (" & m_userSelection.Notes_DataNIds & ")"
            End If


            Return strSourceQuery

        End Get
    End Property

#End Region
End Class
