Imports System.IO
Imports DI5_DB

Partial Public Class QueryBase_Web
    Implements IDisposable

#Region "  Private Variables"

#End Region

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Export_MDB_GetDataNIds
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>This function is used for the getting dataset. 
    ''' This additional function is added for the issue occured in data export with filters. 
    ''' This function is only used for the gettiung datanids for filters in data export function</remarks>
    Public Function Export_MDB_GetDataNIds() As DataView


        'Create Main Query

        Dim strBuilder As String
        ' strFrom and strWhere are built separately because the IUS table may still have to be
        ' added to the FROM list after all the filters are known; the two are joined only at the
        ' end.
        Dim strFrom As String
        Dim strWhere As String

        Dim includeIUS As Boolean = False
        ' This assignment makes includeIUS True before any filter is looked at, so the
        ' Indicator_Unit_Subgroup join below is added on every call, whatever the user selected.
        ' The later assignments to True do not change the outcome.
        includeIUS = True

        'Query Select Part
        strBuilder = "SELECT DISTINCT D.Data_NId, D.IUSNID, D.TimePeriod_NId, D.Area_NId, D.Data_Value, " & _
                     " D.Start_Date, D.End_Date, D.Data_Denominator, D.FootNote_Nid, D.Source_Nid, " & _
                     " IUS.Indicator_NId, IUS.Unit_NId, IUS.Subgroup_Val_NId "

        strFrom = "FROM " & m_userSelection.DataPrefix & "Data D "
        ' The WHERE clause starts with the always-true test 1=1, so each filter below can begin
        ' with " AND " without checking whether it is the first condition.
        strWhere = " WHERE 1=1 "

        'Query Where Part

        'Filter by Selected Indicators
        If m_userSelection.Indicators.Length > 0 Then
            ' When ShowIUS is False, Indicators holds indicator NIds and is matched against
            ' IUS.Indicator_Nid. When it is True, the same list holds IUS NIds and is matched
            ' directly against D.IUSNID.
            If m_userSelection.ShowIUS = False Then
                strWhere = strWhere & " AND IUS.Indicator_Nid in (" & _
                    m_userSelection.Indicators & ") "
                includeIUS = True
            Else
                strWhere = strWhere & " AND D.IUSNID in (" & _
                    m_userSelection.Indicators & ")"
            End If
        End If

        'Filter by Selected Areas
        If m_userSelection.Areas.Length > 0 Then
            strWhere = strWhere & " AND D.Area_NId in (" & _
                m_userSelection.Areas & ")"
        End If

        'Filter by Selected Time
        If m_userSelection.Time.Length > 0 Then
            strWhere = strWhere & " AND D.Timeperiod_NId in (" & _
                m_userSelection.Time & ")"
        End If

        'Filter by extra Filters ( such as ">2000 AND <2004", etc.)
        If m_userSelection.Filters.Length > 0 Then
            ' Filters is appended as raw SQL after an AND, so it must already be a complete, valid
            ' condition in the server's dialect.
            strWhere = strWhere & " AND " & m_userSelection.Filters
        End If

        'Remove deleted DataNIds
        If m_userSelection.NormalDeleted.Length > 0 Then
            strWhere = strWhere & " AND D.Data_Nid NOT IN (" & m_userSelection.NormalDeleted & ")"
        End If

        'Remove deleted source
        If m_userSelection.SourceDeleted.Length > 0 Then
            If m_userSelection.FilterBySource = True Then
                ' With FilterBySource set, SourceDeleted is a list of plain source NIds. Otherwise
                ' each entry is a composite text key built as IUSNID + '_' + Source_Nid, for
                ' example IUSNID 7 with source 3 gives '7_3'. That key is compared as a string,
                ' which is why the list goes through ToQuotedList instead of ToNumericList.
                strWhere = strWhere & " AND D.Source_Nid NOT IN (" & ToNumericList(m_userSelection.SourceDeleted) & ")"
            Else
                'If Filetype is MRD then 
                strWhere = strWhere & " AND " & _
                            DataBase.TypeCastToString("D.IUSNID", m_userSelection.ServerType) & "+ '_' + " & DataBase.TypeCastToString("D.Source_Nid", m_userSelection.ServerType) & " NOT IN (" & ToQuotedList(m_userSelection.SourceDeleted) & ")"
            End If
        End If

        'Remove deleted Subgroup
        If m_userSelection.SubgroupDeleted.Length > 0 Then
            includeIUS = True
            If m_userSelection.FilterBySubgroup = True Then
                ' Subgroup exclusions follow the same pattern as sources. A plain subgroup value
                ' NId is used when FilterBySubgroup is set. Otherwise the key is Indicator_NId +
                ' '_' + Subgroup_Val_NId, so indicator 5 with subgroup 2 gives '5_2'.
                strWhere = strWhere & " AND IUS.Subgroup_Val_NId NOT IN (" & ToNumericList(m_userSelection.SubgroupDeleted) & ")"
            Else
                strWhere = strWhere & " AND " & _
                            DataBase.TypeCastToString("IUS.Indicator_NId", m_userSelection.ServerType) & " + '_' + " & DataBase.TypeCastToString("IUS.Subgroup_Val_NId", m_userSelection.ServerType) & " NOT IN (" & ToQuotedList(m_userSelection.SubgroupDeleted) & ")"
            End If
        End If

        'Remove deleted Units
        If m_userSelection.UnitDeleted.Length > 0 Then
            includeIUS = True
            If m_userSelection.FilterByUnit = True Then
                ' Unit exclusions either use bare unit NIds or the composite Indicator_NId + '_' +
                ' Unit_NId key. In both branches UnitDeleted is inserted exactly as it is stored,
                ' without going through ToNumericList or ToQuotedList.
                strWhere = strWhere & " AND IUS.Unit_NId NOT IN (" & m_userSelection.UnitDeleted & ")"
            Else
                strWhere = strWhere & " AND " & _
                    DataBase.TypeCastToString("IUS.Indicator_NId", m_userSelection.ServerType) & "+ '_' + " & DataBase.TypeCastToString("IUS.Unit_NId", m_userSelection.ServerType) & " NOT IN (" & m_userSelection.UnitDeleted & ")"
            End If

        End If


        If includeIUS Then
            ' The IUS table joins through the comma-separated FROM list, and the matching equality
            ' is added to the WHERE clause. Any condition above that names IUS depends on this
            ' join.
            strFrom = strFrom & ", " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS"
            strWhere = strWhere & " AND D.IUSNId=IUS.IUSNId "
        End If

        'Merge Query Parts
        strBuilder = strBuilder & strFrom & strWhere

        ' The finished query has the form SELECT DISTINCT … FROM <prefix>Data D,
        ' <prefix>Indicator_Unit_Subgroup IUS WHERE 1=1 AND … AND D.IUSNId=IUS.IUSNId, and it is
        ' run through ExtractDataView.
        Return ExtractDataView(strBuilder)
    End Function
    ''' ----------------------------------------------------------------------
    ''' <summary>
    ''' Data_GetMasters
    ''' Purpose: Returns master table data (Indicator, Unit, Area...)
    ''' </summary>
    ''' <param name="sMasterTbl">Tablename ("IND", "UNIT")</param>
    ''' <param name="p_NIDs">
    ''' Optional: By NIDs
    ''' p_NIds="NId1,Nid2,Nid3..." (sorted ASC).</param>
    Public Function Data_GetMasters(ByVal sMasterTbl As String, ByVal p_NIDs As String) As DataView
        Dim sSQL As String

        ' sMasterTbl picks the master table. Each table name is DataPrefix plus a base name, and
        ' most also get the DefaultLanguage suffix. For example, with a prefix of X_ and a suffix
        ' of _fr, the key IND reads X_Indicator_fr. AREA_MAP, AREA_MAP_LYR, TIME and IC_IUS have
        ' no language suffix.
        Select Case sMasterTbl
            Case "IND"
                sSQL = "SELECT I.Indicator_NId, I.Indicator_Name, I.Indicator_GId, I.Indicator_Info, I.Indicator_Global "
                sSQL = sSQL & " FROM " & m_userSelection.DataPrefix & "Indicator" & _
                        m_userSelection.DefaultLanguage & " I "
                ' In every branch, an empty p_NIDs returns the whole table. A non-empty p_NIDs is
                ' placed inside IN ( ) exactly as given, so it must be a comma-separated list of
                ' numbers.
                If p_NIDs.Length > 0 Then
                    sSQL = sSQL & " WHERE I.Indicator_NId in (" & p_NIDs & ")"
                End If
            Case "UNIT"
                sSQL = "SELECT U.Unit_NId, U.Unit_Name, U.Unit_GId, U.Unit_Global "
                sSQL = sSQL & " FROM " & m_userSelection.DataPrefix & "Unit" & _
                        m_userSelection.DefaultLanguage & " U "
                If p_NIDs.Length > 0 Then
                    sSQL = sSQL & " WHERE U.Unit_NId in (" & p_NIDs & ")"
                End If

            Case "SG_VAL"
                sSQL = "SELECT Subgroup_Val_NId, Subgroup_Val, Subgroup_Val_GId, Subgroup_Val_Global, Subgroup_Val_Age, Subgroup_Val_Sex, Subgroup_Val_Location, Subgroup_Val_Others "
                sSQL = sSQL & " FROM " & m_userSelection.DataPrefix & "Subgroup_Vals" & _
                        m_userSelection.DefaultLanguage
                If p_NIDs.Length > 0 Then
                    sSQL = sSQL & " WHERE Subgroup_Val_NId in (" & p_NIDs & ")"
                End If
            Case "SG"
                sSQL = "SELECT Subgroup_NId, Subgroup_Name, Subgroup_GId, Subgroup_Global, Subgroup_Type "
                sSQL = sSQL & " FROM " & m_userSelection.DataPrefix & "Subgroup" & _
                        m_userSelection.DefaultLanguage
                If p_NIDs.Length > 0 Then
                    sSQL = sSQL & " WHERE Subgroup_NId in (" & p_NIDs & ")"
                End If

            Case "AREA"
                sSQL = "SELECT Area_NId, Area_Parent_NId, Area_ID, Area_Name, Area_GId, Area_Level, Area_Map, " & _
                        " Area_Block, Area_Global "
                sSQL = sSQL & " FROM " & m_userSelection.DataPrefix & "Area" & _
                         m_userSelection.DefaultLanguage

                If p_NIDs.Length > 0 Then
                    sSQL = sSQL & " WHERE Area_NId in (" & p_NIDs & ")"
                End If

            ' AREA_MAP filters on Area_NId, not on its own key Area_Map_NId, so p_NIDs here holds
            ' area NIds.
            Case "AREA_MAP"
                sSQL = "SELECT Area_Map_NId, Area_NId, Feature_Layer, Feature_Type_NId, Layer_NId"
                sSQL = sSQL & " FROM " & m_userSelection.DataPrefix & "Area_Map"
                If p_NIDs.Length > 0 Then
                    sSQL = sSQL & " WHERE Area_NId in (" & p_NIDs & ")"
                End If

            Case "AREA_MAP_LYR"
                sSQL = "SELECT Layer_NId, Layer_Size, Layer_Shp, Layer_Shx, Layer_Dbf, Layer_Type, MinX, MinY, MaxX, MaxY, Start_Date, End_Date, Metadata_NId, Update_Timestamp"
                sSQL = sSQL & " FROM " & m_userSelection.DataPrefix & "Area_Map_Layer"
                If p_NIDs.Length > 0 Then
                    sSQL = sSQL & " WHERE Layer_NId in (" & p_NIDs & ")"
                End If
            Case "AREA_FEAT"
                sSQL = "SELECT Feature_Type_NId, Feature_Type"
                sSQL = sSQL & " FROM " & m_userSelection.DataPrefix & "Area_Feature_Type" & m_userSelection.DefaultLanguage
                If p_NIDs.Length > 0 Then
                    sSQL = sSQL & " WHERE Feature_Type_NId in (" & p_NIDs & ")"
                End If
            ' AREA_META filters on Layer_NId, so callers pass layer NIds here, not metadata NIds.
            Case "AREA_META"
                sSQL = "SELECT Metadata_NId, Layer_NId, Metadata_Text, Layer_Name"
                sSQL = sSQL & " FROM " & m_userSelection.DataPrefix & "Area_Map_Metadata" & m_userSelection.DefaultLanguage
                If p_NIDs.Length > 0 Then
                    sSQL = sSQL & " WHERE Layer_NId in (" & p_NIDs & ")"
                End If
            Case "AREA_LVL"
                sSQL = "SELECT Level_NId, Area_Level, Area_Level_Name"
                sSQL = sSQL & " FROM " & m_userSelection.DataPrefix & "Area_Level" & m_userSelection.DefaultLanguage
                If p_NIDs.Length > 0 Then
                    sSQL = sSQL & " WHERE Level_NId in (" & p_NIDs & ")"
                End If

            Case "FNT"
                sSQL = "SELECT FootNote_NId, FootNote, FootNote_GId"
                sSQL = sSQL & " FROM " & m_userSelection.DataPrefix & "FootNote" & m_userSelection.DefaultLanguage
                'Remove footnote_Nid -1 match
                sSQL = sSQL & " WHERE FootNote_NId <> -1 "
                If p_NIDs.Length > 0 Then
                    sSQL = sSQL & " AND FootNote_NId in (" & p_NIDs & ")"
                End If

            Case "TIME"
                sSQL = "SELECT TimePeriod_NId, TimePeriod"
                sSQL = sSQL & " FROM " & m_userSelection.DataPrefix & "TimePeriod"
                If p_NIDs.Length > 0 Then
                    sSQL = sSQL & " WHERE TimePeriod_NId in (" & p_NIDs & ")"
                End If

            ' IC_IUS filters by IUSNId, so p_NIDs selects classification links for given IUS rows,
            ' not for given classifications.
            Case "IC_IUS"
                sSQL = "SELECT IC_IUSNId, IC_NId, IUSNId"
                sSQL = sSQL & " FROM " & m_userSelection.DataPrefix & "Indicator_Classifications_IUS"
                If p_NIDs.Length > 0 Then
                    sSQL = sSQL & " WHERE IUSNId in (" & p_NIDs & ")"
                End If

            Case "IC"
                sSQL = "SELECT IC_NId, IC_Parent_NId, IC_GId, IC_Name, IC_Global, IC_Info, IC_Type"
                sSQL = sSQL & " FROM " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage
                If p_NIDs.Length > 0 Then
                    sSQL = sSQL & " WHERE IC_NId in (" & p_NIDs & ")"
                End If

        End Select

        ' sSQL is set only by the Case branches above.
        Return ExtractDataView(sSQL)
    End Function

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Data_GetDataNID_Fast
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' Purpose:	Execute the SQL using ExecuteReader method of <see cref="DataBase">DataBase</see>  object
    '''             It will be much faster as this does not populate data in the dataset    
    ''' 
    ''' Signature:
    ''' Change History
    ''' Date           Reason
    ''' 20 12Nov2013 Get only the efective columns</remarks>
    Public Function Data_GetDataNID_Fast() As Object

        ' The Catch block only rethrows, so any exception from building or running the query
        ' reaches the caller with its original stack trace.
        Try

            ' The result is the reader returned by ExecuteReader, typed as Object. Rows are
            ' streamed from the connection instead of being loaded into a DataSet, so the caller
            ' must read and close it. CommandBehavior.Default does not close the connection when
            ' the reader is closed.
            Return m_ActiveConnection.ExecuteReader(Me.MainQuery("", True, ""), CommandBehavior.Default)

        Catch ex As Exception
            Throw
        End Try

    End Function

#Region "Map_GetAreas"
    ''' ------------------------------------------------------------------
    ''' <summary>
    ''' Map_GetAreas
    ''' </summary>
    ''' <param name="p_Level"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' -------------------------------------------------------------------
    Public Function Map_GetAreas(ByVal p_Destinationpath As String, ByVal p_Level As Integer) As DataView
        ' Returns map areas
        Map_GetAreas = ExtractDataView("SELECT DISTINCT AML.Layer_NId,AMM.Layer_Name, " & _
                                        "AML.Layer_Type,A.Area_Level,AML.Start_Date,AML.End_Date,AM.Feature_Layer FROM  " & m_userSelection.DataPrefix & "Area" & _
                        m_userSelection.DefaultLanguage & " A ," & m_userSelection.DataPrefix & _
                        "Area_Map AM ," & m_userSelection.DataPrefix & "Area_Map_Layer AML," & _
                        m_userSelection.DataPrefix & "Area_Map_Metadata" & m_userSelection.DefaultLanguage & " AMM  WHERE AML.Layer_Nid = AM.Layer_NId " & _
                        "AND AM.Area_Nid=A.Area_NID AND AMM.Layer_NId=AML.Layer_Nid AND A.Area_Level=" & _
                        p_Level)
        ' The assignment above sets the function result. Map_GetLayerObject then receives that
        ' same view and the destination path before the method returns. The path is passed on as
        ' given; the folder is not created here.
        Me.Map_GetLayerObject(p_Destinationpath, Map_GetAreas)
    End Function
