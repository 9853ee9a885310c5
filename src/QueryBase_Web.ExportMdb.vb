Option Strict Off
Imports DI5_DB

Partial Public Class QueryBase_Web
    Implements IDisposable

    ''' <summary>
    ''' Fills the Access database named by p_NewSettings.DbName with the data rows from
    ''' Export_MDB_GetDataNIds. It also copies every master row those rows point to: indicators,
    ''' units, subgroups, IUS, classifications and areas with their ancestors, maps, footnotes and
    ''' time periods. Original NIds are kept so references stay valid. Rows are staged first in a
    ''' temporary _Data table, which is copied into Data and dropped at the end.
    ''' </summary>
    Public Sub ExportDB_MDB(ByVal p_NewSettings As UserSelections)
        ''Input Paramters ...
        '' Name of New Database to export selected DB
        '' Areas to be exported
        '' Indicators to be exported
        '' Time Periods to be exported
        '' Subgroup Vals to be exported
        '' Language xxx (e.g. en, es)
        'Note: Language is the default SRCLanguage.
        Dim lobjDB As DataBase
        ' Starts as Nothing. Each round of the area walk appends ",id,id", and the leading comma
        ' is stripped once the walk ends.
        Dim lAreas As String
        ' Accumulates every classification NId already requested, so the parent walk never
        ' requests one twice.
        Dim lClassifications As String
        ' Reused as the comma-separated id list for each master table in turn, not only for
        ' indicators.
        Dim lIndicatorNIds As String
        Dim lSubgroupVals As String
        Dim ldvData As DataView
        Dim ldvIndicators As DataView
        Dim lSQL As String = ""
        'Building the Indicator_Classification, IC_NId list as a string
        Dim lIC_NId As String

        ' Extracting Data
        Try
            ' Only the MS Access server type is used; DbName and Password locate the target file.
            lobjDB = New DataBase(DBServerType.MS_ACCESS, p_NewSettings.DbName, p_NewSettings.Password, "", "")

            ' Table names are built as prefix, "_" and table name, so prefix "UT" gives "UT_Data".
            Dim lstrDBPrefix As String = lobjDB.ExecuteScalar("SELECT AvlDB_Prefix FROM DB_Available_Databases WHERE AvlDB_Default=true").ToString() & "_"
            'Copying Language Data
            ldvData = GetLanguageName(True)

            ' Each language row from GetLanguageName(True) is copied. Language_Default is written
            ' unquoted, as the value's own text.
            For Each lDRV As DataRowView In ldvData
                lobjDB.ExecuteNonQuery("INSERT INTO " & lstrDBPrefix & "Language (Language_Name, Language_Code, Language_Default) " _
                                           & " VALUES('" & RemoveQuotes(lDRV("Language_Name").ToString()) _
                                           & "','" & RemoveQuotes(lDRV("Language_Code").ToString()) _
                                           & "'," & lDRV("Language_Default") & ")")
            Next

            Dim lLanguageCode As String = p_NewSettings.DefaultLanguage
            Dim lTablesWithLanguageSuffix_MDB() As String
            Dim lCurrentLanguageCode As String
            Dim lMDBTableName As String
            ' Case "_en" leaves the tables alone because they already carry the _en suffix. Any
            ' other language renames each of the eleven suffixed tables by copying it with SELECT
            ' INTO and dropping the original, so later inserts that use lLanguageCode find them.
            Select Case lLanguageCode
                Case "_en"
                Case Else

                    lCurrentLanguageCode = "_en"
                    ReDim lTablesWithLanguageSuffix_MDB(10)
                    lTablesWithLanguageSuffix_MDB(0) = "AgePeriod_en"
                    lTablesWithLanguageSuffix_MDB(1) = "Area_en"
                    lTablesWithLanguageSuffix_MDB(2) = "Area_Feature_Type_en"
                    lTablesWithLanguageSuffix_MDB(3) = "Area_Level_en"
                    lTablesWithLanguageSuffix_MDB(4) = "Area_Map_Metadata_en"
                    lTablesWithLanguageSuffix_MDB(5) = "FootNote_en"
                    lTablesWithLanguageSuffix_MDB(6) = "Indicator_Classifications_en"
                    lTablesWithLanguageSuffix_MDB(7) = "Indicator_en"
                    lTablesWithLanguageSuffix_MDB(8) = "Subgroup_en"
                    lTablesWithLanguageSuffix_MDB(9) = "Subgroup_Vals_en"
                    lTablesWithLanguageSuffix_MDB(10) = "Unit_en"


                    Dim ltab As Integer
                    For ltab = 0 To UBound(lTablesWithLanguageSuffix_MDB)
                        lMDBTableName = lstrDBPrefix & lTablesWithLanguageSuffix_MDB(ltab)

                        If InStr(1, lMDBTableName, lCurrentLanguageCode) > 0 Then
                            ' Everything before the first "_en" is kept and the chosen suffix is
                            ' appended. With prefix "UT_" and language "_fr", "UT_Area_Level_en"
                            ' becomes "UT_Area_Level_fr".
                            Dim lEditLanguageTableName As String = Mid(lMDBTableName, 1, InStr(1, lMDBTableName, lCurrentLanguageCode) - 1) & lLanguageCode
                            lobjDB.ExecuteScalar("SELECT * INTO [" & lEditLanguageTableName & "] FROM [" & lMDBTableName & "]")
                            lobjDB.ExecuteScalar("DROP table [" & lMDBTableName & "]")
                        End If
                    Next
            End Select


            ' Export_MDB_GetDataNIds supplies the rows to export, each carrying its Indicator_NId,
            ' Unit_NId and Subgroup_Val_NId next to its IUSNId.
            ldvData = Export_MDB_GetDataNIds()

            ' Will create Indicator_Unit_Subgroup later in proper sequence
            lobjDB.ExecuteScalar("SELECT *, 0 as Indicator_NId, 0 as Unit_NId, 0 as Subgroup_Val_NId INTO _Data FROM " & lstrDBPrefix & "Data")
            ' _Data has Data's columns plus three columns that start at 0, so each staged row can
            ' carry the indicator, unit and subgroup value behind its IUS. The DISTINCT queries
            ' below read these columns. Dates are written as Access literals in the invariant
            ' culture, so 5 March 2010 becomes #2010-03-05#. DBNull dates, denominators and
            ' footnotes become NULL.
            For Each lDRV As DataRowView In ldvData
                lSQL = "INSERT INTO _Data (Data_NId, IUSNId, TimePeriod_NId, Area_NId, Data_Value, " _
                  & " Start_Date, End_Date, Data_Denominator, FootNote_NId, Source_NId, " _
                  & " Indicator_NId, Unit_NId, Subgroup_Val_NId) " _
                  & " VALUES (" & lDRV("Data_NId").ToString & ", " & lDRV("IUSNId").ToString & ", " _
                  & lDRV("TimePeriod_NId").ToString _
                  & ", " & lDRV("Area_NId").ToString _
                  & ", '" & RemoveQuotes(lDRV("Data_Value").ToString) _
                  & "', " & IIf(IsDBNull(lDRV("Start_Date")), "NULL", String.Format(Globalization.CultureInfo.InvariantCulture, "#{0:yyyy-MM-dd}#", lDRV("Start_Date"))).ToString _
                  & ", " & IIf(IsDBNull(lDRV("End_Date")), "NULL", String.Format(Globalization.CultureInfo.InvariantCulture, "#{0:yyyy-MM-dd}#", lDRV("End_Date"))).ToString _
                  & ", " & IIf(IsDBNull(lDRV("Data_Denominator")), "NULL", lDRV("Data_Denominator")).ToString _
                  & ", " & IIf(IsDBNull(lDRV("FootNote_NId")), "NULL", lDRV("FootNote_NId")).ToString _
                  & ", " & lDRV("Source_NId").ToString _
                  & ", " & lDRV("Indicator_NId").ToString & ", " & lDRV("Unit_NId").ToString _
                  & ", " & lDRV("Subgroup_Val_NId").ToString & ")"
                lobjDB.ExecuteNonQuery(lSQL)
            Next

            ' Indicators
            ldvData = lobjDB.ExtractDataView("SELECT DISTINCT Indicator_NId FROM _Data")
            ' The list is built as ",a,b,c", and Mid(...,2) drops the first comma to give "a,b,c"
            ' for Data_GetMasters. With no rows it stays empty.
            lIndicatorNIds = ""
            For Each lDRV As DataRowView In ldvData
                lIndicatorNIds = lIndicatorNIds & "," & lDRV("Indicator_NId").ToString
            Next
            lIndicatorNIds = Mid(lIndicatorNIds, 2)

            ' Indicators are inserted with their source Indicator_NId, so the staged rows still
            ' point at them.
            ldvIndicators = Data_GetMasters("IND", lIndicatorNIds)
            Dim strIndicatorInfo As String
            For Each lDRV As DataRowView In ldvIndicators
                strIndicatorInfo = ""
                ' When Indicator_Info is DBNull, an empty string is written.
                If Not IsDBNull(lDRV("Indicator_Info")) Then
                    strIndicatorInfo = RemoveQuotes(lDRV("Indicator_Info").ToString())
                End If

                lSQL = "INSERT INTO " & lstrDBPrefix & "Indicator" & lLanguageCode & " (Indicator_NId, Indicator_Name, Indicator_GId, Indicator_Info, Indicator_Global) " _
                  & " VALUES (" & lDRV("Indicator_NId").ToString _
                  & ", '" & RemoveQuotes(lDRV("Indicator_Name").ToString()) _
                  & "', '" & RemoveQuotes(lDRV("Indicator_GId").ToString) _
                  & "', '" & strIndicatorInfo _
                  & "', " & lDRV("Indicator_Global").ToString & ")"

                lobjDB.ExecuteNonQuery(lSQL)
            Next

            ' Units
            ldvData = lobjDB.ExtractDataView("SELECT DISTINCT Unit_NId FROM _Data")
            ' The same distinct-id pattern for units, reusing lIndicatorNIds.
            lIndicatorNIds = ""
            For Each lDRV As DataRowView In ldvData
                lIndicatorNIds = lIndicatorNIds & "," & lDRV("Unit_NId").ToString
            Next
            lIndicatorNIds = Mid(lIndicatorNIds, 2)

            ldvData = Data_GetMasters("UNIT", lIndicatorNIds)
            For Each lDRV As DataRowView In ldvData
                lSQL = "INSERT INTO " & lstrDBPrefix & "Unit" & lLanguageCode & " (Unit_NId, Unit_Name, Unit_GId, Unit_Global) " _
                  & " VALUES (" & lDRV("Unit_NId").ToString _
                  & ", '" & RemoveQuotes(lDRV("Unit_Name").ToString()) _
                  & "', '" & RemoveQuotes(lDRV("Unit_GId").ToString) _
                  & "', " & lDRV("Unit_Global").ToString & ")"
                lobjDB.ExecuteNonQuery(lSQL)
            Next


            ' SG vals
            ldvData = lobjDB.ExtractDataView("SELECT DISTINCT Subgroup_Val_NId FROM _Data")
            ' The same pattern for subgroup values.
            lIndicatorNIds = ""
            For Each lDRV As DataRowView In ldvData
                lIndicatorNIds = lIndicatorNIds & "," & lDRV("Subgroup_Val_NId").ToString
            Next
            lIndicatorNIds = Mid(lIndicatorNIds, 2)

            ldvData = Data_GetMasters("SG_VAL", lIndicatorNIds)
            ' Gathers the Age, Sex, Location and Others NIds of every exported subgroup value; the
            ' same NId can appear more than once.
            lSubgroupVals = ""
            For Each lDRV As DataRowView In ldvData

                lSQL = "INSERT INTO " & lstrDBPrefix & "Subgroup_Vals" & lLanguageCode & " (Subgroup_Val_NId, Subgroup_Val, " _
                  & "Subgroup_Val_GId, Subgroup_Val_Global, Subgroup_Val_Age, Subgroup_Val_Sex, " _
                  & "Subgroup_Val_Location, Subgroup_Val_Others) " _
                  & " VALUES (" & lDRV("Subgroup_Val_NId").ToString _
                  & ", '" & RemoveQuotes(lDRV("Subgroup_Val").ToString) _
                  & "', '" & RemoveQuotes(lDRV("Subgroup_Val_GId").ToString) _
                  & "', " & lDRV("Subgroup_Val_Global").ToString _
                  & ", " & IIf(IsDBNull(lDRV("Subgroup_Val_Age")), "NULL", lDRV("Subgroup_Val_Age")).ToString _
                  & ", " & IIf(IsDBNull(lDRV("Subgroup_Val_Sex")), "NULL", lDRV("Subgroup_Val_Sex")).ToString _
                  & ", " & IIf(IsDBNull(lDRV("Subgroup_Val_Location")), "NULL", lDRV("Subgroup_Val_Location")).ToString _
                  & ", " & IIf(IsDBNull(lDRV("Subgroup_Val_Others")), "NULL", lDRV("Subgroup_Val_Others")).ToString _
                  & ")"

                'Gather all Subgroup_Val_* fields to save as Subgroup_Nids for export
                If Not IsDBNull(lDRV("Subgroup_Val_Age")) Then
                    lSubgroupVals = lSubgroupVals & "," & lDRV("Subgroup_Val_Age").ToString()
                End If
                If Not IsDBNull(lDRV("Subgroup_Val_Sex")) Then
                    lSubgroupVals = lSubgroupVals & "," & lDRV("Subgroup_Val_Sex").ToString()
                End If
                If Not IsDBNull(lDRV("Subgroup_Val_Location")) Then
                    lSubgroupVals = lSubgroupVals & "," & lDRV("Subgroup_Val_Location").ToString()
                End If
                If Not IsDBNull(lDRV("Subgroup_Val_Others")) Then
                    lSubgroupVals = lSubgroupVals & "," & lDRV("Subgroup_Val_Others").ToString()
                End If

                lobjDB.ExecuteNonQuery(lSQL)

            Next
            'Subgroups
            If lSubgroupVals.Length > 0 Then
                lSubgroupVals = Mid(lSubgroupVals, 2)
                ldvData = Data_GetMasters("SG", lSubgroupVals)
                For Each lDRV As DataRowView In ldvData
                    Try

                        'Checking if value exists and only then adding
                        If CInt(lDRV("Subgroup_NId")) > -1 Then
                            lSQL = "INSERT INTO " & lstrDBPrefix & "Subgroup" & lLanguageCode & " (Subgroup_NId, Subgroup_Name, " _
                            & "Subgroup_GId, Subgroup_Global, Subgroup_Type) " _
                            & " VALUES (" & lDRV("Subgroup_NId").ToString() _
                            & ", '" & RemoveQuotes(lDRV("Subgroup_Name").ToString()) _
                            & "', '" & RemoveQuotes(IIf(IsDBNull(lDRV("Subgroup_GId")), "", lDRV("Subgroup_GId")).ToString()) _
                            & "', " & lDRV("Subgroup_Global").ToString() _
                            & ", " & lDRV("Subgroup_Type").ToString() _
                            & ")"
                            lobjDB.ExecuteNonQuery(lSQL)
                        End If
                    Catch ex As Exception

                    End Try
                Next
            End If


            ' Indicator_Unit_Subgroup

            Dim lstrIUSNIds As String
            ' Each distinct IUS combination staged in _Data becomes one Indicator_Unit_Subgroup
            ' row under its original IUSNId. The IUSNIds are collected to fetch their
            ' classification links.
            ldvData = lobjDB.ExtractDataView("SELECT DISTINCT IUSNId, Indicator_NId, Unit_NId, Subgroup_Val_NId FROM _Data")
            lstrIUSNIds = ""
            For Each lDRV As DataRowView In ldvData
                lSQL = "INSERT INTO " & lstrDBPrefix & "Indicator_Unit_Subgroup " _
                & "(IUSNId, Indicator_NId, Unit_NId, Subgroup_Val_NId) " _
                & " VALUES (" & lDRV("IUSNId").ToString _
                & ", " & lDRV("Indicator_NId").ToString _
                & ", " & lDRV("Unit_NId").ToString _
                & ", " & lDRV("Subgroup_Val_NId").ToString _
                & ")"
                lstrIUSNIds = lstrIUSNIds & "," & lDRV("IUSNId").ToString
                lobjDB.ExecuteNonQuery(lSQL)
            Next
            'Table Indicator_Classifications_IUS

            If lstrIUSNIds.Length > 0 Then
                lstrIUSNIds = Mid(lstrIUSNIds, 2)
                ldvData = Data_GetMasters("IC_IUS", lstrIUSNIds)
                lIndicatorNIds = ""
                For Each lDRV As DataRowView In ldvData

                    lSQL = "INSERT INTO " & lstrDBPrefix & "Indicator_Classifications_IUS " _
                    & "(IC_IUSNId, IC_NId, IUSNId) " _
                    & " VALUES (" & lDRV("IC_IUSNId").ToString _
                    & ", " & lDRV("IC_NId").ToString _
                    & ", " & lDRV("IUSNId").ToString _
                    & ")"
                    ' lIndicatorNIds now gathers the IC_NIds linked to those IUS rows, which seed
                    ' the classification walk below.
                    lIndicatorNIds = lIndicatorNIds & "," & lDRV("IC_NId").ToString
                    lobjDB.ExecuteNonQuery(lSQL)
                Next
            End If


            ' Indicator_Classifications
            If lIndicatorNIds.Length > 0 Then
                ' The walk climbs the classification tree one level per round. The current list is
                ' kept wrapped in commas so that "," & id & "," matches whole ids only; ",3,5,"
                ' becomes "3,5" through Mid. The loop ends after a round that queues no new
                ' parent.
                lIndicatorNIds = lIndicatorNIds & ","
                Dim lIC_NIds_ToAdd As String = ""
                Do
                    lIC_NId = Mid(lIndicatorNIds, 2, lIndicatorNIds.Length - 2)
                    lClassifications = lClassifications & "," & lIC_NId
                    ldvData = Data_GetMasters("IC", lIC_NId)
                    For Each lDRV As DataRowView In ldvData
                        ' IC_Parent_NId is read into an Integer, so it must not be DBNull.
                        Dim lTempNId As Integer = lDRV("IC_Parent_NId")
                        lSQL = "INSERT INTO " & lstrDBPrefix & "Indicator_Classifications" & lLanguageCode & _
                        "(IC_NId, IC_Parent_NId, IC_GId, IC_Name, IC_Global, IC_Info, IC_Type) " _
                        & " VALUES (" & lDRV("IC_NId").ToString _
                        & ", " & lTempNId _
                        & ", '" & RemoveQuotes(lDRV("IC_GId").ToString) _
                        & "', '" & RemoveQuotes(lDRV("IC_Name").ToString()) _
                        & "', " & lDRV("IC_Global").ToString _
                            & ", '" & RemoveQuotes(lDRV("IC_Info").ToString()) _
                        & "', '" & RemoveQuotes(lDRV("IC_Type").ToString()) _
                        & "')"
                        ' A parent is queued unless it is already queued this round or already in
                        ' lClassifications. The appended "," lets the last id match too: with
                        ' ",7,2", parent 2 is found in ",7,2,". Siblings that share a parent
                        ' therefore queue it once.
                        If InStr(1, lIC_NIds_ToAdd, "," & lTempNId.ToString & ",") = 0 And InStr(1, lClassifications & ",", "," & lTempNId.ToString & ",") = 0 Then
                            If lIC_NIds_ToAdd.Length = 0 Then
                                lIC_NIds_ToAdd = "," & lTempNId.ToString & ","
                            Else
                                lIC_NIds_ToAdd = lIC_NIds_ToAdd & lTempNId.ToString & ","
                            End If
                        End If
                        lobjDB.ExecuteNonQuery(lSQL)
                    Next
                    lIndicatorNIds = ""
                    If lIC_NIds_ToAdd.Length = 0 Then Exit Do
                    lIndicatorNIds = lIC_NIds_ToAdd
                    lIC_NIds_ToAdd = ""
                Loop


            End If

            ' Areas
            ldvData = lobjDB.ExtractDataView("SELECT DISTINCT Area_NId FROM _Data")
            ' Areas are walked up the parent chain in the same way as classifications, starting
            ' from the distinct Area_NIds in _Data. The trailing comma lets the first Mid call
            ' strip both ends.
            lIndicatorNIds = ""
            For Each lDRV As DataRowView In ldvData
                lIndicatorNIds = lIndicatorNIds & "," & lDRV("Area_NId").ToString
            Next
            lIndicatorNIds = lIndicatorNIds & ","

            Dim lAreaIds As String
            Dim lAreaNIds_ToAdd As String = ""
            Do
                lAreaIds = Mid(lIndicatorNIds, 2, lIndicatorNIds.Length - 2)
                lAreas = lAreas & "," & lAreaIds
                ldvData = Data_GetMasters("AREA", lAreaIds)
                For Each lDRV As DataRowView In ldvData
                    Dim lTempNId As Integer = lDRV("Area_Parent_NId")
                    lSQL = "INSERT INTO " & lstrDBPrefix & "Area" & lLanguageCode & " (Area_NId, Area_Parent_NId, Area_ID, Area_Name, Area_GId, Area_Level, Area_Map, Area_Block, Area_Global) " _
                    & " VALUES (" & lDRV("Area_NId").ToString _
                    & ", " & lTempNId _
                    & ", '" & RemoveQuotes(lDRV("Area_ID").ToString()) _
                    & "', '" & RemoveQuotes(lDRV("Area_Name").ToString()) _
                    & "', '" & RemoveQuotes(lDRV("Area_GId").ToString) _
                    & "', " & lDRV("Area_Level").ToString _
                    & ", '" & RemoveQuotes(IIf(IsDBNull(lDRV("Area_Map")), "", lDRV("Area_Map")).ToString) _
                    & "', '" & RemoveQuotes(IIf(IsDBNull(lDRV("Area_Block")), "", lDRV("Area_Block")).ToString) _
                    & "', " & lDRV("Area_Global").ToString _
                    & ")"

                    ' The same queue rule as for classifications: a parent already queued or
                    ' already in lAreas is not queued again.
                    If InStr(1, lAreaNIds_ToAdd, "," & lTempNId.ToString & ",") = 0 And InStr(1, lAreas & ",", "," & lTempNId.ToString & ",") = 0 Then
                        If lAreaNIds_ToAdd.Length = 0 Then
                            lAreaNIds_ToAdd = "," & lTempNId.ToString & ","
                        Else
                            lAreaNIds_ToAdd = lAreaNIds_ToAdd & lTempNId.ToString & ","
                        End If
                    End If
                    lobjDB.ExecuteNonQuery(lSQL)
                Next
                lIndicatorNIds = ""
                If lAreaNIds_ToAdd.Length = 0 Then Exit Do
                lIndicatorNIds = lAreaNIds_ToAdd
                lAreaNIds_ToAdd = ""
            Loop

            ' lAreas ends as "a,b,c", listing every inserted area, and drives the map lookup
            ' below.
            If lAreas.Length > 0 Then
                lAreas = Mid(lAreas, 2)
            End If

            Dim lLayerNIds As String = ""

            'Area_map and Area_Map_Layer have to be added to table before, as Area_Map_Metadata needs a filled table Area_Map_Layer for Referential Integrity!
            Dim lstrFeatureTypeNId As String = ""
            ldvData = Data_GetMasters("AREA_MAP", lAreas)
            Dim lIntFeatureTypeNId As Integer
            Dim lIntLayerTypeNId As Integer
            For Each lDRV As DataRowView In ldvData
                lIntLayerTypeNId = CInt(lDRV("Layer_NId"))

                ' A DBNull Feature_Type_NId is stored as -1.
                lIntFeatureTypeNId = -1
                If Not IsDBNull(lDRV("Feature_Type_NId")) Then
                    lIntFeatureTypeNId = CInt(lDRV("Feature_Type_NId"))
                End If

                lSQL = "INSERT INTO " & lstrDBPrefix & "Area_Map " _
                & "(Area_Map_NId, Area_NId, Feature_Layer, Feature_Type_NId, Layer_NId) " _
                & " VALUES (" & lDRV("Area_Map_NId").ToString _
                & ", " & lDRV("Area_NId").ToString _
                & ", " & lDRV("Feature_Layer").ToString _
                & ", " & lIntFeatureTypeNId _
                & ", " & lIntLayerTypeNId _
                & ")"
                lobjDB.ExecuteNonQuery(lSQL)

                ' Layer and feature type NIds are gathered as distinct ",id," lists for the
                ' lookups that follow.
                If InStr(1, lLayerNIds, "," & lIntLayerTypeNId.ToString & ",") = 0 Then
                    If lLayerNIds.Length = 0 Then
                        lLayerNIds = "," & lIntLayerTypeNId.ToString & ","
                    Else
                        lLayerNIds = lLayerNIds & lIntLayerTypeNId.ToString & ","
                    End If
                End If

                If InStr(1, lstrFeatureTypeNId, "," & lIntFeatureTypeNId.ToString & ",") = 0 Then
                    If lstrFeatureTypeNId.Length = 0 Then
                        lstrFeatureTypeNId = "," & lIntFeatureTypeNId.ToString & ","
                    Else
                        lstrFeatureTypeNId = lstrFeatureTypeNId & lIntFeatureTypeNId.ToString & ","
                    End If
                End If


            Next


            ' Area Maps: Layer meta info

            If lstrFeatureTypeNId.Length > 0 Then
                ' Both ends are trimmed, so ",4,9," becomes "4,9".
                lstrFeatureTypeNId = Mid(lstrFeatureTypeNId, 2, lstrFeatureTypeNId.Length - 2)
                ldvData = Data_GetMasters("AREA_FEAT", lstrFeatureTypeNId)
                For Each lDRV As DataRowView In ldvData

                    lSQL = "INSERT INTO " & lstrDBPrefix & "Area_Feature_Type" & lLanguageCode & " " _
                    & "(Feature_Type_NId, Feature_Type) " _
                    & " VALUES (" & lDRV("Feature_Type_NId").ToString _
                    & ", '" & RemoveQuotes(lDRV("Feature_Type").ToString) _
                    & "')"
                    lobjDB.ExecuteNonQuery(lSQL)
                Next
            End If

            If lLayerNIds.Length > 0 Then
                Try
                    ' Trimming here also leaves lLayerNIds in "a,b" form for the metadata lookup
                    ' further down, which runs under the same Length test.
                    lLayerNIds = Mid(lLayerNIds, 2, lLayerNIds.Length - 2)

                    ldvData = Data_GetMasters("AREA_MAP_LYR", lLayerNIds)
                    lIndicatorNIds = ""
                    Dim Cmd As New OleDb.OleDbCommand
                    Dim dataadapter As OleDb.OleDbDataAdapter
                    Dim commandbuilder As OleDb.OleDbCommandBuilder
                    Cmd.Connection = lobjDB.GetConnection
                    ' Layer rows go through a DataAdapter rather than built SQL text. The adapter
                    ' is filled from the target table with key information, new rows are added to
                    ' that DataSet, and Update sends them using the INSERT command that the
                    ' command builder generates from this SELECT. Values travel as parameters and
                    ' need no quoting.
                    Dim strSQL As String = "SELECT Layer_NId, Layer_Size, Layer_Shp, Layer_Shx, Layer_Dbf, Layer_Type, MinX, MinY, MaxX, MaxY, Start_Date, End_Date, Metadata_NId, Update_Timestamp " & " FROM " & lstrDBPrefix & "Area_Map_Layer"
                    dataadapter = New OleDb.OleDbDataAdapter(strSQL, lobjDB.ConnectionString)
                    commandbuilder = New OleDb.OleDbCommandBuilder(dataadapter)
                    Dim dstCArea_Map_Layer As New DataSet(lstrDBPrefix & "Area_Map_Layer")
                    Dim drowNew As DataRow
                    dataadapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                    dataadapter.Fill(dstCArea_Map_Layer, lstrDBPrefix & "Area_Map_Layer")

                    For Each lDRV As DataRowView In ldvData
                        Try
                            drowNew = dstCArea_Map_Layer.Tables(0).NewRow
                            drowNew("Layer_NId") = lDRV("Layer_NId")
                            drowNew("Layer_Size") = lDRV("Layer_Size")
                            drowNew("Layer_Shp") = lDRV("Layer_Shp")
                            drowNew("Layer_Shx") = lDRV("Layer_Shx")
                            drowNew("Layer_Dbf") = lDRV("Layer_Dbf")
                            drowNew("Layer_Type") = lDRV("Layer_Type")
                            drowNew("MinX") = lDRV("MinX")
                            drowNew("MinY") = lDRV("MinY")
                            drowNew("MaxX") = lDRV("MaxX")
                            drowNew("MaxY") = lDRV("MaxY")
                            drowNew("Start_Date") = lDRV("Start_Date")
                            drowNew("End_Date") = lDRV("End_Date")
                            drowNew("Update_TimeStamp") = lDRV("Update_Timestamp")
                            dstCArea_Map_Layer.Tables(0).Rows.Add(drowNew)
                        Catch ex As Exception
                            Throw ex
                        End Try
                    Next

                    ' Only the rows added above are new, so Update inserts just those.
                    dataadapter.Update(dstCArea_Map_Layer, lstrDBPrefix & "Area_Map_Layer")

                Catch ex As Exception
                    Throw ex
                End Try
            End If

            ' Area Maps: Meta data information - saving text to memo field
            If lLayerNIds.Length > 0 Then
                ldvData = Data_GetMasters("AREA_META", lLayerNIds)
                For Each lDRV As DataRowView In ldvData
                    strIndicatorInfo = ""
                    ' When Metadata_Text is DBNull, an empty string is written.
                    If Not IsDBNull(lDRV("Metadata_Text")) Then
                        strIndicatorInfo = RemoveQuotes(lDRV("Metadata_Text").ToString())
                    End If

                    lSQL = "INSERT INTO " & lstrDBPrefix & "Area_Map_Metadata" & lLanguageCode & " " _
                    & "(Metadata_NId, Layer_NId, Metadata_Text, Layer_Name) " _
                    & " VALUES (" & lDRV("Metadata_NId").ToString _
                    & ", " & lDRV("Layer_NId").ToString _
                    & ", '" & strIndicatorInfo _
                    & "', '" & RemoveQuotes(lDRV("Layer_Name").ToString()) _
                    & "')"
                    lobjDB.ExecuteNonQuery(lSQL)
                Next
            End If

            ' Area level : Lookup information  
            lIndicatorNIds = ""
            ' The area level lookup is called with an empty id list rather than one built from
            ' _Data.
            ldvData = Data_GetMasters("AREA_LVL", lIndicatorNIds)
            For Each lDRV As DataRowView In ldvData
                lSQL = "INSERT INTO " & lstrDBPrefix & "Area_Level" & lLanguageCode & " " _
                & "(Level_NId, Area_Level, Area_Level_Name) " _
                & " VALUES (" & lDRV("Level_NId").ToString _
                & ", " & lDRV("Area_Level").ToString _
                & ", '" & RemoveQuotes(lDRV("Area_Level_Name").ToString()) _
                & "')"
                lobjDB.ExecuteNonQuery(lSQL)
            Next

            ' FootNote: Lookup information - memo field => text.
            ldvData = lobjDB.ExtractDataView("SELECT DISTINCT FootNote_NId FROM _Data")
            ' Footnotes and then time periods follow the same distinct-id pattern as indicators.
            lIndicatorNIds = ""
            For Each lDRV As DataRowView In ldvData
                lIndicatorNIds = lIndicatorNIds & "," & lDRV("FootNote_NId").ToString
            Next
            lIndicatorNIds = Mid(lIndicatorNIds, 2)

            ldvData = Data_GetMasters("FNT", lIndicatorNIds)
            For Each lDRV As DataRowView In ldvData
                Dim lstrFootNote As String = ""
                If Not IsDBNull(lDRV("FootNote")) Then
                    lstrFootNote = RemoveQuotes(lDRV("FootNote").ToString())
                End If

                ' When FootNote_GId is DBNull, an empty string is written.
                lSQL = "INSERT INTO " & lstrDBPrefix & "FootNote" & lLanguageCode & " (FootNote_NId, FootNote, FootNote_GId) " _
                & " VALUES (" & lDRV("FootNote_NId").ToString _
                & ", '" & lstrFootNote _
                & "', '" & RemoveQuotes(IIf(IsDBNull(lDRV("FootNote_GId")), "", lDRV("FootNote_GId")).ToString) _
                & "')"
                lobjDB.ExecuteNonQuery(lSQL)
            Next

            ' Time Periods
            ldvData = lobjDB.ExtractDataView("SELECT DISTINCT TimePeriod_NId FROM _Data")
            lIndicatorNIds = ""
            For Each lDRV As DataRowView In ldvData
                lIndicatorNIds = lIndicatorNIds & "," & lDRV("TimePeriod_NId").ToString
            Next
            lIndicatorNIds = Mid(lIndicatorNIds, 2)

            ldvData = Data_GetMasters("TIME", lIndicatorNIds)
            For Each lDRV As DataRowView In ldvData
                lSQL = "INSERT INTO " & lstrDBPrefix & "TimePeriod (TimePeriod_NId, TimePeriod) " _
                & " VALUES (" & lDRV("TimePeriod_NId").ToString _
                & ", '" & RemoveQuotes(lDRV("TimePeriod").ToString()) _
                & "')"
                lobjDB.ExecuteNonQuery(lSQL)
            Next

            ' Data
            lobjDB.ExecuteNonQuery("INSERT INTO " & lstrDBPrefix & "Data " _
                & " Select Data_NId, IUSNId, TimePeriod_NId, Area_NId, Data_Value, Start_Date, End_Date, " _
                & " Data_Denominator, FootNote_NId, Source_NId FROM _Data")

            ' Dropped only after every earlier step has succeeded. The copy into Data just above
            ' lists Data's own columns, leaving out the three helper NIds.
            lobjDB.ExecuteNonQuery("Drop Table _Data")

        Catch ex As Exception
            ' The message is captured, and the original exception is rethrown with its stack trace
            ' intact.
            Dim strError As String = ex.Message
            Throw
        Finally
            ' Clean up
            If Not IsNothing(ldvData) Then
                ldvData.Dispose()
                ldvData = Nothing
            End If
            If Not IsNothing(lobjDB) Then
                lobjDB.Dispose()
                lobjDB = Nothing
            End If
        End Try

    End Sub

End Class
