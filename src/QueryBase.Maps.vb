Imports System.Data.SqlClient
Imports System.IO
Imports System.Globalization
Imports DI5_DB

Partial Public Class QueryBase
    Implements IDisposable

#Region " Vars "

#Region " Functions "
    ''' <summary>
    ''' Returns one row with the count, minimum and maximum of the numeric data values in the
    ''' current data view. The result can be narrowed to indicator, unit and subgroup ids. p_MRD
    ''' forces the most-recent view; otherwise the user's FilterType chooses between the most-recent
    ''' view and the normal or notes view. Minimum and maximum go through
    ''' DataBase.MakeRegionalNumericData. Only values passing DataBase.GetNumericValues are counted,
    ''' so text entries in Data_Value are not part of the result.
    ''' </summary>
    Public Function MAP_IUS_MinMax(Optional ByVal p_IndicatorNID As String = "", Optional ByVal p_UnitNID As String = "", Optional ByVal p_SubgroupNID As String = "", Optional ByVal p_MRD As Boolean = False) As DataView
        Dim strSQL As String
        Dim dvData As DataView

        ' FilterType is read before Data_GetMostRecent and written back after it, so the caller's
        ' filter mode is the same on return whatever the fetch does to it.
        If p_MRD Then
            Dim CurFilterType As CurrentFilterType = m_userSelection.FilterType
            dvData = Data_GetMostRecent(True)
            ' With the notes filter on, the notes data ids are ANDed onto any row filter the view
            ' already carries rather than replacing it, so the most-recent restriction is kept.
            If m_userSelection.NotesFilter Then
                If dvData.RowFilter.Length > 0 Then
                    dvData.RowFilter = dvData.RowFilter & " And Data_NId in (" & m_userSelection.Notes_DataNIds & ")"
                Else
                    dvData.RowFilter = "Data_NId in (" & m_userSelection.Notes_DataNIds & ")"
                End If
            End If
            m_userSelection.FilterType = CurFilterType
        Else
            Select Case m_userSelection.FilterType
                Case CurrentFilterType.MRD
                    dvData = Data_GetMostRecent(True)
                    If m_userSelection.NotesFilter Then
                        If dvData.RowFilter.Length > 0 Then
                            dvData.RowFilter = dvData.RowFilter & " And Data_NId in (" & m_userSelection.Notes_DataNIds & ")"
                        Else
                            dvData.RowFilter = "Data_NId in (" & m_userSelection.Notes_DataNIds & ")"
                        End If
                    End If
                ' In normal mode the notes filter is applied by choosing a different fetch, not by
                ' adding a row filter.
                Case CurrentFilterType.Normal
                    If m_userSelection.NotesFilter Then
                        dvData = Data_GetNotesDataView_Fast(m_userSelection.Notes_DataNIds, True)
                    Else
                        dvData = Data_GetDataView_Fast(True)
                    End If
            End Select
        End If

        Dim drvData As DataRowView
        Dim strDataNIds As String = ""
        ' Collects the Data_NId of every row visible through the view's row filter into one string
        ' with a leading comma, e.g. rows 11 and 12 give ",11,12".
        For Each drvData In dvData
            strDataNIds &= "," & drvData("Data_NId").ToString()
        Next
        ' An empty view becomes ",0", so the IN list below is never empty and the SQL stays valid.
        If strDataNIds.Length = 0 Then strDataNIds = ",0"

        If strDataNIds.Length > 0 Then
            ' Mid from position 2 drops the leading comma, so ",11,12" becomes "11,12".
            strDataNIds = Mid(strDataNIds, 2)
            ' Data and IUS are joined so the optional id conditions below can test the IUS columns
            ' against the collected data rows.
            strSQL = "SELECT Count(D.Data_Value) as DV_COUNTS, MIN(" & DataBase.MakeRegionalNumericData(m_userSelection.ServerType, "D.Data_Value") & ") as MINIMUM, MAX(" & DataBase.MakeRegionalNumericData(m_userSelection.ServerType, "D.Data_Value") & ") as MAXIMUM FROM " & m_userSelection.DataPrefix & "DATA D," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS  WHERE D.IUSNID = IUS.IUSNID AND D.Data_NId IN (" & strDataNIds & ")  AND " & DataBase.GetNumericValues("D.Data_Value", m_userSelection.ServerType)
            ' Each id argument passes through ToNIdList and adds its condition only when it is not
            ' empty; with all three empty the figures cover every collected data row.
            If p_IndicatorNID <> "" Then
                strSQL &= " AND IUS.Indicator_NId IN (" & ToNIdList(p_IndicatorNID) & ") "
            End If
            If p_UnitNID <> "" Then
                strSQL &= " AND IUS.Unit_NId IN (" & ToNIdList(p_UnitNID) & ") "
            End If
            If p_SubgroupNID <> "" Then
                strSQL &= " AND IUS.Subgroup_Val_NId IN (" & ToNIdList(p_SubgroupNID) & ") "
            End If
        End If

        ' The first table's default view holds the single aggregate row with DV_COUNTS, MINIMUM
        ' and MAXIMUM.
        Return m_ActiveConnection.ExecuteDataset(strSQL).Tables(0).DefaultView
    End Function

    ''' <summary>
    ''' Returns the data view narrowed by a row filter built from comma lists of indicator, unit and
    ''' subgroup ids, plus a time period and an area level. A time period above zero uses the
    ''' current FilterType's view and filters on that period. Zero or less always takes the
    ''' most-recent view. m_NumericDataOnly is True while the view is fetched and is set back to
    ''' False at the end.
    ''' </summary>
    Public Function Map_GetData(ByVal p_IndicatorNId As String, Optional ByVal p_Unit_Nid As String = "", Optional ByVal p_SubgroupNID As String = "", Optional ByVal p_TimePeriod As Integer = 0, Optional ByVal p_Area_Level As Integer = -1) As DataView
        Dim dvData As DataView
        m_NumericDataOnly = True
        Dim strFilter As String = ""

        If p_TimePeriod > 0 Then
            Select Case m_userSelection.FilterType
                Case CurrentFilterType.MRD
                    dvData = Data_GetMostRecent(True)
                    If m_userSelection.NotesFilter Then
                        If dvData.RowFilter.Length > 0 Then
                            dvData.RowFilter = dvData.RowFilter & " And Data_NId in (" & m_userSelection.Notes_DataNIds & ")"
                        Else
                            dvData.RowFilter = "Data_NId in (" & m_userSelection.Notes_DataNIds & ")"
                        End If
                    End If
                Case CurrentFilterType.Normal
                    If m_userSelection.NotesFilter Then
                        dvData = Data_GetNotesDataView_Fast(m_userSelection.Notes_DataNIds, True)
                    Else
                        dvData = Data_GetDataView_Fast(True)
                    End If
            End Select
        Else
            Dim CurFilterType As CurrentFilterType = m_userSelection.FilterType
            dvData = Data_GetMostRecent(True)
            If m_userSelection.NotesFilter Then
                If dvData.RowFilter.Length > 0 Then
                    dvData.RowFilter = dvData.RowFilter & " And Data_NId in (" & m_userSelection.Notes_DataNIds & ")"
                Else
                    dvData.RowFilter = "Data_NId in (" & m_userSelection.Notes_DataNIds & ")"
                End If
            End If
            m_userSelection.FilterType = CurFilterType
        End If

        ' An empty view is returned as it is, with no filter added.
        If dvData.Count = 0 Then
            Return dvData
        End If

        ' The string arguments go straight into IN lists, so each must already be a
        ' comma-separated id list such as "5,7". Conditions are joined with AND only after the
        ' first one.
        If p_IndicatorNId.Length > 0 Then
            If strFilter.Length > 0 Then
                strFilter &= " AND "
            End If
            strFilter &= "Indicator_NId in (" & p_IndicatorNId & ")"
        End If
        If p_Unit_Nid.Length > 0 Then
            If strFilter.Length > 0 Then
                strFilter &= " AND "
            End If
            strFilter &= "Unit_NId in (" & p_Unit_Nid & ")"
        End If
        If p_SubgroupNID.Length > 0 Then
            If strFilter.Length > 0 Then
                strFilter &= " AND "
            End If
            strFilter &= "Subgroup_Val_NId in (" & p_SubgroupNID & ")"
        End If
        ' Example: indicators "5,7" and period 3 with no other arguments build "Indicator_NId in
        ' (5,7) AND  TimePeriod_NId =3".
        If p_TimePeriod > 0 Then
            If strFilter.Length > 0 Then
                strFilter &= " AND "
            End If
            strFilter &= " TimePeriod_NId =" & p_TimePeriod
        End If
        ' -1 means any level; 0 and above filter on Area_Level.
        If p_Area_Level > -1 Then
            If strFilter.Length > 0 Then
                strFilter &= " AND "
            End If
            strFilter &= " Area_Level =" & p_Area_Level
        End If

        ' A row filter already on the view, such as the notes restriction, is put first and the
        ' new conditions are ANDed after it, so assigning strFilter below does not drop it.
        If dvData.RowFilter.Length > 0 Then
            strFilter = dvData.RowFilter & If(strFilter.Length > 0, " AND " & strFilter, "")
        End If
        dvData.RowFilter = strFilter
        m_NumericDataOnly = False
        Return dvData
    End Function

    ''' <summary>
    ''' Integer form of Map_GetData taking single ids, where -1 means not given. A time period above
    ''' zero uses the notes view or AvailableDataView_Fast, whatever the FilterType. Zero or less
    ''' takes the most-recent view, as the string form does.
    ''' </summary>
    Public Function Map_GetData(ByVal p_IndicatorNId As Integer, Optional ByVal p_Unit_Nid As Integer = -1, Optional ByVal p_SubgroupNID As Integer = -1, Optional ByVal p_TimePeriod As Integer = 0, Optional ByVal p_Area_Level As Integer = -1) As DataView
        m_NumericDataOnly = True
        Dim dvData As DataView
        Dim strFilter As String = ""

        If p_TimePeriod > 0 Then
            If m_userSelection.NotesFilter Then
                dvData = Data_GetNotesDataView_Fast(m_userSelection.Notes_DataNIds, True)
            Else
                dvData = AvailableDataView_Fast(True)
            End If
        Else
            Dim CurFilterType As CurrentFilterType = m_userSelection.FilterType
            dvData = Data_GetMostRecent(True)
            If m_userSelection.NotesFilter Then
                If dvData.RowFilter.Length > 0 Then
                    dvData.RowFilter = dvData.RowFilter & " And Data_NId in (" & m_userSelection.Notes_DataNIds & ")"
                Else
                    dvData.RowFilter = "Data_NId in (" & m_userSelection.Notes_DataNIds & ")"
                End If
            End If
            m_userSelection.FilterType = CurFilterType
        End If

        If dvData.Count = 0 Then
            Return dvData
        End If

        ' With all three ids at -1 the view is narrowed to the IUSNID of its first row, so the
        ' caller gets one indicator-unit-subgroup combination; e.g. a first row with IUSNID 42
        ' gives " IUSNID=42". Which combination that is depends on the row order of the view.
        If p_IndicatorNId = -1 AndAlso p_Unit_Nid = -1 AndAlso p_SubgroupNID = -1 Then
            strFilter &= " IUSNID=" & dvData(0)("IUSNID").ToString()
        Else
            ' Only ids above zero add a condition, so 0 or -1 for one id leaves that dimension
            ' open while the others still filter; e.g. (5, -1, -1) filters on Indicator_NId=5
            ' alone.
            If p_IndicatorNId > 0 Then
                If strFilter.Length > 0 Then
                    strFilter &= " AND "
                End If
                strFilter &= "Indicator_NId=" & p_IndicatorNId
            End If
            If p_Unit_Nid > 0 Then
                If strFilter.Length > 0 Then
                    strFilter &= " AND "
                End If
                strFilter &= "Unit_NId=" & p_Unit_Nid
            End If
            If p_SubgroupNID > 0 Then
                If strFilter.Length > 0 Then
                    strFilter &= " AND "
                End If
                strFilter &= "Subgroup_Val_NId=" & p_SubgroupNID
            End If
        End If
        If p_TimePeriod > 0 Then
            If strFilter.Length > 0 Then
                strFilter &= " AND "
            End If
            strFilter &= " TimePeriod_NId =" & p_TimePeriod
        End If
        If p_Area_Level > -1 Then
            If strFilter.Length > 0 Then
                strFilter &= " AND "
            End If
            strFilter &= " Area_Level =" & p_Area_Level
        End If

        If dvData.RowFilter.Length > 0 Then
            strFilter = dvData.RowFilter & If(strFilter.Length > 0, " AND " & strFilter, "")
        End If
        dvData.RowFilter = strFilter
        m_NumericDataOnly = False
        Return dvData
    End Function

    ''' <summary>
    ''' Returns distinct time period, area and map layer triples for data rows whose areas have map
    ''' entries. A non-empty area selection is the only filter applied; without one, the selected
    ''' indicators and time periods are used instead.
    ''' </summary>
    Public Function Map_GetLayerWTime() As DataView
        Dim strSQL As String = ""
        Dim strWhere As String = ""
        Dim strUnion As String = ""

        strSQL = "SELECT DISTINCT D.TimePeriod_Nid,D.Area_NID, AM.Layer_NId FROM  " & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A ," & m_userSelection.DataPrefix & "Area_Map AM, " & m_userSelection.DataPrefix & "Data D "

        ' Area_Map links areas to layers, and data rows reach layers only through it, so areas
        ' with no Area_Map entry drop out of the result.
        strWhere = "AM.Area_Nid=A.Area_NID AND A.Area_Nid=D.Area_NId"

        If m_userSelection.Areas.Length > 0 Then
            If strWhere.Length > 0 Then
                strWhere &= " AND "
            End If
            strWhere &= " A.Area_Nid in (" & m_userSelection.Areas & ") "
        Else
            ' The IUS table joins the FROM list only when the indicator selection holds indicator
            ' ids. When ShowIUS is set, the selection holds IUSNIDs, which match D.IUSNID
            ' directly.
            If m_userSelection.Indicators.Length > 0 AndAlso Not m_userSelection.ShowIUS Then
                strSQL &= "," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS"
            End If

            If m_userSelection.Indicators.Length > 0 Then
                If strWhere.Length > 0 Then
                    strWhere &= " AND "
                End If
                If m_userSelection.ShowIUS Then
                    strWhere &= " D.IUSNID in (" & m_userSelection.Indicators & ")"
                Else
                    strWhere &= " IUS.IUSNID=D.IUSNID AND IUS.Indicator_NId in (" & m_userSelection.Indicators & ")"
                End If
            End If
            If m_userSelection.Time.Length > 0 Then
                If strWhere.Length > 0 Then
                    strWhere &= " AND "
                End If
                strWhere &= " D.TimePeriod_Nid in (" & m_userSelection.Time & ")"
            End If
        End If
        ' strWhere always starts with the join conditions, so the WHERE clause is never empty.
        strSQL &= " WHERE " & strWhere

        Return ExtractDataView(strSQL)
    End Function

    ''' <summary>
    ''' Looks up the layer with the given name in the default-language metadata and writes its shape
    ''' files into p_DestinationFolder. Single quotes in the name are doubled so the name stays
    ''' inside its SQL string literal, e.g. Cote d'Ivoire becomes Cote d''Ivoire.
    ''' </summary>
    Public Function Map_GetLayerInfo(ByVal p_DestinationFolder As String, ByVal p_LayerName As String) As DataView
        Dim strSQL As String = "SELECT DISTINCT AML.Layer_Nid,AMM.Layer_Name,AML.Start_Date,AML.End_Date FROM " & m_userSelection.DataPrefix & "Area_Map_Layer AML," & m_userSelection.DataPrefix & "Area_Map_Metadata" & m_userSelection.DefaultLanguage & " AMM WHERE AML.Layer_NId=AMM.Layer_NId AND AMM.Layer_Name='" & Replace(p_LayerName, "'", "''") & "'"
        Dim dv As DataView

        dv = ExtractDataView(strSQL)
        ' The folder is not created here, so it must already exist before Map_GetLayerObject opens
        ' its files in it.
        Map_GetLayerObject(p_DestinationFolder, dv)
        Return dv
    End Function

    ''' <summary>
    ''' Lists every map layer with its default-language name and date range, without writing any
    ''' files.
    ''' </summary>
    Public Function Map_DistinctLayer() As DataView
        Dim strSQL As String = "SELECT DISTINCT AML.Layer_Nid,AMM.Layer_Name,AML.Start_Date,AML.End_Date FROM " & m_userSelection.DataPrefix & "Area_Map_Layer AML," & m_userSelection.DataPrefix & "Area_Map_Metadata" & m_userSelection.DefaultLanguage & " AMM WHERE AML.Layer_NId=AMM.Layer_NId "

        Return ExtractDataView(strSQL)
    End Function

    ''' <summary>
    ''' Returns layer rows with type, bounding box and dates, for all layers or only those in
    ''' p_LayerNids, and writes their shape files to p_Destinationpath.
    ''' </summary>
    Public Function Area_GetLayers(ByVal p_Destinationpath As String, Optional ByVal p_LayerNids As String = "") As DataView
        Dim strSQL As String = "SELECT AML.Layer_NId, AMM.Layer_Name,AML.Layer_Type,AML.MinX,AML.MinY,AML.MaxX,AML.MaxY,AML.Start_Date,AML.End_Date FROM " & m_userSelection.DataPrefix & "Area_Map_Layer AML," & m_userSelection.DataPrefix & "Area_Map_Metadata" & m_userSelection.DefaultLanguage & " AMM WHERE AML.Layer_Nid=AMM.Layer_Nid "
        Dim dv As DataView

        If p_LayerNids.Length > 0 Then
            strSQL &= " AND AML.Layer_NId in (" & ToNIdList(p_LayerNids) & ")"
        End If

        dv = ExtractDataView(strSQL)
        ' The folder is created first because Map_GetLayerObject opens its files there, and
        ' creating a file in a missing folder fails.
        If Not (Directory.Exists(p_Destinationpath)) Then
            Directory.CreateDirectory(p_Destinationpath)
        End If

        Map_GetLayerObject(p_Destinationpath, dv)

        Return dv
    End Function
    Public Function Map_GetLayerNames(ByVal p_LayerNID As String) As DataView
        ' The layer id is compared with =, so p_LayerNID must yield a single id. The result lists
        ' the distinct area ids and names mapped to that layer.
        Return ExtractDataView("SELECT DISTINCT A.Area_ID,A.Area_Name FROM " & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A," & m_userSelection.DataPrefix & "Area_Map AM  WHERE A.Area_NID=AM.Area_NId AND AM.Layer_NId=" & ToNIdList(p_LayerNID))
    End Function

    Public Function Area_GetMapLayerName(ByVal iAreaNId As Integer) As DataView
        Dim strSql As String = ""
        ' Only rows with Feature_Layer=0 count, so feature layers attached to the area are left
        ' out.
        strSql = "SELECT DISTINCT AML.Layer_NId, AMM.Layer_Name FROM  " & m_userSelection.DataPrefix & "Area_Map AM ," & m_userSelection.DataPrefix & "Area_Map_Layer AML ," & m_userSelection.DataPrefix & "Area_Map_Metadata" & m_userSelection.DefaultLanguage & " AMM  WHERE AMM.Layer_NId=AML.Layer_Nid AND AML.Layer_Nid = AM.Layer_NId AND AM.Feature_Layer=0  AND AM.Area_Nid=" & iAreaNId
        Return (m_ActiveConnection.ExtractDataView(strSql))
    End Function

    ''' <summary>
    ''' For a given Area Nid, it returns a dataview 1x1 table where the value of the first and only field contains the area map location on the server.
    ''' If no map is found, this field will contain NULL
    ''' </summary>
    ''' <param name="iAreaNId">Area's Nid</param>
    ''' <param name="p_DestinationPath">Where the map will go on the server</param>
    ''' <returns>Dataview</returns>
    ''' <remarks></remarks>
    Public Function Area_GetMap(ByVal iAreaNId As Integer, ByVal p_DestinationPath As String) As DataView
        Dim strCmd As String = ""
        Dim dvLayers As DataView
        Dim drFiles As DataRow
        Dim dtFiles As DataTable

        ' Same layer lookup as Area_GetMapLayerName; the files of each layer found are then
        ' written to p_DestinationPath.
        strCmd = "SELECT DISTINCT AML.Layer_NId, AMM.Layer_Name FROM  " & m_userSelection.DataPrefix & "Area_Map AM ," & m_userSelection.DataPrefix & "Area_Map_Layer AML ," & m_userSelection.DataPrefix & "Area_Map_Metadata" & m_userSelection.DefaultLanguage & " AMM  WHERE AMM.Layer_NId=AML.Layer_Nid AND AML.Layer_Nid = AM.Layer_NId AND AM.Feature_Layer=0 AND AM.Area_Nid=" & iAreaNId
        dvLayers = ExtractDataView(strCmd)
        If Not (Directory.Exists(p_DestinationPath)) Then
            Directory.CreateDirectory(p_DestinationPath)
        End If
        Dim strReturn As String
        ' Map_GetLayerObject returns the .Shp path of the last layer row it processed, and that
        ' path becomes the single value in the one-row table.
        strReturn = Map_GetLayerObject(p_DestinationPath, dvLayers)
        dtFiles = New DataTable
        dtFiles.Columns.Add("AreaMapLocation", GetType(String))
        drFiles = dtFiles.NewRow
        drFiles("AreaMapLocation") = strReturn
        dtFiles.Rows.Add(drFiles)
        dtFiles.AcceptChanges()
        Return dtFiles.DefaultView
    End Function

    ''' <summary>
    ''' Returns the map layers for the current area selection and writes their shape files. Without
    ''' an area selection, it returns the layers for areas that have data matching the selected
    ''' indicators and time periods.
    ''' </summary>
    Public Function Map_GetAreas(ByVal p_DestinationPath As String) As DataView
        Dim strSql As String = ""
        Dim strWhere As String = ""
        Dim strUnion As String = ""

        strSql = "SELECT DISTINCT AML.Layer_NId,AMM.Layer_Name, AML.Layer_Type,A.Area_Level,AML.Start_Date,AML.End_Date,AM.Feature_Layer FROM  " & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A ," & m_userSelection.DataPrefix & "Area_Map AM ," & m_userSelection.DataPrefix & "Area_Map_Layer AML," & m_userSelection.DataPrefix & "Area_Map_Metadata" & m_userSelection.DefaultLanguage & " AMM "

        strWhere = " AML.Layer_Nid = AM.Layer_NId AND AM.Area_Nid=A.Area_NID AND AMM.Layer_NId=AML.Layer_Nid "

        If m_userSelection.Areas.Length > 0 Then
            If strWhere.Length > 0 Then
                strWhere &= " AND "
            End If
            strWhere &= " A.Area_Nid in (" & m_userSelection.Areas & ") "
        Else
            ' Without an area selection the Data table is joined, so areas are chosen through
            ' their data rows.
            strSql &= "," & m_userSelection.DataPrefix & "Data D"

            If m_userSelection.Indicators.Length > 0 AndAlso Not m_userSelection.ShowIUS Then
                strSql &= "," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS"
            End If
            If strWhere.Length > 0 Then
                strWhere &= " AND "
            End If
            strWhere &= " D.Area_Nid=A.Area_Nid"

            If m_userSelection.Indicators.Length > 0 Then
                If strWhere.Length > 0 Then
                    strWhere &= " AND "
                End If
                If m_userSelection.ShowIUS Then
                    strWhere &= " D.IUSNID in (" & m_userSelection.Indicators & ")"
                Else
                    strWhere &= " IUS.IUSNID=D.IUSNID AND IUS.Indicator_NId in (" & m_userSelection.Indicators & ")"
                End If
            End If
            If m_userSelection.Time.Length > 0 Then
                If strWhere.Length > 0 Then
                    strWhere &= " AND "
                End If
                strWhere &= " D.TimePeriod_Nid in (" & m_userSelection.Time & ")"
            End If
        End If

        ' Higher Layer_Type values come first, and within a type lower Area_Level values come
        ' before higher ones; files are written in this order.
        strSql &= " WHERE " & strWhere & " ORDER BY AML.Layer_Type DESC,A.Area_Level"


        Dim dtLayers As DataView

        dtLayers = m_ActiveConnection.ExecuteDataset(strSql).Tables(0).DefaultView
        If Not (Directory.Exists(p_DestinationPath)) Then
            Directory.CreateDirectory(p_DestinationPath)
        End If

        Map_GetLayerObject(p_DestinationPath, dtLayers)
        Return dtLayers
    End Function

    ''' <summary>
    ''' Returns the size string and the three raw file columns for one layer, so the caller can use
    ''' them without anything being written to disk.
    ''' </summary>
    Public Function Map_GetLayerObject_Online(ByVal iLyrNId As Integer) As DataView
        Return m_ActiveConnection.ExtractDataView("SELECT Layer_Size, Layer_Shp, Layer_Shx, Layer_Dbf FROM " & m_userSelection.DataPrefix & "Area_Map_Layer WHERE Layer_NId=" & iLyrNId)
    End Function
    ''' <summary>
    ''' Writes the .Shp, .Shx and .Dbf files of each layer row in p_LayerNIDs to p_DestinationPath,
    ''' named after the row's Layer_Name. Returns the .Shp path built for the last row. A layer is
    ''' rewritten only when its Update_Timestamp is later than the creation time of the existing
    ''' .Shp file, so repeated calls skip unchanged layers.
    ''' </summary>
    Public Function Map_GetLayerObject(ByVal p_DestinationPath As String, ByVal p_LayerNIDs As DataView) As String
        Dim drvCurRow As DataRowView
        Dim rsLayer As Object ' SqlDataReader
        Dim blnWrite As Boolean
        Dim dtLayerUpdateDateTime As DateTime
        Dim imageLayer As Byte()
        Dim bwLayer As BinaryWriter
        Dim imageLayerX As Byte()
        Dim bwLayerX As BinaryWriter
        Dim imageLayerDbf As Byte()
        Dim bwLayerDbf As BinaryWriter
        Dim ShpFile As FileStream
        Dim ShxFile As FileStream
        Dim DbfFile As FileStream
        Dim aryFileSize As String()
        Dim strLayerLocation As String

        For Each drvCurRow In p_LayerNIDs
            ' SequentialAccess streams the large binary columns. With it, columns must be read in
            ' select order, which is why the timestamp, the size and the three files are read as
            ' columns 0 to 4 in that order.
            rsLayer = m_ActiveConnection.ExecuteReader("SELECT Update_Timestamp, Layer_Size, Layer_Shp, Layer_Shx, Layer_Dbf FROM " & m_userSelection.DataPrefix & "Area_Map_Layer WHERE Layer_NId=" & drvCurRow.Item("Layer_NId").ToString, CommandBehavior.SequentialAccess)
            strLayerLocation = p_DestinationPath & "/" & drvCurRow.Item("Layer_Name").ToString & ".Shp"
            Do While rsLayer.Read()
                dtLayerUpdateDateTime = rsLayer.GetDateTime(0)
                blnWrite = False
                ' Only the .Shp file's presence and creation time decide whether all three files
                ' are rewritten.
                If File.Exists(strLayerLocation) Then
                    If (dtLayerUpdateDateTime > File.GetCreationTime(strLayerLocation)) Then
                        blnWrite = True
                    End If
                Else
                    blnWrite = True
                End If
                If blnWrite Then
                    ' Layer_Size holds the three byte counts as a comma list in the order shp,
                    ' shx, dbf; e.g. "1000,108,546" sizes the buffers to 1000, 108 and 546 bytes.
                    aryFileSize = rsLayer.GetString(1).Split(","c)
                    ' ReDim takes the upper index, so the count minus one is used: 1000 bytes need
                    ' indexes 0 to 999.
                    ReDim imageLayer(CInt(aryFileSize(0)) - 1)
                    ' FileMode.Create overwrites any older file of the same name.
                    ShpFile = New FileStream(p_DestinationPath & "/" & drvCurRow.Item("Layer_Name").ToString & ".Shp", FileMode.Create)
                    bwLayer = New BinaryWriter(ShpFile)
                    rsLayer.GetBytes(2, 0, imageLayer, 0, CInt(aryFileSize(0)))
                    bwLayer.Write(imageLayer)
                    bwLayer.Flush()
                    bwLayer.Close()
                    ShpFile.Close()

                    ReDim imageLayerX(CInt(aryFileSize(1)) - 1)
                    ShxFile = New FileStream(p_DestinationPath & "/" & drvCurRow.Item("Layer_Name").ToString & ".Shx", FileMode.Create)
                    bwLayerX = New BinaryWriter(ShxFile)
                    rsLayer.GetBytes(3, 0, imageLayerX, 0, CInt(aryFileSize(1)))
                    bwLayerX.Write(imageLayerX)
                    bwLayerX.Flush()
                    bwLayerX.Close()
                    ShxFile.Close()

                    ReDim imageLayerDbf(CInt(aryFileSize(2)) - 1)
                    DbfFile = New FileStream(p_DestinationPath & "/" & drvCurRow.Item("Layer_Name").ToString & ".Dbf", FileMode.Create)
                    bwLayerDbf = New BinaryWriter(DbfFile)
                    rsLayer.GetBytes(4, 0, imageLayerDbf, 0, CInt(aryFileSize(2)))
                    bwLayerDbf.Write(imageLayerDbf)
                    bwLayerDbf.Flush()
                    bwLayerDbf.Close()
                    DbfFile.Close()
                    Try
                        ' Setting each file's creation time to the database timestamp makes the
                        ' next comparison treat the files as up to date. Failures here are
                        ' ignored, so the files stay written with the creation time they got when
                        ' created.
                        File.SetCreationTime(p_DestinationPath & "/" & drvCurRow.Item("Layer_Name").ToString & ".Shp", dtLayerUpdateDateTime)
                        File.SetCreationTime(p_DestinationPath & "/" & drvCurRow.Item("Layer_Name").ToString & ".Shx", dtLayerUpdateDateTime)
                        File.SetCreationTime(p_DestinationPath & "/" & drvCurRow.Item("Layer_Name").ToString & ".Dbf", dtLayerUpdateDateTime)
                    Catch ex As Exception

                    End Try

                End If
            Loop
            rsLayer.Close()
            rsLayer = Nothing
        Next
        ' Holds the path built for the last row, whether or not its files were rewritten.
        Return strLayerLocation
    End Function
#End Region

#End Region

End Class