#End Region

#Region "Data_GetMapData"
    ''' <summary>
    ''' Builds the distinct indicator, unit and subgroup combinations that have data rows matching
    ''' the current user selection, with names from the language tables, ordered for display.
    ''' </summary>
    Public Function Map_IUS(Optional ByVal p_IndicatorNID As Integer = -1, _
                            Optional ByVal p_UnitNID As Integer = -1, _
                            Optional ByVal p_SubgroupNID As Integer = -1) As DataView
        ' m_NumericDataOnly is set for the length of this method and cleared at the end. Within
        ' this method it makes the numeric-value condition at 382 apply on every call.
        m_NumericDataOnly = True

        Dim sSql As String

        sSql = "SELECT DISTINCT IUS.Indicator_Nid,IUS.Unit_Nid,IUS.Subgroup_Val_Nid," & _
                    "I.Indicator_Name,U.Unit_Name,S.Subgroup_Val FROM " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & _
                    m_userSelection.DataPrefix & "Data D," & _
                    m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I ," & _
                    m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," & _
                    m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S " & _
                    "WHERE IUS.IUSNID=D.IUSNID AND U.Unit_Nid=IUS.Unit_Nid AND I.Indicator_Nid=IUS.Indicator_NId " & _
                    "AND S.Subgroup_Val_NId=IUS.Subgroup_Val_NId"

        'Filter by Indicators
        If m_userSelection.Indicators.Length > 0 Then
            ' The first indicator filter checks IUS.IUSNID or I.Indicator_nid, depending on
            ' ShowIUS, in the same way as Export_MDB_GetDataNIds.
            If m_userSelection.ShowIUS Then
                ' Show by IUSn
                sSql = sSql & " AND IUS.IUSNID in (" & m_userSelection.Indicators & ")"
            Else
                ' Show by Indicator_Nid
                sSql = sSql & " AND I.Indicator_nid in (" & m_userSelection.Indicators & ")"
            End If
        End If

        ' Extract Data for SPECIFIC IUS, overrides Selected Indicator/Areas/Filters
        If p_IndicatorNID > 0 AndAlso p_UnitNID > 0 AndAlso p_SubgroupNID > 0 Then
            ' These conditions are only added when all three NIds are positive; otherwise they are
            ' ignored. They are ANDed onto the selection filters already added, so they narrow
            ' those results. For example, (5, 2, 9) keeps only indicator 5, unit 2 and subgroup 9.
            sSql = sSql & " AND IUS.Indicator_nid =" & p_IndicatorNID & _
                          " AND IUS.Unit_NID=" & p_UnitNID & _
                          " AND IUS.Subgroup_Val_NId=" & p_SubgroupNID
        End If

        ' The indicator selection is applied again here, this time against IUS.Indicator_Nid or
        ' D.IUSNID. Because the WHERE clause joins IUS.IUSNID to D.IUSNID, both columns refer to
        ' the same IUS.
        If m_userSelection.Indicators.Length > 0 Then
            If m_userSelection.ShowIUS = False Then
                sSql = sSql & " AND IUS.Indicator_Nid in (" & _
                    m_userSelection.Indicators & ") "
            Else
                sSql = sSql & " AND D.IUSNID in (" & _
                    m_userSelection.Indicators & ")"
            End If
        End If

        'Filter by Areas
        If m_userSelection.Areas.Length > 0 Then
            sSql = sSql & " AND D.Area_NId in (" & m_userSelection.Areas & ")"
        End If

        'Filter by Time
        If m_userSelection.Time.Length > 0 Then
            sSql = sSql & " AND D.Timeperiod_NId in (" & _
                m_userSelection.Time & ")"
        End If
        'Filter by Extra filter
        If m_userSelection.Filters.Length > 0 Then
            sSql = sSql & " AND " & m_userSelection.Filters
        End If

        'Remove deleted DataNIds
        If m_userSelection.NormalDeleted.Length > 0 Then
            sSql = sSql & " AND D.Data_Nid NOT IN (" & m_userSelection.NormalDeleted & ")"
        End If

        'Remove deleted source
        If m_userSelection.SourceDeleted.Length > 0 Then
            If m_userSelection.FilterBySource Then
                sSql = sSql & " AND D.Source_Nid NOT IN (" & ToNumericList(m_userSelection.SourceDeleted) & ")"
            Else
                sSql = sSql & " AND " & _
                    DataBase.TypeCastToString("D.IUSNID", m_userSelection.ServerType) & "+ '_' + " & DataBase.TypeCastToString("D.Source_Nid", m_userSelection.ServerType) & " NOT IN (" & ToQuotedList(m_userSelection.SourceDeleted) & ")"
            End If
        End If

        ' Unlike in Export_MDB_GetDataNIds, IUS is always joined in this query, so subgroup and
        ' unit exclusions need no extra join flag.
        If m_userSelection.SubgroupDeleted.Length > 0 Then
            If m_userSelection.FilterBySubgroup = True Then
                sSql = sSql & " AND IUS.Subgroup_Val_NId NOT IN (" & _
                        ToNumericList(m_userSelection.SubgroupDeleted) & ")"
            Else
                sSql = sSql & " AND " & _
                DataBase.TypeCastToString("IUS.Indicator_NId", m_userSelection.ServerType) & " + '_' + " & DataBase.TypeCastToString("IUS.Subgroup_Val_NId", m_userSelection.ServerType) & " NOT IN (" & ToQuotedList(m_userSelection.SubgroupDeleted) & ")"
            End If
        End If

        If m_userSelection.UnitDeleted.Length > 0 Then
            If m_userSelection.FilterByUnit = True Then
                sSql = sSql & " AND IUS.Unit_NId NOT IN (" & m_userSelection.UnitDeleted & ")"
            Else
                sSql = sSql & " AND " & _
                    DataBase.TypeCastToString("IUS.Indicator_NId", m_userSelection.ServerType) & "+ '_' + " & DataBase.TypeCastToString("IUS.Unit_NId", m_userSelection.ServerType) & " NOT IN (" & m_userSelection.UnitDeleted & ")"
            End If
        End If

        If m_NumericDataOnly Then
            ' The condition that DataBase.GetNumericValues builds for D.Data_Value on the current
            ' server type is appended, so only rows passing that test contribute combinations.
            sSql = sSql & " AND " & DataBase.GetNumericValues("D.Data_Value", m_userSelection.ServerType)
        End If
        ' Rows are ordered by indicator, unit and subgroup, so all combinations for one indicator
        ' come out together.
        sSql = sSql & " ORDER BY IUS.Indicator_Nid,IUS.Unit_Nid,IUS.Subgroup_Val_Nid"
        With m_ActiveConnection
            Dim dsTemp As DataSet = .ExecuteDataset(sSql)
            ' The first table is copied so that the returned view does not belong to dsTemp, which
            ' is disposed on the next line.
            Map_IUS = dsTemp.Tables(0).Copy.DefaultView
            dsTemp.Dispose()
            dsTemp = Nothing
        End With
        m_NumericDataOnly = False
    End Function

    ''' <summary>
    ''' This overload takes comma-separated NId lists as text. It loads a data view and narrows it
    ''' with a DataView RowFilter instead of a new SQL query.
    ''' </summary>
    Public Function Map_GetData(ByVal p_IndicatorNId As String, Optional ByVal p_Unit_Nid As String = "", Optional ByVal p_SubgroupNID As String = "", _
                                    Optional ByVal p_TimePeriod As Integer = 0, Optional ByVal p_Area_Level As Integer = -1) As DataView
        m_NumericDataOnly = True
        Dim dvMain As DataView
        Dim strSel As String = ""
        ' When a time period is given, the data source follows FilterType: MRD uses the
        ' most-recent data and Normal uses Data_GetDataView_Fast. Without a time period,
        ' most-recent data is always used.
        If p_TimePeriod > 0 Then
            Select Case m_userSelection.FilterType
                Case CurrentFilterType.MRD
                    dvMain = Data_GetMostRecent(True)
                Case CurrentFilterType.Normal
                    dvMain = Data_GetDataView_Fast(True)
            End Select
        Else
            ' FilterType is saved before Data_GetMostRecent and restored after it, so the user's
            ' filter type holds the same value afterwards whatever that call does to it.
            Dim rOldFilter As CurrentFilterType = m_userSelection.FilterType
            dvMain = Data_GetMostRecent(True)
            m_userSelection.FilterType = rOldFilter
            rOldFilter = Nothing
        End If

        ' A missing or empty view is returned as it is, before any row filter is built.
        If dvMain Is Nothing OrElse dvMain.Count = 0 Then Return dvMain

        If p_IndicatorNId.Length > 0 Then
            If strSel.Length > 0 Then
                strSel = strSel & " AND "
            End If
            ' The row filter uses DataView expression syntax over the columns of dvMain, not SQL.
            ' For example, indicators "3,4" with time period 7 give "Indicator_NId in (3,4) AND
            ' TimePeriod_NId =7".
            strSel = strSel & "Indicator_NId in (" & p_IndicatorNId & ")"
        End If
        If p_Unit_Nid.Length > 0 Then
            If strSel.Length > 0 Then
                strSel = strSel & " AND "
            End If
            strSel = strSel & "Unit_NId in (" & p_Unit_Nid & ")"
        End If
        If p_SubgroupNID.Length > 0 Then
            If strSel.Length > 0 Then
                strSel = strSel & " AND "
            End If
            strSel = strSel & "Subgroup_Val_NId in (" & p_SubgroupNID & ")"
        End If
        If p_TimePeriod > 0 Then
            If strSel.Length > 0 Then
                strSel = strSel & " AND "
            End If
            strSel = strSel & " TimePeriod_NId =" & p_TimePeriod
        End If
        ' The test is p_Area_Level > -1, so level 0 is a valid filter; only the default -1 skips
        ' the area-level condition.
        If p_Area_Level > -1 Then
            If strSel.Length > 0 Then strSel = strSel & " AND "
            strSel = strSel & " Area_Level =" & p_Area_Level
        End If

        If dvMain.RowFilter.Length > 0 Then
            ' A filter already on the view is kept and ANDed in front. For example, "Area_NId in
            ' (1,2)" becomes "Area_NId in (1,2) AND Indicator_NId in (3)".
            strSel = dvMain.RowFilter & " AND " & strSel
        End If
        dvMain.RowFilter = strSel

        m_NumericDataOnly = False

        Return dvMain

    End Function

    ''' <summary>
    ''' This integer overload matches single NIds with equality tests. With a time period it always
    ''' reads AvailableDataView_Fast, whatever FilterType is set to.
    ''' </summary>
    Public Function Map_GetData(ByVal p_IndicatorNId As Integer, Optional ByVal p_Unit_Nid As Integer = -1, Optional ByVal p_SubgroupNID As Integer = -1, _
                                    Optional ByVal p_TimePeriod As Integer = 0, Optional ByVal p_Area_Level As Integer = -1) As DataView

        m_NumericDataOnly = True
        Dim dvMain As DataView
        Dim strSel As String = ""
        If p_TimePeriod > 0 Then
            dvMain = AvailableDataView_Fast(True)
        Else
            Dim rOldFilter As CurrentFilterType = m_userSelection.FilterType
            dvMain = Data_GetMostRecent(True)
            m_userSelection.FilterType = rOldFilter
            rOldFilter = Nothing
        End If

        If dvMain Is Nothing OrElse dvMain.Count = 0 Then Return dvMain

        ' When indicator, unit and subgroup are all left at -1, the view is narrowed to the IUS of
        ' its first row. For example, if dvMain(0) has IUSNID 12, the filter starts " IUSNID=12".
        ' Otherwise only the NIds greater than 0 are added.
        If p_IndicatorNId = -1 AndAlso p_Unit_Nid = -1 AndAlso p_SubgroupNID = -1 Then
            strSel = strSel & " IUSNID=" & dvMain(0)("IUSNID").ToString
        Else
            If p_IndicatorNId > 0 Then
                If strSel.Length > 0 Then
                    strSel = strSel & " AND "
                End If
                strSel = strSel & "Indicator_NId=" & p_IndicatorNId
            End If
            If p_Unit_Nid > 0 Then
                If strSel.Length > 0 Then
                    strSel = strSel & " AND "
                End If
                strSel = strSel & "Unit_NId=" & p_Unit_Nid
            End If
            If p_SubgroupNID > 0 Then
                If strSel.Length > 0 Then
                    strSel = strSel & " AND "
                End If
                strSel = strSel & "Subgroup_Val_NId=" & p_SubgroupNID
            End If
        End If
        If p_TimePeriod > 0 Then
            If strSel.Length > 0 Then
                strSel = strSel & " AND "
            End If
            strSel = strSel & " TimePeriod_NId =" & p_TimePeriod
        End If
        If p_Area_Level > -1 Then
            If strSel.Length > 0 Then
                strSel = strSel & " AND "
            End If
            strSel = strSel & " Area_Level =" & p_Area_Level
        End If

        If dvMain.RowFilter.Length > 0 Then
            strSel = dvMain.RowFilter & " AND " & strSel
        End If
        ' The combined filter is set on the same view that was loaded, so the caller receives
        ' dvMain already narrowed. Any earlier RowFilter is ANDed in front at 509.
        dvMain.RowFilter = strSel

        m_NumericDataOnly = False

        Return dvMain

    End Function
