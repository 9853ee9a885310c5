Imports System.IO

Partial Public Class QueryBase_Web
    Implements IDisposable

#Region " Member Variable "

#End Region

#Region " ----------------------AreaMap Functions------------------------"


    ''' <summary>
    ''' Area_GetMap finds the map layers linked to one area through Area_Map rows with
    ''' Feature_Layer=0. It writes those layers' files into p_DestinationPath through
    ''' Map_GetLayerObject. It returns a one-row, one-column view whose AreaMapLocation cell holds
    ''' the .Shp path of the last layer processed. That cell is Nothing when the area has no such
    ''' layer.
    ''' </summary>
    Public Function Area_GetMap(ByVal iAreaNId As Integer, ByVal p_DestinationPath As String) As DataView

        Dim dvMap As DataView
        Dim sSql As String = ""
        Dim drAreaMapLocation As DataRow
        Dim dtAreaMapLocation As DataTable
        Dim sAreaLayerObjectPath As String

        ' Table names are built from DataPrefix plus, for the language-specific metadata table,
        ' the DefaultLanguage suffix. The three tables are joined on Layer_NId and narrowed to the
        ' given area id.
        sSql = "SELECT DISTINCT AML.Layer_NId, AMM.Layer_Name " & _
                "FROM  " & m_userSelection.DataPrefix & "Area_Map AM ," & m_userSelection.DataPrefix & "Area_Map_Layer AML ," & m_userSelection.DataPrefix & "Area_Map_Metadata" & m_userSelection.DefaultLanguage & " AMM  " & _
                "WHERE AMM.Layer_NId=AML.Layer_Nid AND AML.Layer_Nid = AM.Layer_NId AND AM.Feature_Layer=0 AND AM.Area_Nid=" & iAreaNId
        dvMap = ExtractDataView(sSql)
        ' The folder must exist before Map_GetLayerObject opens FileStreams in it, or file
        ' creation would fail.
        If Not System.IO.Directory.Exists(p_DestinationPath) Then
            System.IO.Directory.CreateDirectory(p_DestinationPath)
        End If

        ' Map_GetLayerObject writes .Shp, .Shx and .Dbf files for every layer in dvMap. It returns
        ' only the .Shp path built for the final row, so when several layers match, the earlier
        ' paths are not reported.
        sAreaLayerObjectPath = Map_GetLayerObject(p_DestinationPath, dvMap)

        dtAreaMapLocation = New DataTable
        dtAreaMapLocation.Columns.Add("AreaMapLocation", GetType(System.String))

        drAreaMapLocation = dtAreaMapLocation.NewRow
        drAreaMapLocation.Item("AreaMapLocation") = sAreaLayerObjectPath

        dtAreaMapLocation.Rows.Add(drAreaMapLocation)

        ' AcceptChanges leaves the single row in the Unchanged state before the view is handed
        ' back.
        dtAreaMapLocation.AcceptChanges()

        Return (dtAreaMapLocation.DefaultView)
    End Function

    '-- Gets areas having map, based on selection from data selector
    Public Function Map_GetAreas(ByVal p_DestinationPath As String) As DataView
        ' Two modes: when the selection names areas, only those areas' layers are listed.
        ' Otherwise the areas are derived from Data rows that match the selected indicators and
        ' time periods. The layer files are written to disk and the view of layer rows is
        ' returned.
        Dim dvMap As DataView
        Dim sSql As String = ""
        Dim sFilter As String = ""

        ' The FROM list uses comma joins, and all join conditions live in sFilter. Feature_Layer,
        ' the dates and Area_Level are returned so callers can tell layers apart and order them.
        sSql = "SELECT DISTINCT AML.Layer_NId,AMM.Layer_Name, AML.Layer_Type,A.Area_Level,AML.Start_Date,AML.End_Date,AM.Feature_Layer " & _
                "FROM  " & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A ," & _
                        m_userSelection.DataPrefix & "Area_Map AM ," & m_userSelection.DataPrefix & "Area_Map_Layer AML," & m_userSelection.DataPrefix & "Area_Map_Metadata" & m_userSelection.DefaultLanguage & " AMM "

        ' The base join conditions make sFilter non-empty from the start, so each later branch
        ' prefixes its condition with AND.
        sFilter = " AML.Layer_Nid = AM.Layer_NId AND AM.Area_Nid=A.Area_NID AND AMM.Layer_NId=AML.Layer_Nid "
        ' With an explicit area list, the Data table is not joined at all, so indicator and time
        ' selections have no effect in this branch.
        If m_userSelection.Areas.Length > 0 Then
            If sFilter.Length > 0 Then
                sFilter = sFilter & " AND "
            End If
            sFilter += " A.Area_Nid in (" & m_userSelection.Areas & ") "

        Else
            ' Without an area list, joining Data limits the result to areas that actually have
            ' data rows.
            sSql += "," & m_userSelection.DataPrefix & "Data D"

            ' When ShowIUS is False, Indicators holds indicator ids, so IUS is joined to reach
            ' Indicator_NId. When ShowIUS is True, the ids are compared straight against D.IUSNID
            ' and IUS is not needed.
            If m_userSelection.Indicators.Length > 0 AndAlso Not m_userSelection.ShowIUS Then
                sSql += "," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS"
            End If

            If sFilter.Length > 0 Then
                sFilter = sFilter & " AND "
            End If

            sFilter += " D.Area_Nid=A.Area_Nid"

            If m_userSelection.Indicators.Length > 0 Then
                If sFilter.Length > 0 Then
                    sFilter += " AND "
                End If

                If m_userSelection.ShowIUS Then
                    sFilter += " D.IUSNID in (" & m_userSelection.Indicators & ")"
                Else
                    sFilter += " IUS.IUSNID=D.IUSNID AND IUS.Indicator_NId in (" & m_userSelection.Indicators & ")"
                End If


            End If

            ' The time filter is applied only in the data-derived branch, because that is the only
            ' branch where D is present.
            If m_userSelection.Time.Length > 0 Then
                If sFilter.Length > 0 Then
                    sFilter += " AND "
                End If
                sFilter += " D.TimePeriod_Nid in (" & m_userSelection.Time & ")"
            End If

        End If

        ' Rows come back sorted by Layer_Type descending, then by Area_Level ascending, so layers
        ' of one type are grouped and ordered by area level.
        sSql += " WHERE " & sFilter & " ORDER BY AML.Layer_Type DESC,A.Area_Level"

        ' This query goes through ExecuteDataset on the active connection and returns the first
        ' table's default view.
        dvMap = m_ActiveConnection.ExecuteDataset(sSql).Tables(0).DefaultView

        If Not System.IO.Directory.Exists(p_DestinationPath) Then
            System.IO.Directory.CreateDirectory(p_DestinationPath)
        End If

        ' The returned path is discarded here. Callers locate the written files from each row's
        ' Layer_Name inside p_DestinationPath.
        Map_GetLayerObject(p_DestinationPath, dvMap)

        Return dvMap
    End Function

    ''' <summary>
    ''' Map_GetLayerObject_Online returns the size list and the three binary columns for one layer
    ''' as a view, without touching the file system.
    ''' </summary>
    Public Function Map_GetLayerObject_Online(ByVal iLyrNId As Integer) As DataView
        Return m_ActiveConnection.ExtractDataView("SELECT Layer_Size, Layer_Shp, Layer_Shx, Layer_Dbf FROM " & m_userSelection.DataPrefix & "Area_Map_Layer WHERE Layer_NId=" & iLyrNId)
    End Function

    ''' <summary>
    ''' Map_GetLayerObject reads each layer's stored binaries and writes them as Layer_Name.Shp,
    ''' .Shx and .Dbf in p_DestinationPath. It skips layers whose .Shp is already at least as new as
    ''' the database timestamp. Rows in p_LayerNIDs must carry Layer_NId and Layer_Name. The result
    ''' is the last built .Shp path, or Nothing for an empty view.
    ''' </summary>
    Public Function Map_GetLayerObject(ByVal p_DestinationPath As String, ByVal p_LayerNIDs As DataView) As String
        Dim biFile As IO.BinaryWriter
        Dim bfsFile As IO.FileStream
        Dim biShxFile As IO.BinaryWriter
        Dim bfsShxFile As IO.FileStream
        Dim biDbfFile As IO.BinaryWriter
        Dim bfsDbfFile As IO.FileStream
        Dim bArray As Byte()
        Dim shxArray As Byte()
        Dim dbfArray As Byte()
        Dim LayerSizeArray As String()
        Dim sDestinationShpFileName As String = Nothing

        For Each drvLayer As DataRowView In p_LayerNIDs

            ' With SequentialAccess, columns must be read in ordinal order: the timestamp (0), the
            ' size list (1), then the blobs (2, 3, 4). The code follows that order, so reordering
            ' these reads would break them. The reader is held as Object, so the calls on it are
            ' late-bound.
            Dim r As Object = m_ActiveConnection.ExecuteReader("SELECT Update_Timestamp, Layer_Size, Layer_Shp, Layer_Shx, Layer_Dbf FROM " & m_userSelection.DataPrefix & "Area_Map_Layer WHERE Layer_NId=" & drvLayer.Item("Layer_NId").ToString, CommandBehavior.SequentialAccess)

            ' Create the Layer_Name.Shp file

            sDestinationShpFileName = p_DestinationPath & "/" & drvLayer.Item("Layer_Name").ToString & ".Shp"
            Dim dtLayerFileCreatedDateTime As DateTime = Nothing
            Dim bIsFileNeedToCreated As Boolean = False
            ' One row is expected per Layer_NId. If none is found, no file is written, but
            ' sDestinationShpFileName still holds the path built for that layer.
            While (r.Read())

                dtLayerFileCreatedDateTime = r.GetDateTime(0)

                bIsFileNeedToCreated = False

                If System.IO.File.Exists(sDestinationShpFileName) Then

                    ' Only the .Shp file's creation time is compared with Update_Timestamp. For
                    ' example, a timestamp of 10:00 against a file stamped 09:00 rewrites all
                    ' three files, while equal times skip them. The .Shx and .Dbf files are
                    ' assumed to stay in step with the .Shp.
                    If dtLayerFileCreatedDateTime > System.IO.File.GetCreationTime(sDestinationShpFileName) Then
                        bIsFileNeedToCreated = True
                    End If
                Else
                    bIsFileNeedToCreated = True
                End If

                If bIsFileNeedToCreated Then
                    ' Layer_Size holds three comma-separated byte counts in the order shp, shx,
                    ' dbf. For example, "1000,108,500" gives arrays of 1000, 108 and 500 bytes,
                    ' since ReDim to n-1 yields n elements.
                    LayerSizeArray = r.GetString(1).Split(","c)

                    ReDim bArray(CInt(LayerSizeArray(0)) - 1)
                    ' FileMode.Create truncates any existing file, so a stale layer file is fully
                    ' replaced rather than partly overwritten.
                    bfsFile = New FileStream(p_DestinationPath & "/" & drvLayer.Item("Layer_Name").ToString & ".Shp", FileMode.Create)
                    biFile = New BinaryWriter(bfsFile)
                    ' GetBytes copies from offset 0 of column 2 into the whole array. It must run
                    ' before columns 3 and 4 are read, because of sequential access.
                    r.GetBytes(2, 0, bArray, 0, CInt(LayerSizeArray(0)))
                    biFile.Write(bArray)
                    biFile.Flush()
                    biFile.Close()
                    bfsFile.Close()

                    ReDim shxArray(CInt(LayerSizeArray(1)) - 1)
                    bfsShxFile = New FileStream(p_DestinationPath & "/" & drvLayer.Item("Layer_Name").ToString & ".Shx", FileMode.Create)
                    biShxFile = New BinaryWriter(bfsShxFile)
                    r.GetBytes(3, 0, shxArray, 0, CInt(LayerSizeArray(1)))
                    biShxFile.Write(shxArray)
                    biShxFile.Flush()
                    biShxFile.Close()
                    bfsShxFile.Close()

                    ReDim dbfArray(CInt(LayerSizeArray(2)) - 1)
                    bfsDbfFile = New FileStream(p_DestinationPath & "/" & drvLayer.Item("Layer_Name").ToString & ".Dbf", FileMode.Create)
                    biDbfFile = New BinaryWriter(bfsDbfFile)
                    r.GetBytes(4, 0, dbfArray, 0, CInt(LayerSizeArray(2)))
                    biDbfFile.Write(dbfArray)
                    biDbfFile.Flush()
                    biDbfFile.Close()
                    bfsDbfFile.Close()

                    ' Set the Created DateTime of the file similar to Layer create date
                    Try
                        ' Stamping all three files with Update_Timestamp is what the comparison
                        ' above checks on the next call, so unchanged layers are not rewritten.
                        ' Any error here is swallowed, so processing continues with the next
                        ' layer.
                        System.IO.File.SetCreationTime(p_DestinationPath & "/" & drvLayer.Item("Layer_Name").ToString & ".Shp", dtLayerFileCreatedDateTime)
                        System.IO.File.SetCreationTime(p_DestinationPath & "/" & drvLayer.Item("Layer_Name").ToString & ".Shx", dtLayerFileCreatedDateTime)
                        System.IO.File.SetCreationTime(p_DestinationPath & "/" & drvLayer.Item("Layer_Name").ToString & ".Dbf", dtLayerFileCreatedDateTime)
                    Catch exIOFile As Exception

                    End Try
                End If
            End While
            ' The reader is closed before the next layer's query opens a new one on the same
            ' connection.
            r.Close()
            r = Nothing
        Next

        ' The result is the .Shp path of the last row in p_LayerNIDs, whether or not its files
        ' were rewritten.
        Return sDestinationShpFileName
    End Function

#End Region
#Region " -------------------Table------------------- "
    ''' <summary>
    ''' GetFootnotes returns the Footnote text for one id from the language-specific Footnote table,
    ''' using ExecuteScalar.
    ''' </summary>
    Public Function GetFootnotes(ByVal p_FootnoteNid As String) As String
        ' Parsing with the invariant culture after Trim means " 12 " becomes 12, while "12a"
        ' throws FormatException. As a result, only an integer is placed in the SQL text.
        Dim iFootnoteNid As Integer = Integer.Parse(p_FootnoteNid.Trim(), Globalization.CultureInfo.InvariantCulture)
        Return CStr(m_ActiveConnection.ExecuteScalar("SELECT Footnote FROM " & m_userSelection.DataPrefix & "Footnote" & m_userSelection.DefaultLanguage & " WHERE Footnote_NId=" & iFootnoteNid.ToString(Globalization.CultureInfo.InvariantCulture)))
    End Function

    ''' <summary>
    ''' ToIntegerList normalises a comma list by trimming and parsing each part. For example, "3,
    ''' 07,12" becomes "3,7,12". Any part that is not an integer throws FormatException, including
    ''' the single empty part produced by an empty string.
    ''' </summary>
    Private Shared Function ToIntegerList(ByVal p_Values As String) As String
        Dim sParts As String() = p_Values.Split(","c)
        For i As Integer = 0 To sParts.Length - 1
            sParts(i) = Integer.Parse(sParts(i).Trim(), Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)
        Next
        Return String.Join(",", sParts)
    End Function
    ''' <summary>
    ''' Table_GetColumns maps each requested key, matched case-insensitively, to SQL columns and
    ''' runs a distinct query over Data and its lookup tables, filtered by the current user
    ''' selection. For the Age, Sex, Location and Others keys, it adds computed columns that turn
    ''' subgroup ids into names and GIds. Keys it does not recognise are ignored.
    ''' </summary>
    Public Function Table_GetColumns(ByVal P_Columns() As String) As DataView

        Dim ds As DataSet
        Dim IsSubgroupValueReq As Boolean = False
        Dim IsAgeReq As Boolean = False
        Dim IsLocationReq As Boolean = False
        Dim IsSexReq As Boolean = False
        Dim IsOtherReq As Boolean = False

        Dim sSqlString As String = ""
        Dim sColumns As String = ""
        Dim i As Integer
        Dim sSelection As String

        ' Upper-casing both sides makes the match case-insensitive, so "timeperiod" selects
        ' T.TimePeriod.
        For i = 0 To P_Columns.Length - 1
            sSelection = P_Columns(i).ToUpper()
            If sSelection = "AreaID".ToUpper _
             OrElse sSelection = "AreaName".ToUpper Then
                If sColumns.Length > 0 Then sColumns += ","
                sColumns += "A.Area_ID,A.Area_Name,A.Area_GId"
            ElseIf sSelection = "Indicator".ToUpper Then
                If sColumns.Length > 0 Then sColumns += ","
                sColumns += "I.Indicator_Name,I.Indicator_GId"
            ElseIf sSelection = "Source".ToUpper Then
                If sColumns.Length > 0 Then sColumns += ","
                sColumns += "IC.IC_Name,IC.IC_GId"
            ElseIf sSelection = "TimePeriod".ToUpper Then
                If sColumns.Length > 0 Then sColumns += ","
                sColumns += "T.TimePeriod"
            ElseIf sSelection = "Unit".ToUpper Then
                If sColumns.Length > 0 Then sColumns += ","
                sColumns += "U.Unit_Name,U.Unit_GId"
            ElseIf sSelection = "subgroup".ToUpper Then
                If sColumns.Length > 0 Then sColumns += ","
                sColumns += "S.Subgroup_Val,S.Subgroup_Val_GId"
            ElseIf sSelection = "Age".ToUpper Then
                If sColumns.Length > 0 Then sColumns += ","
                sColumns += "S.Subgroup_Val_Age"
                ' These flags record which subgroup id columns need name and GId columns resolved
                ' after the query runs.
                IsSubgroupValueReq = True
                IsAgeReq = True
            ElseIf sSelection = "Location".ToUpper Then
                If sColumns.Length > 0 Then sColumns += ","
                sColumns += "S.Subgroup_Val_Location"
                IsSubgroupValueReq = True
                IsLocationReq = True
            ElseIf sSelection = "Others".ToUpper Then
                If sColumns.Length > 0 Then sColumns += ","
                sColumns += "S.Subgroup_Val_Others"
                IsSubgroupValueReq = True
                IsOtherReq = True
            ElseIf sSelection = "Sex".ToUpper Then
                If sColumns.Length > 0 Then sColumns += ","
                sColumns += "S.Subgroup_Val_Sex"
                IsSubgroupValueReq = True
                IsSexReq = True
            End If
        Next

        ' Data is joined to Area, TimePeriod and IUS, and IUS to Indicator, Unit and
        ' Subgroup_Vals. Source names come from Indicator_Classifications through Source_Nid. The
        ' base WHERE is always present, so every later filter begins with AND.
        sSqlString = "SELECT DISTINCT " & sColumns & " FROM " _
        & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S," _
        & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," _
        & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," _
        & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," _
        & m_userSelection.DataPrefix & "TimePeriod T," _
        & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A," _
        & m_userSelection.DataPrefix & "Data D ," & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC  " _
        & "WHERE A.Area_NId = D.Area_NId AND T.TimePeriod_NId = D.TimePeriod_NId AND IUS.IUSNId = D.IUSNID " _
        & "And I.Indicator_NId = IUS.Indicator_NId And U.Unit_NId = IUS.Unit_NId " _
        & "AND S.Subgroup_Val_NId = IUS.Subgroup_Val_NId AND D.Source_Nid=IC.IC_Nid "

        ' ShowIUS decides whether Indicators holds indicator ids, filtered on IUS, or IUS ids,
        ' filtered on D.IUSNID.
        If m_userSelection.Indicators.Length > 0 Then
            If Not m_userSelection.ShowIUS Then
                sSqlString += " AND IUS.Indicator_Nid in (" & m_userSelection.Indicators & ") "
            Else
                sSqlString += " AND D.IUSNID in (" & m_userSelection.Indicators & ")"
            End If
        End If

        If m_userSelection.Areas.Length > 0 Then
            sSqlString += " AND D.Area_NId in (" & m_userSelection.Areas & ")"
        End If

        If m_userSelection.Time.Length > 0 Then
            sSqlString += " AND D.Timeperiod_NId in (" & m_userSelection.Time & ")"
        End If

        ' Filters is appended as a ready-made SQL condition with no changes.
        If m_userSelection.Filters.Length > 0 Then
            sSqlString += "AND " & m_userSelection.Filters
        End If

        ' NormalDeleted lists individual Data_Nid values to leave out of the result.
        If m_userSelection.NormalDeleted.Length > 0 Then
            sSqlString += " AND D.Data_Nid NOT IN (" & m_userSelection.NormalDeleted & ")"
        End If

        ' With FilterBySource, whole sources are excluded. Otherwise each entry is an
        ' "IUSNID_SourceNid" pair, so "15_3" drops source 3 only for IUS 15. TypeCastToString
        ' turns the numbers into text for the given server type so that they can be concatenated.
        If Not m_userSelection.SourceDeleted Is Nothing AndAlso m_userSelection.SourceDeleted.Length > 0 Then
            'Checking for Sources deleted
            If m_userSelection.FilterBySource Then
                sSqlString += " AND D.Source_Nid NOT IN (" & ToNumericList(m_userSelection.SourceDeleted) & ")"
            Else
                sSqlString += " AND " & DI5_DB.DataBase.TypeCastToString("D.IUSNID", m_userSelection.ServerType) & "+ '_' + " & DI5_DB.DataBase.TypeCastToString("D.Source_Nid", m_userSelection.ServerType) & " NOT IN (" & ToQuotedList(m_userSelection.SourceDeleted) & ")"
            End If
        End If
        ' The same two modes apply to subgroups: either whole Subgroup_Val_NId values are
        ' excluded, or "IndicatorNId_SubgroupValNId" pairs are.
        If Not m_userSelection.SubgroupDeleted Is Nothing AndAlso m_userSelection.SubgroupDeleted.Length > 0 Then
            'Checking for SubgroupVals deleted
            If m_userSelection.FilterBySubgroup Then
                sSqlString += " AND IUS.Subgroup_Val_NId NOT IN (" & ToNumericList(m_userSelection.SubgroupDeleted) & ")"
            Else
                sSqlString += " AND " & DI5_DB.DataBase.TypeCastToString("I.Indicator_NId", m_userSelection.ServerType) & " + '_' + " & DI5_DB.DataBase.TypeCastToString("S.Subgroup_Val_NId", m_userSelection.ServerType) & " NOT IN (" & ToQuotedList(m_userSelection.SubgroupDeleted) & ")"
            End If
        End If
        ' UnitDeleted is inserted unchanged in both branches, so its text must already match the
        ' form each comparison expects.
        If Not m_userSelection.UnitDeleted Is Nothing AndAlso m_userSelection.UnitDeleted.Length > 0 Then
            'Checking for Units deleted

            If m_userSelection.FilterByUnit Then
                sSqlString += " AND IUS.Unit_NId NOT IN(" & m_userSelection.UnitDeleted & ")"
            Else
                sSqlString += " AND " & DI5_DB.DataBase.TypeCastToString("I.Indicator_NId", m_userSelection.ServerType) & "+ '_' + " & DI5_DB.DataBase.TypeCastToString("U.Unit_NId", m_userSelection.ServerType) & " NOT IN (" & m_userSelection.UnitDeleted & ")"
            End If
        End If

        With m_ActiveConnection
            ' The dataset is copied so the result no longer depends on oDs before oDs is disposed.
            ' The table is renamed "Parent" because the relations and expressions below refer to
            ' it by name.
            Dim oDs As DataSet = .ExecuteDataset(sSqlString)
            ds = oDs.Copy
            ds.Tables(0).TableName = "Parent"

            oDs.Dispose()
            oDs = Nothing
            ' Columns added by name only default to String. Each one later receives an expression
            ' that reads from the subgroup table.
            If IsSubgroupValueReq Then
                With ds.Tables("Parent").Columns
                    If IsAgeReq Then
                        .Add("Subgroup_Age")
                        .Add("Subgroup_Age_GId")
                    End If
                    If IsSexReq Then
                        .Add("Subgroup_Sex")
                        .Add("Subgroup_Sex_GId")
                    End If
                    If IsLocationReq Then
                        .Add("Subgroup_Location")
                        .Add("Subgroup_Location_GId")
                    End If
                    If IsOtherReq Then
                        .Add("Subgroup_Others")
                        .Add("Subgroup_Others_GId")
                    End If

                End With

                ' All subgroups in the current language are loaded once and used as the lookup
                ' table for every subgroup dimension.
                Dim oSubgroupDs As DataSet = .ExecuteDataset("SELECT DISTINCT Subgroup_Nid,Subgroup_Name,Subgroup_GId FROM " & m_userSelection.DataPrefix & "Subgroup" & m_userSelection.DefaultLanguage)

                ' When the subgroup table is empty, the added columns keep no expression and stay
                ' empty.
                If oSubgroupDs.Tables(0).Rows.Count > 0 Then

                    ds.Tables.Add(oSubgroupDs.Tables(0).Copy())
                    oSubgroupDs.Dispose()

                    With ds
                        .Tables(1).TableName = "Child"
                        ' Subgroup_Nid is made the key of the Child table that every relation
                        ' below looks up by.
                        Dim arPrSk(0) As DataColumn
                        arPrSk(0) = .Tables("Child").Columns("Subgroup_Nid")
                        .Tables("Child").PrimaryKey = arPrSk
                        .AcceptChanges()

                        ' Child is the parent side, so each Parent row finds its subgroup through
                        ' the id in the dimension column. Because createConstraints is False, ids
                        ' with no match do not raise errors. Column lookup ignores case when the
                        ' match is unambiguous, so "Subgroup_val_Sex" still resolves.
                        ' Relations.Add throws if the two columns' types differ.
                        If IsAgeReq Then .Relations.Add("RelAge", ds.Tables("Child").Columns("Subgroup_Nid"), ds.Tables("Parent").Columns("Subgroup_Val_Age"), False)
                        If IsSexReq Then .Relations.Add("RelSex", ds.Tables("Child").Columns("Subgroup_Nid"), ds.Tables("Parent").Columns("Subgroup_val_Sex"), False)
                        If IsLocationReq Then .Relations.Add("RelLoc", ds.Tables("Child").Columns("Subgroup_Nid"), ds.Tables("Parent").Columns("Subgroup_Val_Location"), False)
                        If IsOtherReq Then .Relations.Add("RelOther", ds.Tables("Child").Columns("Subgroup_Nid"), ds.Tables("Parent").Columns("Subgroup_Val_Others"), False)

                        With .Tables("Parent").Columns
                            If IsAgeReq Then
                                ' For example, a row with Subgroup_Val_Age 4 and a Child row whose
                                ' Subgroup_Nid is 4 shows that Child row's Subgroup_Name and
                                ' Subgroup_GId.
                                .Item("Subgroup_Age").Expression = "parent(RelAge).Subgroup_Name"
                                .Item("Subgroup_Age_GId").Expression = "parent(RelAge).Subgroup_GId"
                            End If

                            If IsSexReq Then
                                .Item("Subgroup_Sex").Expression = "parent(RelSex).Subgroup_Name"
                                .Item("Subgroup_Sex_GId").Expression = "parent(RelSex).Subgroup_GId"
                            End If

                            If IsLocationReq Then
                                .Item("Subgroup_Location").Expression = "parent(RelLoc).Subgroup_Name"
                                .Item("Subgroup_Location_GId").Expression = "parent(RelLoc).Subgroup_GId"
                            End If

                            If IsOtherReq Then
                                .Item("Subgroup_Others").Expression = "parent(RelOther).Subgroup_Name"
                                .Item("Subgroup_Others_GId").Expression = "parent(RelOther).Subgroup_GId"
                            End If
                        End With
                        arPrSk = Nothing
                    End With
                End If
                oSubgroupDs = Nothing
            End If
        End With
        Return ds.Tables("Parent").DefaultView
    End Function
    ''' <summary>
    ''' Table_GetClassificationLevels maps the enum to a two-letter IC_Type code. If no case
    ''' matches, the code stays Nothing and is concatenated as an empty string.
    ''' </summary>
    Public Function Table_GetClassificationLevels(ByVal p_Classification As Integer) As DataView
        Dim sClassificationType As String
        Dim dvClassifications As DataView

        Select Case p_Classification
            Case ClassificationType.Sector
                sClassificationType = "SC"
            Case ClassificationType.CF
                sClassificationType = "CF"
            Case ClassificationType.Convention
                sClassificationType = "CN"
            Case ClassificationType.Goal
                sClassificationType = "GL"
            Case ClassificationType.Institution
                sClassificationType = "IT"
            Case ClassificationType.Source
                sClassificationType = "SR"
            Case ClassificationType.Theme
                sClassificationType = "TH"
        End Select
        With m_ActiveConnection

            ' The query returns the distinct IC_Parent_Nid of every classification of that type
            ' that is itself the parent of another classification.
            dvClassifications = .ExecuteDataset("SELECT DISTINCT A.IC_Parent_Nid FROM " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " A ," & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " B  " _
                    & "WHERE A.IC_Nid = B.IC_Parent_Nid AND A.IC_Type = '" & sClassificationType & "'" _
                   ).Tables(0).Copy.DefaultView
        End With
        Table_GetClassificationLevels = dvClassifications
    End Function
    ''' <summary>
    ''' Table_Web_GetHierarchy self-joins p_levels copies of the classification table, L1 to Ln,
    ''' with each level the child of the one before it. The deepest level must be of the chosen
    ''' type. Each resulting row gets an IUSNID column holding a comma list of the IUS ids linked to
    ''' its deepest level.
    ''' </summary>
    Public Function Table_Web_GetHierarchy(ByVal p_Classification As Integer,
                                   ByVal p_levels As Integer, _
                                   ByVal p_SelectedClassifications As String) As DataView

        Dim dvHierarchy As DataView
        Dim dtClassifications As DataTable
        Dim drParentRow As DataRow
        Dim sSql As String = ""
        Dim sWhereClause As String = ""
        Dim sSelectLevels As String = ""
        Dim sFromLevels As String = ""
        Dim sClassificationType As String
        Dim i As Integer
        Dim sFilter As String = ""
        Dim iRow As Integer
        Dim dvIUS As DataView
        Dim sIUSFilter As String = ""
        ' Using += on the Nothing string simply yields the code, for example "SC".
        Select Case p_Classification
            Case ClassificationType.Sector
                sClassificationType += "SC"
            Case ClassificationType.CF
                sClassificationType += "CF"
            Case ClassificationType.Convention
                sClassificationType += "CN"
            Case ClassificationType.Goal
                sClassificationType += "GL"
            Case ClassificationType.Institution
                sClassificationType += "IT"
            Case ClassificationType.Source
                sClassificationType += "SR"
            Case ClassificationType.Theme
                sClassificationType += "TH"
        End Select

        ' For p_levels=2, this loop builds the SELECT of Level1NID, Level1Name, Level2NID and
        ' Level2Name from [L1] and [L2], with the condition L1.IC_NId=L2.IC_Parent_NId. Level 1
        ' adds no join condition.
        For i = 1 To p_levels
            If sSelectLevels.Length > 0 Then sSelectLevels += ","
            If sFromLevels.Length > 0 Then sFromLevels += ","
            If sWhereClause.Length > 0 Then sWhereClause += " AND "

            sSelectLevels += "L" & i & ".IC_Nid AS [Level" & i & "NID],L" & i & ".IC_Name AS [Level" & i & "Name]"
            sFromLevels += m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " [L" & i & "]"
            If i > 1 Then
                sWhereClause += "L" & i - 1 & ".IC_NId=L" & i & ".IC_Parent_NId"
            End If
        Next

        ' Now Query to accomodate Classification Type in a specific Classification e.g. CLHR, CLWG etc.  

        sSql = "SELECT DISTINCT " & sSelectLevels & " FROM " & sFromLevels & " WHERE " & sWhereClause
        ' For p_levels=1, the WHERE clause is empty, so no AND is added and the type test follows
        ' WHERE directly.
        If sWhereClause.Length > 0 Then sSql += " AND "
        sSql += "L" & p_levels & ".IC_Type='" & sClassificationType & "'"

        ' The selected classification ids restrict the top level, L1. They are normalised through
        ' ToIntegerList first.
        If p_SelectedClassifications.Length > 0 Then
            sSql += " AND L1.IC_NId IN (" & ToIntegerList(p_SelectedClassifications) & ")"
        End If

        ' sSelectLevels is reused here to collect the deepest level's ids for the IUS lookup.
        sSelectLevels = ""

        Using dsClassifications As DataSet = m_ActiveConnection.ExecuteDataset(sSql)
            dtClassifications = dsClassifications.Tables(0).Copy
        End Using
        With dtClassifications
            .Columns.Add("IUSNID")
            .AcceptChanges()
        End With

        For Each drParentRow In dtClassifications.Rows
            If sSelectLevels.Length > 0 Then sSelectLevels += ","
            sSelectLevels += drParentRow.Item("Level" & p_levels & "NID").ToString
        Next
        ' "0" is used when no rows were found, so that the IN list is never empty.
        If sSelectLevels.Length = 0 Then sSelectLevels = "0"
        ' A single query fetches every classification-to-IUS link for the deepest level ids. These
        ' links are then split per row in memory, instead of querying once per row.
        Using oDs As DataSet = m_ActiveConnection.ExecuteDataset("SELECT DISTINCT IC_NId,IUSNID FROM " & m_userSelection.DataPrefix & "Indicator_Classifications_IUS WHERE IC_NID IN(" & sSelectLevels & ")")

            dvIUS = oDs.Tables(0).Copy().DefaultView
            ' The view's original RowFilter is saved here so it can be restored after each row's
            ' filtering.
            sFilter = dvIUS.RowFilter
        End Using

        For Each drParentRow In dtClassifications.Rows
            ' For example, a row with deepest id 42 filters to IC_NId=42. If the matching IUSNID
            ' values are 5 and 9, the row's IUSNID becomes "5,9", and it stays "" when there is no
            ' match.
            dvIUS.RowFilter = "IC_NId=" & drParentRow.Item("Level" & p_levels & "NID").ToString 'active level in classification hierarchy used for retrieving indicators

            sIUSFilter = ""

            For iRow = 0 To dvIUS.Count - 1
                If sIUSFilter.Length > 0 Then
                    sIUSFilter += ","
                End If
                sIUSFilter += dvIUS(iRow).Item("IUSNID").ToString
            Next
            drParentRow.Item("IUSNID") = sIUSFilter
            dvIUS.RowFilter = sFilter

        Next

        ' AcceptChanges commits the filled IUSNID values before the table's default view is
        ' returned.
        dtClassifications.AcceptChanges()

        dvHierarchy = dtClassifications.DefaultView

        dtClassifications = Nothing

        Return dvHierarchy

    End Function
#End Region
End Class
