' Exports data into an MS Access database through the DataBase wrapper, filling its lookup tables
' with only the ids that the exported rows use. The one method first registers languages and, when
' the default language is not English, renames the English-suffixed tables. It then stages data
' rows in a _Data work table that also carries indicator, unit and subgroup value ids. Each later
' step reads distinct ids from _Data, or ids gathered by an earlier step, passes them as a comma
' list to Data_GetMasters and inserts the rows it returns. Classification and area trees are
' walked upward pass by pass, and area ids then drive the map, feature type, layer and metadata
' steps, so the step order must be kept.
#Region "Imports"


Imports Galtario.Dance
Imports DI5_DB
Imports Galtario.Display

#End Region

Partial Public Class QueryBase
    Implements System.IDisposable

#Region "Export Selected Database To MS Access Database"

    ''' <summary>
    ''' Copies the selected data into the Access file named in p_NewSettings, then fills each
    ''' master table with only the records that data refers to. Data rows are staged in _Data
    ''' first so each master step can read its distinct ids from the new file. The Data table is
    ''' written only after all masters, and _Data is dropped last. Exceptions end the export
    ''' and reach the caller.
    ''' </summary>
    Public Sub ExportDB_MDB(ByVal p_NewSettings As UserSelections)

        ' Holds the parent id of the classification or area row being inserted; it is reused by
        ' both tree walks.
        Dim l_ParentIdValue As Integer
        ' Feature type id of the current Area_Map row, or -1 when the source value is NULL.
        Dim l_FeatType As Integer
        Dim l_LayerNid As Integer

        ' Connection wrapper for the target Access file; the Finally block disposes it on success
        ' and on failure.
        Dim l_NewDB As DataBase = Nothing
        Dim l_DataView As DataView = Nothing
        Dim l_dRowView As DataRowView
        ' Accumulates the area ids of every pass of the area walk; it starts as Nothing, which VB
        ' string concatenation treats as empty.
        Dim l_AreaNodeIds As String
        ' Accumulates the classification ids of every pass of the classification walk; like the
        ' area list, it starts as Nothing.
        Dim l_ICNodeIds As String
        Dim l_Prefix As String
        Dim l_Language_Default As String
        ' Gathers the age, sex, location and other subgroup ids referenced by the exported
        ' subgroup values, as ",a,b".
        Dim l_SgNodeIds As String
        Dim l_NodeIds As String
        Dim l_NodeFeatIds As String
        Dim l_InfoText As String
        Dim l_IUSId_s_Text As String
        Dim l_NIds_Text As String
        Dim l_temp As String
        Dim l_Query As String = ""
        Dim l_Text As String
        Dim l_IndDataView As DataView
        Dim l_BaseLanguage As String
        ' Names of the eleven tables that carry a language suffix; it is filled only when the
        ' default language is not English.
        Dim l_LanguageArray() As String
        Dim l_NewTableName As String
        Dim l_TableName As String

        Dim j As Integer
        Dim l_dtCommand As System.Data.OleDb.OleDbCommand
        Dim l_dtAdapter As System.Data.OleDb.OleDbDataAdapter
        Dim l_dtBuilder As OleDb.OleDbCommandBuilder
        Dim l_dtRow As DataRow
        Dim l_dtDataSet As DataSet

        ' Every step runs inside one Try, so the first failing statement skips all later steps and
        ' goes straight to Finally.
        Try

            'Create DB if not exist else open
            l_NewDB = New DataBase(DBServerType.MS_ACCESS, p_NewSettings.DbName, p_NewSettings.Password, "", "") '-- MDB

            ' The prefix of the default database row, with an underscore added, begins every table
            ' name below; a prefix value P gives table names such as P_Data.
            l_Prefix = l_NewDB.ExecuteScalar("SELECT AvlDB_Prefix FROM DB_Available_Databases WHERE AvlDB_Default=true").ToString & "_"

            ' Each language row from GetLanguageName(True) is inserted with Language_Default = -1,
            ' which is Access's True.
            l_DataView = GetLanguageName(True)
            For Each l_dRowView In l_DataView
                l_NewDB.ExecuteNonQuery("INSERT INTO " & l_Prefix & "Language (Language_Name, Language_Code, Language_Default) " & _
                                        " VALUES('" & RemoveQuotes(l_dRowView("Language_Name").ToString) & "','" & RemoveQuotes(l_dRowView("Language_Code").ToString) & "',-1)")
            Next

            'Create selected langauge tables if other than english(default) 
            l_Language_Default = p_NewSettings.DefaultLanguage
            ' The default language is compared with "_en", so it must carry its leading
            ' underscore; the same value is later added to table names such as Indicator_fr.
            l_BaseLanguage = "_en"
            If l_BaseLanguage <> l_Language_Default Then
                ' ReDim with upper bound 10 gives eleven slots, indexes 0 to 10.
                ReDim l_LanguageArray(10)
                l_LanguageArray(0) = "AgePeriod" & "_en"
                l_LanguageArray(1) = "Area" & "_en"
                l_LanguageArray(2) = "Area_Feature_Type" & "_en"
                l_LanguageArray(3) = "Area_Level" & "_en"
                l_LanguageArray(4) = "Area_Map_Metadata" & "_en"
                l_LanguageArray(5) = "FootNote" & "_en"
                l_LanguageArray(6) = "Indicator_Classifications" & "_en"
                l_LanguageArray(7) = "Indicator" & "_en"
                l_LanguageArray(8) = "Subgroup" & "_en"
                l_LanguageArray(9) = "Subgroup_Vals" & "_en"
                l_LanguageArray(10) = "Unit" & "_en"

                ' Each language table is copied under the new suffix and the English one is then
                ' dropped, so later inserts find P_Indicator_fr and not P_Indicator_en.
                For j = 0 To UBound(l_LanguageArray)

                    l_TableName = l_Prefix & l_LanguageArray(j)
                    ' InStr is 1-based and returns 0 when "_en" is absent, so only names that
                    ' contain the suffix are renamed.
                    If InStr(1, l_TableName, l_BaseLanguage) > 0 Then
                        ' Keeps the text before the first "_en" and adds the default suffix; with
                        ' prefix "P_", "P_Area_en" becomes "P_Area" & "_fr" = "P_Area_fr".
                        l_NewTableName = Mid(l_TableName, 1, InStr(1, l_TableName, l_BaseLanguage) - 1) & _
                                               l_Language_Default

                        ' SELECT INTO makes the new table from the old one's rows, so the old
                        ' table must still exist when this runs and be dropped only afterwards.
                        l_NewDB.ExecuteScalar("SELECT * INTO [" & l_NewTableName & "] FROM [" & _
                             l_TableName & "]")
                        l_NewDB.ExecuteScalar("DROP table [" & l_TableName & "]")
                    End If
                Next
            End If

            ' The rows read below carry the data columns plus Indicator_NId, Unit_NId and
            ' Subgroup_Val_NId, which fill the three extra columns of _Data.
            l_DataView = Export_MDB_GetDataNIds()

            'Create _Data table with the extra fields needed. IUSId fields wil will now be replace by specific ones.
            l_NewDB.ExecuteScalar("SELECT *, 0 as Indicator_NId, 0 as Unit_NId, 0 as Subgroup_Val_NId" & _
               " INTO _Data FROM " & l_Prefix & "Data")

            'Insert data into _Data, replacing IUSids with specific ones
            For Each l_dRowView In l_DataView

                ' Text values go in quoted after RemoveQuotes. Nullable columns write the bare
                ' word NULL, which is why IIf yields the string "NULL" instead of a quoted
                ' value. Dates go in as Access date literals, #yyyy-MM-dd#.
                l_Query = "INSERT INTO _Data (Data_NId, IUSNId, TimePeriod_NId, Area_NId, Data_Value, " & _
                                                 " Start_Date, End_Date, Data_Denominator, FootNote_NId, Source_NId, " & _
                                                 " Indicator_NId, Unit_NId, Subgroup_Val_NId) " & _
                                                 " VALUES (" & _
                                                 l_dRowView("Data_NId").ToString & ", " & _
                                                 l_dRowView("IUSNId").ToString & ", " & _
                                                 l_dRowView("TimePeriod_NId").ToString & ", " & _
                                                 l_dRowView("Area_NId").ToString & ", '" & _
                                                 RemoveQuotes(l_dRowView("Data_Value").ToString) & "', " & _
                                                 IIf(IsDBNull(l_dRowView("Start_Date")), "NULL", String.Format(Globalization.CultureInfo.InvariantCulture, "#{0:yyyy-MM-dd}#", l_dRowView("Start_Date"))).ToString & ", " & _
                                                 IIf(IsDBNull(l_dRowView("End_Date")), "NULL", String.Format(Globalization.CultureInfo.InvariantCulture, "#{0:yyyy-MM-dd}#", l_dRowView("End_Date"))).ToString & ", " & _
                                                 IIf(IsDBNull(l_dRowView("Data_Denominator")), "NULL", (l_dRowView("Data_Denominator"))).ToString & ", " & _
                                                 IIf(IsDBNull(l_dRowView("FootNote_NId")), "NULL", (l_dRowView("FootNote_NId"))).ToString & ", " & _
                                                 l_dRowView("Source_NId").ToString & ", " & _
                                                 l_dRowView("Indicator_NId").ToString & ", " & _
                                                 l_dRowView("Unit_NId").ToString & ", " & _
                                                 l_dRowView("Subgroup_Val_NId").ToString & ")"

                ' One INSERT runs per data row, so _Data holds one row per exported data point
                ' before any master step reads from it.
                l_NewDB.ExecuteNonQuery(l_Query)
            Next


            'Tables to fill with master nodes:
            '       Indicator, Unit, Subgroup_Val. Indicator_Classifications, Area
            'From, each of these the parent nodes need to be found (if not already inserted in the process
            'Fill Indicator MASTER table
            l_DataView = l_NewDB.ExtractDataView("SELECT DISTINCT Indicator_NId FROM _Data")
            ' Builds ",a,b" from the distinct ids and then drops the first comma; for ids 3 and 7
            ' this gives ",3,7" and then "3,7". With no rows the list passed on is empty.
            l_NIds_Text = ""
            For Each l_dRowView In l_DataView
                l_NIds_Text = l_NIds_Text & "," & l_dRowView("Indicator_NId").ToString
            Next
            l_NIds_Text = Mid(l_NIds_Text, 2)
            ' Data_GetMasters is called with the key "IND" and the id list, and its rows are
            ' inserted as they come.
            l_IndDataView = Data_GetMasters("IND", l_NIds_Text)
            For Each l_dRowView In l_IndDataView

                ' A NULL Indicator_Info is written as an empty quoted string, not as NULL.
                l_InfoText = ""
                If Not IsDBNull(l_dRowView("Indicator_Info")) Then
                    l_InfoText = RemoveQuotes(l_dRowView("Indicator_Info").ToString)
                End If

                ' The table name includes the language suffix, so it matches the table created or
                ' kept by the rename step above.
                l_Query = "INSERT INTO " & l_Prefix & "Indicator" & l_Language_Default & " (Indicator_NId, Indicator_Name, Indicator_GId, " & _
                             "Indicator_Info, Indicator_Global) " & _
                             " VALUES (" & _
                             l_dRowView("Indicator_NId").ToString & ", '" & _
                             RemoveQuotes(l_dRowView("Indicator_Name").ToString) & "', '" & _
                             RemoveQuotes(l_dRowView("Indicator_GId").ToString) & "', '" & _
                             l_InfoText & "', " & _
                             l_dRowView("Indicator_Global").ToString & ")"
                l_NewDB.ExecuteNonQuery(l_Query)

            Next


            'Fill unit MASTER table
            l_DataView = l_NewDB.ExtractDataView("SELECT DISTINCT Unit_NId FROM _Data")
            ' Same id-list pattern as for indicators, now for the distinct unit ids of _Data.
            l_NIds_Text = ""
            For Each l_dRowView In l_DataView
                l_NIds_Text = l_NIds_Text & "," & l_dRowView("Unit_NId").ToString
            Next
            l_NIds_Text = Mid(l_NIds_Text, 2)
            ' Each unit row returned for the "UNIT" key is inserted with its Global flag written
            ' unquoted.
            l_DataView = Data_GetMasters("UNIT", l_NIds_Text)
            For Each l_dRowView In l_DataView
                l_Query = "INSERT INTO " & l_Prefix & "Unit" & l_Language_Default & " (Unit_NId, Unit_Name, Unit_GId, Unit_Global) " & _
                             " VALUES (" & _
                             l_dRowView("Unit_NId").ToString & ", '" & _
                             RemoveQuotes(l_dRowView("Unit_Name").ToString) & "', '" & _
                             RemoveQuotes(l_dRowView("Unit_GId").ToString) & "', " & _
                             l_dRowView("Unit_Global").ToString & ")"
                l_NewDB.ExecuteNonQuery(l_Query)
            Next


            'Fill Subgroup_val MASTER table
            l_DataView = l_NewDB.ExtractDataView("SELECT DISTINCT Subgroup_Val_NId FROM _Data")
            ' Same id-list pattern, now for the distinct subgroup value ids of _Data.
            l_NIds_Text = ""
            For Each l_dRowView In l_DataView
                l_NIds_Text = l_NIds_Text & "," & l_dRowView("Subgroup_Val_NId").ToString
            Next
            l_NIds_Text = Mid(l_NIds_Text, 2)
            l_DataView = Data_GetMasters("SG_VAL", l_NIds_Text)
            ' Reset before the loop because each row adds up to four ids; repeated ids are not
            ' removed and are passed on as they are.
            l_SgNodeIds = ""
            For Each l_dRowView In l_DataView
                l_Query = "INSERT INTO " & l_Prefix & "Subgroup_Vals" & l_Language_Default & " (Subgroup_Val_NId, Subgroup_Val, Subgroup_Val_GId, " & _
                                "Subgroup_Val_Global, Subgroup_Val_Age, Subgroup_Val_Sex, " & _
                                "Subgroup_Val_Location, Subgroup_Val_Others) " & _
                          " VALUES (" & _
                          l_dRowView("Subgroup_Val_NId").ToString & ", '" & _
                          RemoveQuotes(l_dRowView("Subgroup_Val").ToString) & "', '" & _
                          RemoveQuotes(l_dRowView("Subgroup_Val_GId").ToString) & "', " & _
                          l_dRowView("Subgroup_Val_Global").ToString & ", " & _
                          IIf(IsDBNull(l_dRowView("Subgroup_Val_Age")), "NULL", (l_dRowView("Subgroup_Val_Age"))).ToString & ", " & _
                          IIf(IsDBNull(l_dRowView("Subgroup_Val_Sex")), "NULL", (l_dRowView("Subgroup_Val_Sex"))).ToString & ", " & _
                          IIf(IsDBNull(l_dRowView("Subgroup_Val_Location")), "NULL", (l_dRowView("Subgroup_Val_Location"))).ToString & ", " & _
                          IIf(IsDBNull(l_dRowView("Subgroup_Val_Others")), "NULL", (l_dRowView("Subgroup_Val_Others"))).ToString & ")"

                'Get SgNodeIds
                If Not IsDBNull(l_dRowView("Subgroup_Val_Age")) Then l_SgNodeIds = l_SgNodeIds & "," & l_dRowView("Subgroup_Val_Age").ToString
                ' Only non-NULL dimension ids are added, so a value with no sex component adds
                ' nothing for sex.
                If Not IsDBNull(l_dRowView("Subgroup_Val_Sex")) Then l_SgNodeIds = l_SgNodeIds & "," & l_dRowView("Subgroup_Val_Sex").ToString
                If Not IsDBNull(l_dRowView("Subgroup_Val_Location")) Then l_SgNodeIds = l_SgNodeIds & "," & l_dRowView("Subgroup_Val_Location").ToString
                If Not IsDBNull(l_dRowView("Subgroup_Val_Others")) Then l_SgNodeIds = l_SgNodeIds & "," & l_dRowView("Subgroup_Val_Others").ToString
                ' The subgroup value row is inserted after its dimension ids are gathered; the
                ' same query text is also built with NULL for the missing dimensions.
                l_NewDB.ExecuteNonQuery(l_Query)
            Next

            'Fill Subgroup MASTER table
            If l_SgNodeIds.Length > 0 Then
                ' Removes the leading comma; dimension ids 2, 5 and 2 from two rows give ",2,5,2"
                ' and then "2,5,2".
                l_SgNodeIds = Mid(l_SgNodeIds, 2)
                l_DataView = Data_GetMasters("SG", l_SgNodeIds)
                For Each l_dRowView In l_DataView
                    ' A NULL Subgroup_GId is written as an empty string, while Subgroup_Type is
                    ' written unquoted.
                    l_Query = "INSERT INTO " & l_Prefix & "Subgroup" & l_Language_Default & " (Subgroup_NId, Subgroup_Name, Subgroup_GId, " & _
                                  "Subgroup_Global, Subgroup_Type) " & _
                        " VALUES (" & _
                        l_dRowView("Subgroup_NId").ToString & ", '" & _
                        RemoveQuotes(l_dRowView("Subgroup_Name").ToString) & "', '" & _
                        RemoveQuotes(IIf(IsDBNull(l_dRowView("Subgroup_GId")), "", (l_dRowView("Subgroup_GId"))).ToString) & "', " & _
                        l_dRowView("Subgroup_Global").ToString & ", " & _
                        l_dRowView("Subgroup_Type").ToString & ")"
                    l_NewDB.ExecuteNonQuery(l_Query)
                Next
            End If


            'GET FIRST GENERATION Parent NODES
            l_DataView = l_NewDB.ExtractDataView("SELECT DISTINCT IUSNId, Indicator_NId, Unit_NId, Subgroup_Val_NId FROM _Data")
            ' The distinct IUSNId, Indicator_NId, Unit_NId and Subgroup_Val_NId combinations of
            ' _Data rebuild Indicator_Unit_Subgroup under the original IUSNId values. This table
            ' has no language suffix.
            l_IUSId_s_Text = ""
            For Each l_dRowView In l_DataView
                l_Query = "INSERT INTO " & l_Prefix & "Indicator_Unit_Subgroup (IUSNId, Indicator_NId, Unit_NId, Subgroup_Val_NId) " & _
                              " VALUES (" & _
                              l_dRowView("IUSNId").ToString & ", " & _
                              l_dRowView("Indicator_NId").ToString & ", " & _
                              l_dRowView("Unit_NId").ToString & ", " & _
                              l_dRowView("Subgroup_Val_NId").ToString & ")"
                ' Collects each inserted IUSNId as ",a,b" so the classification links can be
                ' fetched for them next.
                l_IUSId_s_Text = l_IUSId_s_Text & "," & l_dRowView("IUSNId").ToString

                l_NewDB.ExecuteNonQuery(l_Query)
            Next

            'GET FIRST GENERATION IC Nodes
            If l_IUSId_s_Text.Length > 0 Then
                ' Drops the leading comma of the IUSNId list before it is passed with the "IC_IUS"
                ' key.
                l_IUSId_s_Text = Mid(l_IUSId_s_Text, 2)
                l_DataView = Data_GetMasters("IC_IUS", l_IUSId_s_Text)
                l_NIds_Text = ""
                For Each l_dRowView In l_DataView
                    ' Each classification link is copied as it is, and its IC_NId seeds the
                    ' classification walk below.
                    l_Query = "INSERT INTO " & l_Prefix & "Indicator_Classifications_IUS (IC_IUSNId, IC_NId, IUSNId) " & _
                                " VALUES (" & _
                                l_dRowView("IC_IUSNId").ToString & ", " & _
                                l_dRowView("IC_NId").ToString & ", " & _
                                l_dRowView("IUSNId").ToString & ")"
                    ' The leading comma is kept on purpose; the walk below adds a trailing comma
                    ' to form ",a,b,".
                    l_NIds_Text = l_NIds_Text & "," & l_dRowView("IC_NId").ToString
                    l_NewDB.ExecuteNonQuery(l_Query)
                Next
            End If


            ' Walks the classification tree upward one generation per pass. Each pass fetches
            ' and inserts the ids in l_NIds_Text, then queues in l_temp every parent id that
            ' is neither in this or an earlier pass (l_ICNodeIds) nor already queued. The loop
            ' ends on the first pass that queues nothing. Ids are kept as ",a,b," so that InStr
            ' on ",12," matches whole ids only and never the tail of ",112,".
            If l_NIds_Text.Length > 0 Then

                ' Closes the list as ",4,9,"; Mid from position 2 with length Length-2 (5-2 = 3)
                ' then gives "4,9" for the query.
                l_NIds_Text = l_NIds_Text & ","
                l_temp = ""

                Do
                    ' Strips the outer commas of the current pass's ids before they are sent to
                    ' Data_GetMasters.
                    l_NodeIds = Mid(l_NIds_Text, 2, l_NIds_Text.Length - 2)
                    ' Records this pass's ids before the fetch, so parents of these rows that are
                    ' already in the list are not queued again.
                    l_ICNodeIds = l_ICNodeIds & "," & l_NodeIds
                    l_DataView = Data_GetMasters("IC", l_NodeIds)
                    For Each l_dRowView In l_DataView
                        ' CInt converts the parent id so that it is both written unquoted and
                        ' compared as whole-number text in the checks below.
                        l_ParentIdValue = CInt(l_dRowView("IC_Parent_NId"))
                        l_Query = "INSERT INTO " & l_Prefix & "Indicator_Classifications" & l_Language_Default & "(IC_NId, IC_Parent_NId, IC_GId, " & _
                                    "IC_Name, IC_Global, IC_Info, IC_Type) " & _
                            " VALUES (" & _
                            l_dRowView("IC_NId").ToString & ", " & _
                            l_ParentIdValue & ", '" & _
                            RemoveQuotes(l_dRowView("IC_GId").ToString) & "', '" & _
                            RemoveQuotes(l_dRowView("IC_Name").ToString) & "', " & _
                            l_dRowView("IC_Global").ToString & ", '" & _
                            RemoveQuotes(l_dRowView("IC_Info").ToString) & "', '" & _
                            RemoveQuotes(l_dRowView("IC_Type").ToString) & "')"

                        ' Example: parent 12 with l_temp ",5," and l_ICNodeIds ",4,9" checks
                        ' ",12," against ",5," and ",4,9,". Neither matches, so l_temp becomes
                        ' ",5,12,".
                        If InStr(1, l_temp, "," & l_ParentIdValue.ToString & ",") = 0 And _
                            InStr(1, l_ICNodeIds & ",", "," & l_ParentIdValue.ToString & ",") = 0 Then
                            If l_temp.Length = 0 Then
                                l_temp = "," & l_ParentIdValue.ToString & ","
                            Else
                                l_temp = l_temp & l_ParentIdValue.ToString & ","
                            End If
                        End If
                        'Run Query on Data Table
                        l_NewDB.ExecuteNonQuery(l_Query)
                    Next
                    ' If this pass fetched no rows or queued no new parent, l_temp is empty and
                    ' the walk stops; otherwise the queued ",a,b," list becomes the next pass.
                    l_NIds_Text = ""
                    If l_temp.Length = 0 Then Exit Do
                    l_NIds_Text = l_temp
                    l_temp = ""
                Loop
            End If


            'Area Level.
            l_DataView = l_NewDB.ExtractDataView("SELECT DISTINCT Area_NId FROM _Data")
            ' The area walk starts from every distinct area id of _Data and uses the same ",a,b,"
            ' pass pattern as the classification walk.
            l_NIds_Text = ""
            For Each l_dRowView In l_DataView
                l_NIds_Text = l_NIds_Text & "," & l_dRowView("Area_NId").ToString
            Next
            ' The list needs the trailing comma here because the loop below strips one character
            ' from each end.
            l_NIds_Text = l_NIds_Text & ","
            ' l_temp collects the parent ids for the next pass; it must start empty for each walk.
            l_temp = ""
            Do
                ' For ",10,11," this yields "10,11"; later passes use the parent ids that were
                ' queued.
                l_NodeIds = Mid(l_NIds_Text, 2, l_NIds_Text.Length - 2)
                ' l_AreaNodeIds grows by one segment per pass, for example ",10,11" and then
                ' ",10,11,20".
                l_AreaNodeIds = l_AreaNodeIds & "," & l_NodeIds
                l_DataView = Data_GetMasters("AREA", l_NodeIds)
                For Each l_dRowView In l_DataView
                    ' Feeds both the written Area_Parent_NId value and the check for the parent
                    ' queue that follows.
                    l_ParentIdValue = CInt(l_dRowView("Area_Parent_NId"))
                    ' NULL Area_Map and Area_Block values are written as empty strings; Area_Level
                    ' and Area_Global are written unquoted.
                    l_Query = "INSERT INTO " & l_Prefix & "Area" & l_Language_Default & " (Area_NId, Area_Parent_NId, Area_ID, Area_Name, Area_GId, " & _
                                    "Area_Level, Area_Map, Area_Block, Area_Global) " & _
                        " VALUES (" & _
                        l_dRowView("Area_NId").ToString & ", " & _
                        l_ParentIdValue & ", '" & _
                        RemoveQuotes(l_dRowView("Area_ID").ToString) & "', '" & _
                        RemoveQuotes(l_dRowView("Area_Name").ToString) & "', '" & _
                        RemoveQuotes(l_dRowView("Area_GId").ToString) & "', " & _
                        l_dRowView("Area_Level").ToString & ", '" & _
                        RemoveQuotes(IIf(IsDBNull(l_dRowView("Area_Map")), "", (l_dRowView("Area_Map"))).ToString) & "', '" & _
                        RemoveQuotes(IIf(IsDBNull(l_dRowView("Area_Block")), "", (l_dRowView("Area_Block"))).ToString) & "', " & _
                        l_dRowView("Area_Global").ToString & ")"

                    ' Queues the parent only when it is not in this or an earlier pass
                    ' (l_AreaNodeIds) and not already queued, as for classifications.
                    If InStr(1, l_temp, "," & l_ParentIdValue.ToString & ",") = 0 And _
                        InStr(1, l_AreaNodeIds & ",", "," & l_ParentIdValue.ToString & ",") = 0 Then
                        ' The first queued id opens the list with a comma on both sides; later ids
                        ' only add a trailing comma, keeping the ",a,b," form.
                        If l_temp.Length = 0 Then
                            l_temp = "," & l_ParentIdValue.ToString & ","
                        Else
                            l_temp = l_temp & l_ParentIdValue.ToString & ","
                        End If
                    End If
                    'Run Query on Data Table
                    l_NewDB.ExecuteNonQuery(l_Query)
                Next
                ' An empty l_temp ends the walk; otherwise the queued parents become the next
                ' pass.
                l_NIds_Text = ""
                If l_temp.Length = 0 Then Exit Do
                l_NIds_Text = l_temp
                l_temp = ""
            Loop

            ' Drops the leading comma, so ",10,11,20" becomes "10,11,20", the form Data_GetMasters
            ' takes for "AREA_MAP".
            If l_AreaNodeIds.Length > 0 Then l_AreaNodeIds = Mid(l_AreaNodeIds, 2)

            'Fill Area_Map table
            l_NodeIds = ""
            ' Collects the distinct feature type ids in the ",a,b," form for the Area_Feature_Type
            ' step.
            l_NodeFeatIds = ""
            l_DataView = Data_GetMasters("AREA_MAP", l_AreaNodeIds)
            For Each l_dRowView In l_DataView

                ' Layer ids gathered here decide which map layers and layer metadata are copied
                ' later.
                l_LayerNid = CInt(l_dRowView("Layer_NId"))

                ' -1 is used when Feature_Type_NId is NULL; that -1 is written to Area_Map and
                ' also added to the feature type list.
                l_FeatType = -1
                If Not IsDBNull(l_dRowView("Feature_Type_NId")) Then
                    l_FeatType = CInt(l_dRowView("Feature_Type_NId"))
                End If

                ' Area_Map has no language suffix; Feature_Layer and both ids are written
                ' unquoted.
                l_Query = "INSERT INTO " & l_Prefix & "Area_Map (Area_Map_NId, Area_NId, Feature_Layer, " & _
                                "Feature_Type_NId, Layer_NId) " & _
                    " VALUES (" & _
                    l_dRowView("Area_Map_NId").ToString & ", " & _
                    l_dRowView("Area_NId").ToString & ", " & _
                    l_dRowView("Feature_Layer").ToString & ", " & _
                    l_FeatType & ", " & _
                    l_LayerNid & ")"

                'Run Query on Data Table
                l_NewDB.ExecuteNonQuery(l_Query)

                ' Adds each layer id once; ",7," is searched for in ",3,7," so id 7 is not added
                ' twice and 17 does not match it.
                If InStr(1, l_NodeIds, "," & l_LayerNid.ToString & ",") = 0 Then
                    If l_NodeIds.Length = 0 Then
                        l_NodeIds = "," & l_LayerNid.ToString & ","
                    Else
                        l_NodeIds = l_NodeIds & l_LayerNid.ToString & ","
                    End If
                End If

                ' Same de-duplication as for layers, including the -1 used for missing feature
                ' types.
                If InStr(1, l_NodeFeatIds, "," & l_FeatType.ToString & ",") = 0 Then
                    If l_NodeFeatIds.Length = 0 Then
                        l_NodeFeatIds = "," & l_FeatType.ToString & ","
                    Else
                        l_NodeFeatIds = l_NodeFeatIds & l_FeatType.ToString & ","
                    End If
                End If
            Next

            'Fill 'Area_Feature_Type" table with feature types of Area_maps records
            If l_NodeFeatIds.Length > 0 Then
                ' Both outer commas are removed, so ",2,-1," becomes "2,-1".
                l_NodeFeatIds = Mid(l_NodeFeatIds, 2, l_NodeFeatIds.Length - 2)
                ' Each returned feature type is inserted into the language-suffixed
                ' Area_Feature_Type table.
                l_DataView = Data_GetMasters("AREA_FEAT", l_NodeFeatIds)
                For Each l_dRowView In l_DataView
                    l_Query = "INSERT INTO " & l_Prefix & "Area_Feature_Type" & l_Language_Default & " (Feature_Type_NId, Feature_Type) " & _
                     " VALUES (" & _
                     l_dRowView("Feature_Type_NId").ToString & ", '" & _
                     RemoveQuotes(l_dRowView("Feature_Type").ToString) & "')"
                    ' The feature type text passes through RemoveQuotes because it is spliced into
                    ' the SQL as a quoted literal.
                    l_NewDB.ExecuteNonQuery(l_Query)
                Next
            End If

            ' Layers are copied only when at least one Area_Map row named a layer.
            If l_NodeIds.Length > 0 Then

                Try
                    ' Strips both outer commas of the layer list, as was done for feature types.
                    l_NodeIds = Mid(l_NodeIds, 2, l_NodeIds.Length - 2)

                    l_DataView = Data_GetMasters("AREA_MAP_LYR", l_NodeIds)

                    l_NIds_Text = ""
                    ' This command gets the target connection but plays no part in the adapter
                    ' copy that follows.
                    l_dtCommand = New System.Data.OleDb.OleDbCommand()
                    l_dtCommand.Connection = l_NewDB.GetConnection

                    'Select Area Map Layer table from DB1 to ds
                    l_Text = "SELECT Layer_NId, Layer_Size, Layer_Shp, Layer_Shx, Layer_Dbf, Layer_Type, " & _
                        "MinX, MinY, MaxX, MaxY, " & _
                        "Start_Date, End_Date, Metadata_NId, Update_Timestamp " & _
                        " FROM " & l_Prefix & "Area_Map_Layer"
                    ' The layer rows go through an OleDbDataAdapter, whose OleDbCommandBuilder
                    ' makes the INSERT commands. Values are then passed as parameters and are not
                    ' spliced into SQL text.
                    l_dtAdapter = New OleDb.OleDbDataAdapter(l_Text, l_NewDB.ConnectionString)
                    l_dtBuilder = New OleDb.OleDbCommandBuilder(l_dtAdapter)

                    l_dtDataSet = New DataSet(l_Prefix & "Area_Map_Layer")
                    ' AddWithKey also loads the table's key information into the DataSet schema
                    ' when it is filled.
                    l_dtAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                    ' Fill loads the rows already in the target table; these come back Unchanged
                    ' and are not sent again by Update.
                    l_dtAdapter.Fill(l_dtDataSet, l_Prefix & "Area_Map_Layer")

                    For Each l_dRowView In l_DataView
                        Try
                            ' NewRow takes the column layout of the filled target table, so only
                            ' the columns in the SELECT above can be set.
                            l_dtRow = l_dtDataSet.Tables(0).NewRow
                            l_dtRow("Layer_NId") = l_dRowView("Layer_NId")
                            l_dtRow("Layer_Size") = l_dRowView("Layer_Size")
                            l_dtRow("Layer_Shp") = l_dRowView("Layer_Shp")
                            l_dtRow("Layer_Shx") = l_dRowView("Layer_Shx")
                            l_dtRow("Layer_Dbf") = l_dRowView("Layer_Dbf")
                            l_dtRow("Layer_Type") = l_dRowView("Layer_Type")
                            l_dtRow("MinX") = l_dRowView("MinX")
                            l_dtRow("MinY") = l_dRowView("MinY")
                            l_dtRow("MaxX") = l_dRowView("MaxX")
                            l_dtRow("MaxY") = l_dRowView("MaxY")
                            l_dtRow("Start_Date") = l_dRowView("Start_Date")
                            l_dtRow("End_Date") = l_dRowView("End_Date")
                            l_dtRow("Update_TimeStamp") = l_dRowView("Update_Timestamp")
                            ' Rows.Add marks each new row as Added, so the Update after the loop
                            ' writes exactly the rows added in this loop.
                            l_dtDataSet.Tables(0).Rows.Add(l_dtRow)
                        Catch ex As Exception
                            Throw ex
                        End Try
                    Next

                    'Update DB2 table from DB1 selected fields
                    l_dtAdapter.Update(l_dtDataSet, l_Prefix & "Area_Map_Layer")
                Catch ex As Exception
                    Throw ex
                End Try

            End If

            ' Uses the same stripped layer list as the layer copy, so metadata is fetched only for
            ' layers referenced by Area_Map.
            If l_NodeIds.Length > 0 Then
                'Fill 'Area Map Layer Metadata" table with records with Layer_NIds of Area_map
                l_DataView = Data_GetMasters("AREA_META", l_NodeIds)
                For Each l_dRowView In l_DataView

                    ' A NULL Metadata_Text is written as an empty quoted string.
                    l_InfoText = ""
                    If Not IsDBNull(l_dRowView("Metadata_Text")) Then
                        l_InfoText = RemoveQuotes(l_dRowView("Metadata_Text").ToString)
                    End If

                    ' Metadata rows go to the language-suffixed Area_Map_Metadata table, and
                    ' Layer_NId links each one to a copied layer.
                    l_Query = "INSERT INTO " & l_Prefix & "Area_Map_Metadata" & l_Language_Default & " (Metadata_NId, Layer_NId, Metadata_Text, " & _
                                    "Layer_Name) " & _
                     " VALUES (" & _
                     l_dRowView("Metadata_NId").ToString & ", " & _
                     l_dRowView("Layer_NId").ToString & ", '" & _
                     l_InfoText & "', '" & _
                     RemoveQuotes(l_dRowView("Layer_Name").ToString) & "')"
                    l_NewDB.ExecuteNonQuery(l_Query)
                Next

            End If

            'Fill Area level table with all the area levels
            l_NIds_Text = ""
            ' The id list is passed empty for "AREA_LVL", unlike the other master steps, and every
            ' row returned is inserted.
            l_DataView = Data_GetMasters("AREA_LVL", l_NIds_Text)
            For Each l_dRowView In l_DataView
                l_Query = "INSERT INTO " & l_Prefix & "Area_Level" & l_Language_Default & " (Level_NId, Area_Level, Area_Level_Name) " & _
                              " VALUES (" & _
                              l_dRowView("Level_NId").ToString & ", " & _
                              l_dRowView("Area_Level").ToString & ", '" & _
                              RemoveQuotes(l_dRowView("Area_Level_Name").ToString) & "')"
                l_NewDB.ExecuteNonQuery(l_Query)
            Next

            'Footnotes table
            'Fill FootNotes table with all the footnotes
            l_DataView = l_NewDB.ExtractDataView("SELECT DISTINCT FootNote_NId FROM _Data")
            ' A NULL FootNote_NId converts to an empty string and leaves an empty entry; NULL and
            ' 3 give ",,3" and then ",3".
            l_NIds_Text = ""
            For Each l_dRowView In l_DataView
                l_NIds_Text = l_NIds_Text & "," & l_dRowView("FootNote_NId").ToString
            Next
            l_NIds_Text = Mid(l_NIds_Text, 2)
            l_DataView = Data_GetMasters("FNT", l_NIds_Text)
            For Each l_dRowView In l_DataView
                ' A NULL FootNote is written as an empty quoted string, like the NULL FootNote_GId
                ' that follows.
                l_Text = ""
                If Not IsDBNull(l_dRowView("FootNote")) Then
                    l_Text = RemoveQuotes(l_dRowView("FootNote").ToString)
                End If

                ' Footnotes go to the language-suffixed FootNote table, so they must be inserted
                ' after the rename step.
                l_Query = "INSERT INTO " & l_Prefix & "FootNote" & l_Language_Default & " (FootNote_NId, FootNote, FootNote_GId) " & _
                              " VALUES (" & _
                              l_dRowView("FootNote_NId").ToString & ", '" & _
                              l_Text & "', '" & _
                              RemoveQuotes(IIf(IsDBNull(l_dRowView("FootNote_GId")), "", (l_dRowView("FootNote_GId"))).ToString) & "')"
                l_NewDB.ExecuteNonQuery(l_Query)
            Next

            'Fill Periods table
            l_DataView = l_NewDB.ExtractDataView("SELECT DISTINCT TimePeriod_NId FROM _Data")
            ' Same id-list pattern, now for the distinct time period ids of _Data.
            l_NIds_Text = ""
            For Each l_dRowView In l_DataView
                l_NIds_Text = l_NIds_Text & "," & l_dRowView("TimePeriod_NId").ToString
            Next
            l_NIds_Text = Mid(l_NIds_Text, 2)
            l_DataView = Data_GetMasters("TIME", l_NIds_Text)
            For Each l_dRowView In l_DataView
                ' TimePeriod has no language suffix, and the period text is written quoted after
                ' RemoveQuotes.
                l_Query = "INSERT INTO " & l_Prefix & "TimePeriod (TimePeriod_NId, TimePeriod) " & _
                              " VALUES (" & _
                              l_dRowView("TimePeriod_NId").ToString & ", '" & _
                                  RemoveQuotes(l_dRowView("TimePeriod").ToString) & "')"
                l_NewDB.ExecuteNonQuery(l_Query)
            Next

            'Copy _Data into Data table
            l_NewDB.ExecuteNonQuery("INSERT INTO " & l_Prefix & "Data  " & _
                            "Select Data_NId, IUSNId, TimePeriod_NId, Area_NId, Data_Value, Start_Date, End_Date, " & _
                            " Data_Denominator, FootNote_NId, Source_NId FROM _Data")

            'DROP _Data 
            l_NewDB.ExecuteNonQuery("Drop Table _Data")

        Catch ex As Exception
            ' A bare Throw passes the original exception and its stack trace on to the caller,
            ' after Finally has run.
            Throw
        Finally
            ' Runs on success and on failure; only the view held last in l_DataView is disposed
            ' here.
            If Not IsNothing(l_DataView) Then
                l_DataView.Dispose()
                l_DataView = Nothing
            End If

            If Not IsNothing(l_NewDB) Then
                l_NewDB.Dispose()
                l_NewDB = Nothing
            End If
        End Try
    End Sub

#End Region

End Class