#End Region

#Region "Map_GetLayerWTime"
    ''' <summary>
    ''' Returns distinct time period, area and map layer triples for areas that have both map
    ''' records and data rows.
    ''' </summary>
    Public Function Map_GetLayerWTime() As DataView

        Dim strSelect As String = ""
        Dim strWhere As String = ""

        strSelect = "SELECT DISTINCT D.TimePeriod_Nid,D.Area_NID, AM.Layer_NId FROM  " & m_userSelection.DataPrefix & "Area" & _
        m_userSelection.DefaultLanguage & " A ," & m_userSelection.DataPrefix & _
        "Area_Map AM, " & m_userSelection.DataPrefix & "Data D "

        ' The base join conditions are always present, so every later filter is prefixed with AND.
        strWhere = "AM.Area_Nid=A.Area_NID AND A.Area_Nid=D.Area_NId"
        'Filter by Selected Area
        If m_userSelection.Areas.Length > 0 Then
            ' When areas are selected, only the area filter applies; the indicator and time
            ' filters in the Else branch are skipped entirely.
            If strWhere.Length > 0 Then
                strWhere = strWhere & " AND "
            End If
            strWhere = strWhere & " A.Area_Nid in (" & _
                m_userSelection.Areas & ") "
        Else
            'Filter by Selected Indicator
            If m_userSelection.Indicators.Length > 0 AndAlso _
                    m_userSelection.ShowIUS = False Then
                ' Indicator_Unit_Subgroup is added to the FROM list only when matching by
                ' indicator NId. This is the same case in which the WHERE clause below names IUS
                ' and joins it to D.
                strSelect = strSelect & "," & m_userSelection.DataPrefix & _
                        "Indicator_Unit_Subgroup IUS"
            End If

            If m_userSelection.Indicators.Length > 0 Then
                If strWhere.Length > 0 Then
                    strWhere = strWhere & " AND "
                End If
                If m_userSelection.ShowIUS = True Then
                    ' Show by IUSn
                    strWhere = strWhere & " D.IUSNID in (" & m_userSelection.Indicators & ")"
                Else
                    ' Show by Indicator_Nid
                    strWhere = strWhere & " IUS.IUSNID=D.IUSNID AND " & _
                        "IUS.Indicator_NId in (" & m_userSelection.Indicators & ")"
                End If
            End If

            If m_userSelection.Time.Length > 0 Then
                If strWhere.Length > 0 Then
                    strWhere = strWhere & " AND "
                End If
                strWhere = strWhere & " D.TimePeriod_Nid in (" & m_userSelection.Time & ")"
            End If

        End If

        strSelect = strSelect & " WHERE " & strWhere

        Return ExtractDataView(strSelect)
    End Function
