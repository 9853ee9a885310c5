Imports System.Data.SqlClient


Partial Public Class QueryBase
    Implements IDisposable

#Region "Declarations & Other Requirements"

#End Region

#Region "Master Data Model"
    ''' <summary>
    ''' Returns one row per data value for the given areas, with its indicator, time period,
    ''' classification and footnote, newest time period first. Area_Nids is always required. It goes
    ''' straight into an IN list, so it must be a non-empty comma-separated list of area ids.
    ''' Trailing commas are trimmed, so "4,7,9," becomes "4,7,9". Time periods and the IUS id filter
    ''' only when they are non-empty.
    ''' </summary>
    Public Function MDG_GetLatestAsPerYear(ByVal Area_Nids As String, Optional ByVal TimePeriod_Nids As String = "", Optional ByVal IUSNid As String = "") As DataView
        Dim strQuery As String

        ' Each table name is DataPrefix, then the base name, then DefaultLanguage for the
        ' language-specific tables. Indicator_Unit_Subgroup, TimePeriod, Data and
        ' Indicator_Classifications_IUS take no language suffix. All joins are inner joins. A data
        ' row is therefore dropped when its Footnote_Nid has no footnote row, or when its
        ' Source_NId has no classification row linked to its IUS.
        strQuery = "SELECT I.Indicator_NId,I.Indicator_Name,T.TimePeriod,D.Data_Value,ICIUS.RecommendedSource,A.Area_Nid,D.IUSNID,IC.IC_Name,D.Source_NId,F.Footnote,F.Footnote_nid   " & _
            "FROM " & _
            m_UserSelection.DataPrefix & "Subgroup_Vals" & m_UserSelection.DefaultLanguage & " S," & _
            m_UserSelection.DataPrefix & "Footnote" & m_UserSelection.DefaultLanguage & " F," & _
            m_UserSelection.DataPrefix & "Unit" & m_UserSelection.DefaultLanguage & " U," & _
            m_UserSelection.DataPrefix & "Indicator" & m_UserSelection.DefaultLanguage & " I," & _
            m_UserSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & _
            m_UserSelection.DataPrefix & "TimePeriod T," & m_UserSelection.DataPrefix & _
            "Area" & m_UserSelection.DefaultLanguage & " A," & _
            m_UserSelection.DataPrefix & "Data D ," & m_UserSelection.DataPrefix & "Indicator_Classifications" & m_UserSelection.DefaultLanguage & " IC," & m_UserSelection.DataPrefix & _
            "Indicator_Classifications_IUS ICIUS  " & _
            "WHERE A.Area_NId = D.Area_NId" & _
            " AND T.TimePeriod_NId = D.TimePeriod_NId" & _
            " AND IUS.IUSNId = D.IUSNID" & _
            " And  I.Indicator_NId = IUS.Indicator_NId" & _
            " And U.Unit_NId = IUS.Unit_NId" & _
            " AND S.Subgroup_Val_NId = IUS.Subgroup_Val_NId" & _
            " AND D.Source_Nid=IC.IC_Nid AND  ICIUS.IUSNid = IUS.IUSNid" & _
            " AND IC.IC_Nid = ICIUS.IC_Nid " & _
            " AND D.Footnote_Nid=F.Footnote_Nid "

        ' TrimEnd removes every trailing comma, so a list built by appending "id," in a loop can
        ' be passed unchanged.
        strQuery = strQuery & " AND D.Area_NId in (" & Area_Nids.TrimEnd(",") & ")"

        ' An empty TimePeriod_Nids adds no condition, so every time period for the areas is
        ' returned.
        If TimePeriod_Nids.Length > 0 Then strQuery = strQuery & " AND D.Timeperiod_NId in (" & TimePeriod_Nids.TrimEnd(",") & ")"
        ' The IUS id is compared with "=" here rather than IN, so this method expects a single IUS
        ' id.
        If IUSNid.Length > 0 Then strQuery = strQuery & " AND D.IUSNid=" & IUSNid.TrimEnd(",") & ""
        ' RecommendedSource Asc
        strQuery = strQuery & " Order by T.TimePeriod Desc,I.Indicator_NId asc,ICIUS.RecommendedSource asc"
        'Clear the Database Object
        Me.m_ActiveConnection.Dispose()
        ' The Dispose call above needs m_ActiveConnection to be set on entry. The shared field is
        ' then replaced, so every later method of this class uses the new connection object.
        Me.m_ActiveConnection = Nothing

        ' A new database object is built from the server type, database name, password, source and
        ' user name held in the user selection.
        Me.m_ActiveConnection = New DI5_DB.DataBase(m_userSelection.ServerType, m_UserSelection.DbName, m_UserSelection.Password, m_UserSelection.DBSource, m_UserSelection.UserName)

        ' The query runs on the connection created just above, not on the one the instance held
        ' before the call.
        Return Me.m_ActiveConnection.ExtractDataView(strQuery)
    End Function

    'Purpose: To retrieve data for the passed areas
    '         (optionally get IUS_GIDs along with other metadata)
    '         (optionally filter by passed timeperiods)
    Public Function MDG_GetDataForSelectedIUS(ByVal Area_Nids As String, Optional ByVal TimePeriod_Nids As String = "", Optional ByVal IUSNid As String = "", Optional ByVal GetGids As Boolean = False, Optional ByVal sTimeperiods As String = "") As DataView
        ' Both branches below join the same tables under the same conditions. They differ only in
        ' the selected columns.
        Dim strQuery As String

        ' GetGids adds the area, indicator, unit and subgroup GIDs and Data_Nid to the columns.
        ' Callers reading these columns must pass True.
        If GetGids Then
            strQuery = "SELECT D.IUSNID,IC.IC_Name,A.Area_NID,I.Indicator_NId,I.Indicator_Name" & _
                                    ",T.TimePeriod,D.Data_Value,ICIUS.RecommendedSource,A.Area_Id" & _
                                        ",A.Area_Name,U.Unit_Name,S.Subgroup_Val,D.Source_NId" & _
                                        ",A.Area_Gid,I.Indicator_Gid,U.Unit_Gid,S.Subgroup_Val_Gid" & _
                                        ",D.Data_Nid,F.Footnote,F.Footnote_nid  " & _
                                    "FROM " & _
                                        m_UserSelection.DataPrefix & "Subgroup_Vals" & m_UserSelection.DefaultLanguage & " S," & _
                                        m_UserSelection.DataPrefix & "Footnote" & m_UserSelection.DefaultLanguage & " F," & _
                                        m_UserSelection.DataPrefix & "Unit" & m_UserSelection.DefaultLanguage & " U," & _
                                        m_UserSelection.DataPrefix & "Indicator" & m_UserSelection.DefaultLanguage & " I," & _
                                        m_UserSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & _
                                        m_UserSelection.DataPrefix & "TimePeriod T," & _
                                        m_UserSelection.DataPrefix & "Area" & m_UserSelection.DefaultLanguage & " A," & _
                                        m_UserSelection.DataPrefix & "Data D ," & _
                                        m_UserSelection.DataPrefix & "Indicator_Classifications" & m_UserSelection.DefaultLanguage & " IC," & _
                                        m_UserSelection.DataPrefix & "Indicator_Classifications_IUS ICIUS  " & _
                                        " WHERE A.Area_NId = D.Area_NId" & _
                                        " AND T.TimePeriod_NId = D.TimePeriod_NId" & _
                                        " AND IUS.IUSNId = D.IUSNID" & _
                                        " And I.Indicator_NId = IUS.Indicator_NId" & _
                                        " And U.Unit_NId = IUS.Unit_NId" & _
                                        " AND S.Subgroup_Val_NId = IUS.Subgroup_Val_NId" & _
                                        " AND D.Source_Nid=IC.IC_Nid " & _
                                        " AND ICIUS.IUSNid = IUS.IUSNid" & _
                                        " AND ICIUS.IC_NID=IC.IC_NID" & _
                                        " AND D.Footnote_Nid=F.Footnote_Nid "
        Else
            strQuery = "SELECT D.IUSNID,IC.IC_Name,A.Area_NID,I.Indicator_NId,I.Indicator_Name" & _
                                    ",T.TimePeriod,D.Data_Value,ICIUS.RecommendedSource,A.Area_Id" & _
                                        ",A.Area_Name,U.Unit_Name,S.Subgroup_Val,D.Source_NId,F.Footnote,F.Footnote_nid  " & _
                                    "FROM " & _
                                        m_UserSelection.DataPrefix & "Subgroup_Vals" & m_UserSelection.DefaultLanguage & " S," & _
                                        m_UserSelection.DataPrefix & "Footnote" & m_UserSelection.DefaultLanguage & " F," & _
                                        m_UserSelection.DataPrefix & "Unit" & m_UserSelection.DefaultLanguage & " U," & _
                                        m_UserSelection.DataPrefix & "Indicator" & m_UserSelection.DefaultLanguage & " I," & _
                                        m_UserSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & _
                                        m_UserSelection.DataPrefix & "TimePeriod T," & _
                                        m_UserSelection.DataPrefix & "Area" & m_UserSelection.DefaultLanguage & " A," & _
                                        m_UserSelection.DataPrefix & "Data D ," & _
                                        m_UserSelection.DataPrefix & "Indicator_Classifications" & m_UserSelection.DefaultLanguage & " IC," & _
                                        m_UserSelection.DataPrefix & "Indicator_Classifications_IUS ICIUS  " & _
                                        " WHERE A.Area_NId = D.Area_NId" & _
                                        " AND T.TimePeriod_NId = D.TimePeriod_NId" & _
                                        " AND IUS.IUSNId = D.IUSNID" & _
                                        " And I.Indicator_NId = IUS.Indicator_NId" & _
                                        " And U.Unit_NId = IUS.Unit_NId" & _
                                        " AND S.Subgroup_Val_NId = IUS.Subgroup_Val_NId" & _
                                        " AND D.Source_Nid=IC.IC_Nid " & _
                                        " AND ICIUS.IUSNid = IUS.IUSNid" & _
                                        " AND ICIUS.IC_NID=IC.IC_NID" & _
                                        " AND D.Footnote_Nid=F.Footnote_Nid "
        End If
        ' Area_Nids is required as in MDG_GetLatestAsPerYear. An empty value would leave an empty
        ' IN list.
        strQuery = strQuery & " AND D.Area_NId in (" & Area_Nids.TrimEnd(",") & ")"
        If TimePeriod_Nids.Length > 0 Then strQuery = strQuery & " AND D.Timeperiod_NId in (" & TimePeriod_Nids.TrimEnd(",") & ")"
        ' Unlike MDG_GetLatestAsPerYear, the IUS filter here is an IN list, so several
        ' comma-separated IUS ids can be passed.
        If IUSNid.Length > 0 Then strQuery = strQuery & " AND D.IUSNid IN (" & IUSNid.TrimEnd(",") & ")"
        ' sTimeperiods filters on the TimePeriod values themselves rather than their NIds. It is
        ' inserted without trimming, so it must already be a complete IN list for that column.
        If sTimeperiods.Length > 0 Then strQuery = strQuery & " AND T.Timeperiod in (" & sTimeperiods & ")"
        ' RecommendedSource Asc
        strQuery = strQuery & " Order by T.TimePeriod ASC,I.Indicator_NId asc,ICIUS.RecommendedSource "
        'Clear the Database Object
        Me.m_ActiveConnection.Dispose()
        ' The existing connection is disposed and rebuilt from the user selection before the
        ' query, the same as in the other MDG methods that do this.
        Me.m_ActiveConnection = Nothing

        Me.m_ActiveConnection = New DI5_DB.DataBase(m_userSelection.ServerType, m_UserSelection.DbName, m_UserSelection.Password, m_UserSelection.DBSource, m_UserSelection.UserName)

        Return Me.m_ActiveConnection.ExtractDataView(strQuery)
    End Function

    ''' <summary>
    ''' Returns each selected indicator once, with its GID and name, ordered by name. DISTINCT
    ''' collapses the several unit/subgroup rows an indicator has in Indicator_Unit_Subgroup. This
    ''' method does not dispose or recreate m_ActiveConnection; it calls the class's own
    ''' ExtractDataView.
    ''' </summary>
    Public Function MDG_GetDistinctIndicatorWGid() As DataView
        Dim strSQl As String = String.Empty
        ' The WHERE clause ends in "AND ", so one of the two branches below must always append a
        ' condition. m_userSelection.Indicators must be non-empty, or the IN list is left empty.
        strSQl = "SELECT DISTINCT I.Indicator_Gid,I.Indicator_Name,I.Indicator_Nid" & _
                    " FROM " & m_userSelection.DataPrefix + "Indicator" + m_userSelection.DefaultLanguage & " I, " & _
                    m_userSelection.DataPrefix + "Unit" + m_userSelection.DefaultLanguage & " U, " & _
                    m_userSelection.DataPrefix + "Subgroup_Vals" + m_userSelection.DefaultLanguage & " S, " & _
                    m_userSelection.DataPrefix + "Indicator_Unit_Subgroup IUS" & _
                    " WHERE " & _
                    "IUS.Indicator_Nid=I.Indicator_Nid" & _
                    " AND IUS.Unit_Nid=U.Unit_NId" & _
                    " AND IUS.Subgroup_Val_NId=S.Subgroup_Val_NId AND "

        ' With ShowIUS, the Indicators list holds IUS ids. Otherwise it holds indicator ids. The
        ' column tested changes to match.
        If m_userSelection.ShowIUS Then
            strSQl = strSQl + "IUS.IUSNId in (" & m_userSelection.Indicators.TrimEnd(",") & ") "
        Else
            strSQl = strSQl + "I.Indicator_NId in (" & m_userSelection.Indicators.TrimEnd(",") & ")"
        End If

        strSQl = strSQl & " ORDER BY I.Indicator_Name"

        Return ExtractDataView(strSQl)
    End Function


    ''' <summary>
    ''' Returns IUS rows with the indicator, unit and subgroup names, global flags, GIDs and NIds.
    ''' The GID filter applies in exactly two cases: only sGID is set, or all three GID lists are
    ''' set. Any other mix adds no filter. For example, sGID plus sUnitGID without sSubgroupGID
    ''' returns every IUS combination. The arguments must not be Nothing, because their Length is
    ''' read.
    ''' </summary>
    Public Function MDG_Get_IUS_GIds(Optional ByVal sGID As String = "", Optional ByVal sUnitGID As String = "", _
                                     Optional ByVal sSubgroupGID As String = "", Optional ByVal sItmSortOrder As String = "") As DataView
        Dim strQuery As String = ""
        ' The columns are the same as in MDG_GetGIdsAgainstIUSNID, so callers can treat the two
        ' result views alike.
        strQuery = "SELECT IUS.IUSNId, I.Indicator_Name, I.Indicator_NID, I.Indicator_Global, U.Unit_Name, U.Unit_Global" & _
                   ", SG.Subgroup_Val, SG.Subgroup_Val_Global "

        strQuery = strQuery & ", I.Indicator_GId,U.Unit_GId,SG.Subgroup_Val_GId"

        strQuery = strQuery & " , U.Unit_NId, SG.Subgroup_Val_NId "


        strQuery = strQuery & _
                   " FROM " & _
                    m_userSelection.DataPrefix + "Indicator" + m_userSelection.DefaultLanguage & " I, " & _
                    m_userSelection.DataPrefix + "Unit" + m_userSelection.DefaultLanguage & " U, " & _
                    m_userSelection.DataPrefix + "Subgroup_vals" + m_userSelection.DefaultLanguage & " SG, " & _
                    m_userSelection.DataPrefix + "Indicator_Unit_Subgroup IUS" & _
                   " WHERE " & _
                    "IUS.Indicator_NId=I.Indicator_NId" & _
                    " And IUS.Unit_NID=U.UNit_NId" & _
                    " AND IUS.Subgroup_Val_Nid=SG.Subgroup_Val_Nid "


        ' Here only sGID is set, so every unit and subgroup of the matching indicators is
        ' returned. The GID lists are inserted as given, without trimming, so each must already be
        ' a valid IN list.
        If sGID.Length > 0 And sUnitGID.Length = 0 And sSubgroupGID.Length = 0 Then
            'The Indicator wise I,U,S
            strQuery = strQuery & " AND I.Indicator_Gid in (" & sGID & ")"
        ElseIf sGID.Length > 0 And sUnitGID.Length > 0 And sSubgroupGID.Length > 0 Then
            ' Each list filters independently, so the result is every IUS whose indicator, unit
            ' and subgroup GIDs appear in their lists. This is not a position-by-position pairing
            ' of the three lists.
            strQuery = strQuery & " AND I.Indicator_Gid in (" & sGID & ") AND U.Unit_GId in (" & sUnitGID & ") AND SG.Subgroup_Val_GId in (" & sSubgroupGID & ")"
        End If
        If sItmSortOrder.Length > 0 Then
            ' sItmSortOrder is placed after ORDER BY as is, so it must be a valid column list for
            ' the aliases used here, such as I, U and SG.
            strQuery = strQuery & " Order By " & sItmSortOrder
        End If


        'Clear the Database Object
        Me.m_ActiveConnection.Dispose()
        Me.m_ActiveConnection = Nothing

        Me.m_ActiveConnection = New DI5_DB.DataBase(m_userSelection.ServerType, m_UserSelection.DbName, m_UserSelection.Password, m_UserSelection.DBSource, m_UserSelection.UserName)

        Return Me.m_ActiveConnection.ExtractDataView(strQuery)
    End Function

    ''' <summary>
    ''' Returns the same columns as MDG_Get_IUS_GIds for a list of IUS ids. An empty iusNid adds no
    ''' filter and returns every IUS combination. The list is not trimmed, so a trailing comma must
    ''' not be passed.
    ''' </summary>
    Public Function MDG_GetGIdsAgainstIUSNID(ByVal iusNid As String) As DataView
        Dim strQuery As String = ""

        strQuery = "SELECT IUS.IUSNId, I.Indicator_Name, I.Indicator_NID, I.Indicator_Global, U.Unit_Name, U.Unit_Global" & _
                   ", SG.Subgroup_Val, SG.Subgroup_Val_Global "

        strQuery = strQuery & ", I.Indicator_GId,U.Unit_GId,SG.Subgroup_Val_GId"

        strQuery = strQuery & " , U.Unit_NId, SG.Subgroup_Val_NId "


        strQuery = strQuery & _
                   " FROM " & _
                    m_userSelection.DataPrefix + "Indicator" + m_userSelection.DefaultLanguage & " I, " & _
                    m_userSelection.DataPrefix + "Unit" + m_userSelection.DefaultLanguage & " U, " & _
                    m_userSelection.DataPrefix + "Subgroup_vals" + m_userSelection.DefaultLanguage & " SG, " & _
                    m_userSelection.DataPrefix + "Indicator_Unit_Subgroup IUS" & _
                   " WHERE " & _
                    "IUS.Indicator_NId=I.Indicator_NId" & _
                    " And IUS.Unit_NID=U.UNit_NId" & _
                    " AND IUS.Subgroup_Val_Nid=SG.Subgroup_Val_Nid "

        If iusNid.Length > 0 Then
            ' The alias is written "Ius" here while the FROM clause uses "IUS". This matches only
            ' if the database treats these identifiers case-insensitively.
            strQuery = strQuery & " AND Ius.iusnid in (" & iusNid & ")"
        End If

        'Clear the Database Object
        Me.m_ActiveConnection.Dispose()
        ' The connection is rebuilt before the query, so this method can follow any earlier use of
        ' m_ActiveConnection.
        Me.m_ActiveConnection = Nothing

        Me.m_ActiveConnection = New DI5_DB.DataBase(m_userSelection.ServerType, m_UserSelection.DbName, m_UserSelection.Password, m_UserSelection.DBSource, m_UserSelection.UserName)

        Return Me.m_ActiveConnection.ExtractDataView(strQuery)
    End Function

    '**************************************************************************************
    ' Purpose : Retrieve a DataView consisting of Distinct Indicator_NId, Indicator_Name,
    '            Indicator_Global and Indicator_GId for the given list of Global IDs
    ' Inputs  : p_GIDs    := list of Global IDs for which Indicator details to be retrieved
    '                        Global IDs should be comma-separated
    ' Returns : DataView
    ' Date    : 2-Jul-2010
    Public Function MDG_Indicator_GetByGid(Optional ByVal p_GIDs As String = "") As DataView
        ' With an empty p_GIDs there is no WHERE clause, and every indicator in the language table
        ' is returned, ordered by name. The GID list is inserted untrimmed.
        Dim l_Query As String = "SELECT DISTINCT I.Indicator_NId, I.Indicator_Name, I.Indicator_Global "
        l_Query += ", I.Indicator_GId"
        l_Query += " FROM " + m_userSelection.DataPrefix + "Indicator" + m_userSelection.DefaultLanguage & " I "
        If p_GIDs.Length > 0 Then l_Query += " WHERE I.Indicator_GId in (" & p_GIDs & ")"
        l_Query += " ORDER BY I.Indicator_Name"
        ' Like MDG_GetDistinctIndicatorWGid, this method runs through the class's ExtractDataView
        ' without recreating the connection.
        Return ExtractDataView(l_Query)
    End Function


#End Region

#Region "Data Tables"

    ''' <summary>
    ''' Loads the main data rows and resolves each row's age, sex, location and other subgroup ids
    ''' to names through DataSet relations. It then filters the view down to the most recent data
    ''' and applies the user's sort. Paging is applied when needed. m_Records and m_PagingRequired
    ''' are updated as side effects.
    ''' </summary>
    Public Function Data_GetMostRecent(Optional ByVal p_SupressPaging As Boolean = False) As DataView
        Dim dsData As DataSet
        Dim strFilter As String = ""
        ' FilterType is set to MRD at the start, before MainQuery is built. The selection keeps
        ' this mode after the call returns.
        Me.m_userSelection.FilterType = CurrentFilterType.MRD
        Dim dvMRD As DataView
        Dim strChildPrimaryKey As String
        Dim strQuery As String
        Dim drAge As DataRow, drSex As DataRow, drLoc As DataRow, drOthers As DataRow
        Dim dcolAdded As DataColumn
        Dim iCounter As Integer
        Dim sSortTemp As String

        With Me.m_ActiveConnection
            ' MainQuery's result is copied, and the temporary DataSet is released. The copy's
            ' first table becomes "Parent", keyed on Data_Nid.
            Dim dsTemp As DataSet = .ExecuteDataset(Me.MainQuery("", False, ""))
            ' We need to read data from database multiple times hence including SS_Data table again
            dsData = dsTemp.Copy
            dsData.Tables(0).TableName = "Parent"
            dsTemp.Dispose()
            dsTemp = Nothing

            Dim pkCol(0) As DataColumn
            pkCol(0) = dsData.Tables("Parent").Columns("Data_Nid")
            ' Assigning the primary key requires unique, non-null Data_Nid values in MainQuery's
            ' result. Duplicates make this assignment fail.
            dsData.Tables("Parent").PrimaryKey = pkCol

            ' This string collects the distinct subgroup ids across all four dimensions as a
            ' comma-separated list. It becomes the IN list of the Child query below.
            strChildPrimaryKey = ""

            Dim dsAge As DataSet
            Dim dsSex As DataSet
            Dim dsLoc As DataSet
            Dim dsOthers As DataSet

            'Get the child values
            If m_userSelection.Indicators.Length > 0 Then
                'Get all the Age NIDs
                strQuery = "SELECT DISTINCT S.Subgroup_Val_Age FROM " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup " & _
                           "IUS WHERE IUS.Subgroup_Val_NId=S.Subgroup_Val_NId AND S.Subgroup_Val_Age IS NOT NULL "
                ' ShowIUS decides whether the selected ids are matched against IUS ids or
                ' indicator ids. The same choice is repeated for each of the four dimensions.
                If m_userSelection.ShowIUS Then
                    strQuery = strQuery & "AND IUS.IUSNId IN (" & m_userSelection.Indicators.TrimEnd(",") & ")"
                Else
                    strQuery = strQuery & "AND IUS.Indicator_NId IN (" & m_userSelection.Indicators.TrimEnd(",") & ") "
                End If

                dsAge = .ExecuteDataset(strQuery)

                ' Write append Codes in the child DataTable, skipping codes already present
                For Each drAge In dsAge.Tables(0).Rows
                    ' Both the list and the candidate are wrapped in commas, so only whole ids
                    ' match. For example, with list "15,3" and candidate "5", ",15,3," does not
                    ' contain ",5,", so 5 is appended and the list becomes "15,3,5".
                    If ("," & strChildPrimaryKey & ",").IndexOf("," & drAge("Subgroup_Val_Age").ToString & ",") = -1 Then
                        If strChildPrimaryKey.Length > 0 Then strChildPrimaryKey = strChildPrimaryKey & ","

                        strChildPrimaryKey = strChildPrimaryKey & drAge("Subgroup_Val_Age").ToString
                    End If
                Next

                dsAge = Nothing

                'Get all the Sex NIDs
                strQuery = "SELECT DISTINCT S.Subgroup_Val_Sex FROM " & _
                                m_UserSelection.DataPrefix + "Subgroup_Vals" + m_UserSelection.DefaultLanguage & " S," & _
                                m_UserSelection.DataPrefix + "Indicator_Unit_Subgroup" & _
                                " IUS WHERE IUS.Subgroup_Val_NId=S.Subgroup_Val_NId AND S.Subgroup_Val_Sex IS NOT NULL "
                ' The sex ids are merged into the same list. An id already collected for age is
                ' skipped. For example, age giving 3,5 and sex giving 5,8 yields "3,5,8".
                If m_userSelection.ShowIUS = True Then
                    strQuery = strQuery & "AND IUS.IUSNId IN (" & m_userSelection.Indicators.TrimEnd(",") & ")"
                Else
                    strQuery = strQuery & "AND IUS.Indicator_NId IN (" & m_userSelection.Indicators.TrimEnd(",") & ") "
                End If

                dsSex = .ExecuteDataset(strQuery)

                ' Write append Codes in the child DataTable, skipping codes already present
                For Each drSex In dsSex.Tables(0).Rows
                    If ("," & strChildPrimaryKey & ",").IndexOf("," & drSex("Subgroup_Val_Sex").ToString & ",") = -1 Then
                        If strChildPrimaryKey.Length > 0 Then strChildPrimaryKey = strChildPrimaryKey & ","

                        strChildPrimaryKey = strChildPrimaryKey & drSex("Subgroup_Val_Sex").ToString
                    End If
                Next drSex

                dsSex = Nothing

                'Location
                strQuery = "SELECT DISTINCT S.Subgroup_Val_Location FROM " & _
                                m_UserSelection.DataPrefix + "Subgroup_Vals" + m_UserSelection.DefaultLanguage & " S," & _
                                m_UserSelection.DataPrefix + "Indicator_Unit_Subgroup" & _
                                " IUS WHERE IUS.Subgroup_Val_NId=S.Subgroup_Val_NId AND S.Subgroup_Val_Location IS NOT NULL "
                ' The location ids are added to the same de-duplicated list.
                If m_userSelection.ShowIUS = True Then
                    strQuery = strQuery & "AND IUS.IUSNId IN (" & m_userSelection.Indicators.TrimEnd(",") & ")"
                Else
                    strQuery = strQuery & "AND IUS.Indicator_NId IN (" & m_userSelection.Indicators.TrimEnd(",") & ") "
                End If

                dsLoc = .ExecuteDataset(strQuery)

                ' Write append Codes in the child DataTable, skipping codes already present
                For Each drLoc In dsLoc.Tables(0).Rows
                    If ("," & strChildPrimaryKey & ",").IndexOf("," & drLoc("Subgroup_Val_Location").ToString & ",") = -1 Then
                        If strChildPrimaryKey.Length > 0 Then strChildPrimaryKey = strChildPrimaryKey & ","

                        strChildPrimaryKey = strChildPrimaryKey & drLoc("Subgroup_Val_Location").ToString
                    End If
                Next drLoc

                dsLoc = Nothing

                'Others
                strQuery = "SELECT DISTINCT S.Subgroup_Val_Others FROM " & _
                                m_UserSelection.DataPrefix + "Subgroup_Vals" + m_UserSelection.DefaultLanguage & " S," & _
                                m_UserSelection.DataPrefix + "Indicator_Unit_Subgroup" & _
                                " IUS WHERE IUS.Subgroup_Val_NId=S.Subgroup_Val_NId AND S.Subgroup_Val_Others IS NOT NULL "
                ' The other-dimension ids complete the list of subgroups that Child needs to hold.
                If m_userSelection.ShowIUS = True Then
                    strQuery = strQuery & "AND IUS.IUSNId IN (" & m_userSelection.Indicators.TrimEnd(",") & ")"
                Else
                    strQuery = strQuery & "AND IUS.Indicator_NId IN (" & m_userSelection.Indicators.TrimEnd(",") & ") "
                End If

                dsOthers = .ExecuteDataset(strQuery)

                ' Write append Codes in the child DataTable, skipping codes already present
                For Each drOthers In dsOthers.Tables(0).Rows
                    If ("," & strChildPrimaryKey & ",").IndexOf("," & drOthers("Subgroup_Val_Others").ToString & ",") = -1 Then
                        If strChildPrimaryKey.Length > 0 Then strChildPrimaryKey = strChildPrimaryKey & ","

                        strChildPrimaryKey = strChildPrimaryKey & drOthers("Subgroup_Val_Others").ToString
                    End If
                Next drOthers

                dsOthers = Nothing
            End If

            ' Child holds the subgroup names and global flags that the expression columns look up
            ' by Subgroup_Nid.
            strQuery = "SELECT DISTINCT Subgroup_Nid,Subgroup_Name,Subgroup_Global " & _
                            "FROM " + m_UserSelection.DataPrefix + "Subgroup" + m_UserSelection.DefaultLanguage

            ' When no indicators are selected, or no dimension values were found, there is no
            ' WHERE clause, and Child holds every subgroup.
            If strChildPrimaryKey.Length > 0 Then
                strQuery = strQuery & " WHERE Subgroup_Nid IN (" & strChildPrimaryKey & ")"
            End If

            Dim dsChild As DataSet = .ExecuteDataset(strQuery)
            ' A copy of the result table is added, because a DataTable can belong to only one
            ' DataSet. The original DataSet is then disposed.
            dsData.Tables.Add(dsChild.Tables(0).Copy)
            dsData.Tables(1).TableName = "Child"

            dsChild.Dispose()
            dsChild = Nothing

            Dim pkChild(0) As DataColumn
            pkChild(0) = dsData.Tables("Child").Columns("Subgroup_Nid")
            ' Keying Child on Subgroup_Nid makes each id resolve to a single subgroup row through
            ' the relations below.
            dsData.Tables("Child").PrimaryKey = pkChild


            With dsData
                With .Relations
                    ' Child is the parent side of all four relations, linking Subgroup_Nid to each
                    ' dimension column of Parent. The False argument creates no constraints, so a
                    ' data row whose dimension id is null or missing from Child is still kept. The
                    ' four dimension column names must exist in MainQuery's result.
                    .Add("RelAge", dsData.Tables("Child").Columns("Subgroup_Nid"), dsData.Tables("Parent").Columns("Subgroup_Val_Age"), False)
                    .Add("RelSex", dsData.Tables("Child").Columns("Subgroup_Nid"), dsData.Tables("Parent").Columns("Subgroup_val_Sex"), False)
                    .Add("RelLoc", dsData.Tables("Child").Columns("Subgroup_Nid"), dsData.Tables("Parent").Columns("Subgroup_Val_Location"), False)
                    .Add("RelOther", dsData.Tables("Child").Columns("Subgroup_Nid"), dsData.Tables("Parent").Columns("Subgroup_Val_Others"), False)
                End With

                With .Tables("Parent").Columns
                    ' Each expression column reads the name or global flag of the matching Child
                    ' row. It evaluates to null when the row has no related subgroup for that
                    ' dimension.
                    .Add("Subgroup_Age").Expression = "parent(RelAge).Subgroup_Name"
                    .Add("Subgroup_Age_Global").Expression = "parent(RelAge).Subgroup_Global"
                    .Add("Subgroup_Sex").Expression = "parent(RelSex).Subgroup_Name"
                    .Add("Subgroup_Sex_Global").Expression = "parent(RelSex).Subgroup_Global"
                    .Add("Subgroup_Location").Expression = "parent(RelLoc).Subgroup_Name"
                    .Add("Subgroup_Location_Global").Expression = "parent(RelLoc).Subgroup_Global"
                    .Add("Subgroup_Others").Expression = "parent(RelOther).Subgroup_Name"
                    .Add("Subgroup_Others_Global").Expression = "parent(RelOther).Subgroup_Global"
                End With
            End With
        End With

        ' This commits the loaded rows so their RowState is Unchanged. The AutoIncrementCol values
        ' written below will mark rows as Modified.
        dsData.AcceptChanges()

        'The following has been done to quote in View form in place of Table form
        'Most Recent Data.
        If Not IsNothing(m_userSelection.Sort) AndAlso m_userSelection.Sort.IndexOf("Data_Value") <> -1 Then
            'there is a sort implemented on Data_Value so an auto-increment column keeps the current order
            dcolAdded = New DataColumn("AutoIncrementCol")
            ' Rows are numbered 1 to n in the order MainQuery returned them. Sorting on this
            ' column reproduces that order after filtering.
            dcolAdded.DataType = GetType(Integer)
            dcolAdded.AutoIncrement = True
            dsData.Tables(0).Columns.Add(dcolAdded)
            For iCounter = 0 To dsData.Tables(0).Rows.Count - 1
                dsData.Tables(0).Rows(iCounter)("AutoIncrementCol") = iCounter + 1
            Next
        End If

        ' This view is of Parent, which is Tables(0), so the filter, sort and paging below all act
        ' on the data rows.
        dvMRD = dsData.Tables(0).DefaultView()
        ' Find out MRD filter for current DataView
        strFilter = Me.MRDQuery_New(dvMRD)

        ' MRDQuery_New supplies the Data_NId list for the most recent rows. An empty result leaves
        ' the view unfiltered, so every row is shown.
        If strFilter <> "" Then dvMRD.RowFilter = "Data_NId IN (" & strFilter & ")"

        ' New code to control data selection
        m_Records = dvMRD.Count
        ' The count is taken after the filter and before sorting. For example, with PageAfter 100
        ' and 250 filtered rows, paging is flagged as required.
        m_PagingRequired = (m_Records > m_userSelection.PageAfter)

        'Set Sort Expression
        If Not IsNothing(m_userSelection.Sort) AndAlso m_userSelection.Sort.Length > 0 Then
            sSortTemp = Me.m_userSelection.Sort
            If m_userSelection.Sort.IndexOf("Data_Value") <> -1 Then
                ''sort by data value is being requested, so sort by autoincrementcol to emulate in view form
                sSortTemp = Me.m_userSelection.Sort.Replace("Data_Value DESC", "AutoIncrementCol Asc")
                sSortTemp = sSortTemp.Replace("Data_Value ASC", "AutoIncrementCol Asc")
            End If
            dvMRD.Sort = sSortTemp
        End If
        ' p_SupressPaging returns the whole view even when it is large. m_PagingRequired above
        ' still reports that paging would be needed.
        If dvMRD.Count > m_userSelection.PageAfter AndAlso Not p_SupressPaging Then
            ' Paging Required
            Return PagedData(dvMRD)
        Else
            Return dvMRD
        End If

    End Function

#End Region

End Class