#End Region

    Public Function Map_GetLayerInfo(ByVal p_DestinationFolder As String, ByVal p_LayerName As String) As DataView

        Dim strSql As String

        ' Any single quote in the layer name is doubled, so a name such as Rivers' becomes
        ' 'Rivers''' and the literal is not broken. Only rows whose metadata Layer_Name matches
        ' exactly are returned.
        strSql = "SELECT DISTINCT AML.Layer_Nid,AMM.Layer_Name,AML.Start_Date,AML.End_Date FROM " & m_userSelection.DataPrefix & "Area_Map_Layer AML," & m_userSelection.DataPrefix & "Area_Map_Metadata" & m_userSelection.DefaultLanguage & " AMM " & _
                 "WHERE AML.Layer_NId=AMM.Layer_NId AND AMM.Layer_Name='" & Replace(p_LayerName, "'", "''") & "'"
        Map_GetLayerInfo = ExtractDataView(strSql)
        ' The matched layer rows and the destination folder are passed to Map_GetLayerObject. The
        ' same view is returned to the caller afterwards.
        Me.Map_GetLayerObject(p_DestinationFolder, Map_GetLayerInfo)
    End Function

    Public Function Map_DistinctLayer() As DataView
        Dim Sql As String
        Sql = "SELECT DISTINCT AML.Layer_Nid,AMM.Layer_Name,AML.Start_Date,AML.End_Date FROM " & m_userSelection.DataPrefix & "Area_Map_Layer AML," & _
        m_userSelection.DataPrefix & "Area_Map_Metadata" & m_userSelection.DefaultLanguage & " AMM " & _
         "WHERE AML.Layer_NId=AMM.Layer_NId "

        ' This query has no filter, so it lists every layer that has a metadata row in the current
        ' language, along with its dates.
        Map_DistinctLayer = ExtractDataView(Sql)
    End Function


    Public Function Area_GetLayers(ByVal p_Destinationpath As String, Optional ByVal p_LayerNids As String = "") As DataView

        Dim sSql As String
        sSql = "SELECT AML.Layer_NId, AMM.Layer_Name,AML.Layer_Type,AML.MinX,AML.MinY,AML.MaxX,AML.MaxY,AML.Start_Date,AML.End_Date FROM " & m_userSelection.DataPrefix & "Area_Map_Layer AML," & _
                        m_userSelection.DataPrefix & "Area_Map_Metadata" & m_userSelection.DefaultLanguage & _
                        " AMM WHERE AML.Layer_Nid=AMM.Layer_Nid "
        ' p_LayerNids is inserted into IN ( ) exactly as given, so it must be a comma-separated
        ' list of numbers. When it is empty, every layer is returned.
        If p_LayerNids.Length > 0 Then
            sSql = sSql & " AND AML.Layer_NId in (" & p_LayerNids & ")"
        End If

        Area_GetLayers = ExtractDataView(sSql)

        'create directory if not exist
        If Not Directory.Exists(p_Destinationpath) Then
            ' The destination folder is created before Map_GetLayerObject is called, so that call
            ' always gets an existing folder. Map_GetAreas and Map_GetLayerInfo pass their path on
            ' without this step.
            Directory.CreateDirectory(p_Destinationpath)
        End If
        Me.Map_GetLayerObject(p_Destinationpath, Area_GetLayers)

    End Function

    Public Function Map_GetLayerNames(ByVal p_LayerNID As String) As DataView
        ' p_LayerNID is concatenated straight into the equality test, so it must be numeric text
        ' for a single layer.
        Return ExtractDataView("SELECT DISTINCT A.Area_ID,A.Area_Name FROM " & m_userSelection.DataPrefix & "Area" & _
                m_userSelection.DefaultLanguage & " A," & m_userSelection.DataPrefix & "Area_Map AM " & _
                " WHERE A.Area_NID=AM.Area_NId AND AM.Layer_NId=" & p_LayerNID)

    End Function

    Public Function Area_GetMapLayerName(ByVal iAreaNId As Integer) As DataView

        'Passing the AreaNId, you will get all the corresponding common Map Layer NId, Layer name
        Dim strSQL As String = ""

        ' AM.Feature_Layer=0 keeps only map rows whose Feature_Layer is 0. The three-table join
        ' then returns each such layer of the area once, with its name in the current language.
        strSQL = "SELECT DISTINCT AML.Layer_NId, AMM.Layer_Name FROM  " & _
              m_userSelection.DataPrefix & "Area_Map AM ," & m_userSelection.DataPrefix & _
              "Area_Map_Layer AML ," & m_userSelection.DataPrefix & "Area_Map_Metadata" & _
              m_userSelection.DefaultLanguage & " AMM  WHERE AMM.Layer_NId=AML.Layer_Nid AND AML.Layer_Nid = AM.Layer_NId AND AM.Feature_Layer=0 " & _
              " AND AM.Area_Nid=" & iAreaNId

        ' This query runs through m_ActiveConnection.ExtractDataView directly, not through the
        ' class's own ExtractDataView used by the other methods.
        Return m_ActiveConnection.ExtractDataView(strSQL)

    End Function


End Class
