' Jobs 20 (the reading side of the export into an Access file) and 21 (saving and loading user
' selections and settings). The Access target itself is not opened here: this machine has no
' engine for it.
Public Class Jobs20To21Tests
    Implements IDisposable

    ''' <summary>
    ''' A new GUID per instance keeps each test's files apart, since xUnit builds a new instance of
    ''' the class for every test. The folder is not created here: a test creates it or writes under
    ''' it only when it needs files.
    ''' </summary>
    Private ReadOnly m_Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "galtario-jobs20to21-" & Guid.NewGuid().ToString("N"))

    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit calls Dispose after each test. The check lets tests that never wrote a file pass
        ' without an error. Deleting recursively removes nested folders such as "selections" and
        ' "prefs" too.
        If IO.Directory.Exists(m_Folder) Then IO.Directory.Delete(m_Folder, True)
    End Sub

    ''' <summary>
    ''' SeedBasic plus the rows that the export reads besides the data: a child classification,
    ''' area levels, maps, layers, feature types, footnotes, XSLT, notes, icons and the assistant.
    ''' </summary>
    Public Shared Sub SeedExport()
        ' SeedBasic first truncates every table, so these rows join a database that holds only the
        ' basic seed.
        SeedBasic()
        ' Map row 3 gives area 2 a second map entry, with layer 0 and no feature type. Footnote -1
        ' has empty text. The export reads all of these through Data_GetMasters.
        Exec("INSERT INTO UT_Indicator_Classifications_en (IC_NId,IC_Parent_NId,IC_GId,IC_Name,IC_Type,IC_Info) VALUES (20,1,'PRI','Primary','SC','Primary schools')",
             "INSERT INTO UT_Area_Level_en (Level_NId,Area_Level,Area_Level_Name) VALUES (1,1,'Global'),(2,2,'Country')",
             "INSERT INTO UT_Area_Feature_Type_en (Feature_Type_NId,Feature_Type) VALUES (1,'Polygon'),(2,'Point')",
             "INSERT INTO UT_Area_Map_Layer (Layer_NId,Layer_Size,Layer_Shp,Layer_Type) VALUES (1,3,'shp',1),(2,3,'shp',1)",
             "INSERT INTO UT_Area_Map (Area_Map_NId,Area_NId,Feature_Layer,Feature_Type_NId,Layer_NId) VALUES (1,1,1,1,1),(2,2,1,2,2),(3,2,0,NULL,1)",
             "INSERT INTO UT_Area_Map_Metadata_en (Metadata_NId,Layer_NId,Metadata_Text,Layer_Name) VALUES (1,1,'World map','WLD'),(2,2,'Nepal map','NPL')",
             "INSERT INTO UT_FootNote_en (FootNote_NId,FootNote,FootNote_GId) VALUES (-1,'',''),(1,'Provisional','FN1'),(2,'Estimate','FN2')",
             "INSERT INTO UT_XSLT (XSLT_NId,XSLT_Text,XSLT_File) VALUES (1,'<a/>','a.xsl'),(2,'<b/>','b.xsl')",
             "INSERT INTO UT_Element_XSLT (Element_XSLT_NId,Element_NId,Element_Type,XSLT_NId) VALUES (1,1,'I',2),(2,2,'A',1)",
             "INSERT INTO UT_Notes_en (Notes_NId,Profile_NId,Classification_NId,Notes) VALUES (1,2,2,'First'),(2,1,1,'Second')",
             "INSERT INTO UT_Notes_Data (Notes_NId,Data_NId) VALUES (1,1),(2,3)",
             "INSERT INTO UT_Notes_Classification_en (Classification_NId,Classification_Name) VALUES (1,'Comment'),(2,'Question')",
             "INSERT INTO UT_Notes_Profile (Profile_NId,Profile_Name) VALUES (1,'Ann'),(2,'Bob')",
             "INSERT INTO UT_Icons (Icon_Type,Element_Type,Element_NId) VALUES ('IND','I',1),('AREA','A',2)",
             "INSERT INTO UT_Assistant_en (Assistant_NId,Topic_Name) VALUES (1,'Literacy')",
             "INSERT INTO UT_Assistant_EBook_en (EBook_NId,EBook) VALUES (1,'Book')",
             "INSERT INTO UT_Assistant_Topic_en (Topic_NId,Topic_Name) VALUES (1,'Literacy')")
    End Sub

    ''' <summary>The values of one column, sorted and joined with commas.</summary>
    Private Shared Function Column(ByVal p_View As DataView, ByVal p_Name As String) As String
        ' Returns the column's values as one ordinal-sorted string, so the order rows come back
        ' from the server never matters. Example: "3","1","2" gives "1,2,3". Ordinal order puts
        ' "10" before "2". An empty view gives "".
        Dim l_Values As New List(Of String)
        For Each l_Row As DataRowView In p_View
            l_Values.Add(l_Row(p_Name).ToString())
        Next
        l_Values.Sort(StringComparer.Ordinal)
        Return String.Join(",", l_Values)
    End Function

    ''' <summary>
    ''' Open returns IDisposable, and it is held as Object so that Export_MDB_GetDataNIds binds late
    ''' on either class. The Finally disposes the query object even when the call throws, and the
    ''' view is returned after that disposal.
    ''' </summary>
    Private Shared Function ExportRows(ByVal p_Web As Boolean, ByVal p_Selection As UserSelections) As DataView
        Dim l_Query As Object = Open(p_Web, p_Selection)
        Try
            Return l_Query.Export_MDB_GetDataNIds()
        Finally
            l_Query.Dispose()
        End Try
    End Function

    ' Job 20: the rows that the export stages in _Data, with the IUS split into its parts
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub Export_ReadsTheSelectedDataWithTheirIUSParts(ByVal p_Web As Boolean)
        ' Indicator 1 has IUS 1 (subgroup value 1) and IUS 2 (subgroup value 2). Its data at area
        ' 2 are rows 1 and 2 (IUS 1) and row 3 (IUS 2). That gives Data_NId 1,2,3 and
        ' Subgroup_Val_NId 1,1,2.
        SeedExport()
        Dim l_Selection As UserSelections = Selection()
        l_Selection.Indicators = "1"
        l_Selection.Areas = "2"
        Dim l_View As DataView = ExportRows(p_Web, l_Selection)
        ' Sorting by Data_NId makes l_View(0) row 1, whose seeded value is '45.5' with source 10.
        l_View.Sort = "Data_NId"
        Assert.Equal("1,2,3", Column(l_View, "Data_NId"))
        Assert.Equal("1,1,1", Column(l_View, "Indicator_NId"))
        Assert.Equal("1,1,2", Column(l_View, "Subgroup_Val_NId"))
        Assert.Equal("45.5", l_View(0)("Data_Value"))
        Assert.Equal(10, CInt(l_View(0)("Source_NId")))
    End Sub

    ' Each part of the selection that narrows the export (the deleted sources, subgroups and
    ' units by their own lists; the lists of joined ids stay as the server evaluates them)
    <Theory>
    <InlineData("ShowIUS", "True", "1,2,3")>
    <InlineData("Areas", "1", "4")>
    <InlineData("Time", "1,3", "1,4,5")>
    <InlineData("Filters", "D.Data_Value = '48'", "2")>
    <InlineData("NormalDeleted", "1,2", "3,4,5")>
    <InlineData("SourceDeleted", "10", "")>
    <InlineData("SubgroupDeleted", "2", "1,2,4,5")>
    <InlineData("UnitDeleted", "2", "1,2,3")>
    Public Sub Export_KeepsToTheSelection(ByVal p_Field As String, ByVal p_Value As String, ByVal p_Expected As String)
        SeedExport()
        ' UserSelections is a structure. FieldInfo.SetValue on an unboxed copy would change only a
        ' temporary, so the field is set on a boxed copy and then unboxed back. Convert.ChangeType
        ' turns text such as "True" into the field's type.
        Dim l_Boxed As ValueType = Selection()
        Dim l_Field As Reflection.FieldInfo = GetType(UserSelections).GetField(p_Field)
        l_Field.SetValue(l_Boxed, Convert.ChangeType(p_Value, l_Field.FieldType))
        Dim l_Selection As UserSelections = CType(l_Boxed, UserSelections)
        ' These are set after the reflected field, so they apply in every case. The three FilterBy
        ' flags switch on the source, subgroup and unit deletion lists.
        l_Selection.Indicators = "1,2"
        l_Selection.FilterBySource = True
        l_Selection.FilterBySubgroup = True
        l_Selection.FilterByUnit = True
        ' Worked cases from the seed. Areas "1" leaves only row 4. Time "1,3" keeps rows 1, 4 and
        ' 5. SourceDeleted "10" removes everything, since every row has source 10. SubgroupDeleted
        ' "2" drops IUS 2 (row 3). UnitDeleted "2" drops IUS 3 (rows 4 and 5). The ShowIUS result
        ' matches reading "1,2" as IUS ids, which cover rows 1 to 3. Both classes must give the
        ' same answer.
        For Each l_Web As Boolean In {False, True}
            Assert.Equal(p_Expected, Column(ExportRows(l_Web, l_Selection), "Data_NId"))
        Next
    End Sub

    ' The desktop class exports only the most recent value of each IUS and area under MRD
    <Fact>
    Public Sub Export_UnderMRD_TakesTheLatestPeriodOfEachIUSAndArea()
        ' IUS 1 at area 2 has periods 1 and 2, so only row 2 stays. IUS 2 has just row 3. IUS 3
        ' has row 4 at area 1 and row 5 at area 2. That gives 2,3,4,5. Indicator 3's only IUS, 4,
        ' has no data, so the second call expects "".
        SeedExport()
        Dim l_Selection As UserSelections = Selection()
        l_Selection.Indicators = "1,2"
        l_Selection.FilterType = CurrentFilterType.MRD
        Assert.Equal("2,3,4,5", Column(ExportRows(False, l_Selection), "Data_NId"))
        l_Selection.Indicators = "3"
        Assert.Equal("", Column(ExportRows(False, l_Selection), "Data_NId"))
    End Sub

    ' Every master list that the export and its neighbours read, by the ids given ("" for all)
    <Theory>
    <InlineData("IND", "2,3", "Indicator_NId", "2,3", True)>
    <InlineData("UNIT", "2", "Unit_NId", "2", True)>
    <InlineData("SG_VAL", "2", "Subgroup_Val_NId", "2", True)>
    <InlineData("SG", "1", "Subgroup_NId", "1", True)>
    <InlineData("AREA", "2", "Area_Parent_NId", "1", True)>
    <InlineData("AREA_MAP", "2", "Area_Map_NId", "2,3", True)>
    <InlineData("AREA_MAP_LYR", "2", "Layer_NId", "2", True)>
    <InlineData("AREA_FEAT", "2", "Feature_Type", "Point", True)>
    <InlineData("AREA_META", "1", "Metadata_Text", "World map", True)>
    <InlineData("AREA_LVL", "", "Area_Level_Name", "Country,Global", True)>
    <InlineData("FNT", "-1,2", "FootNote", "Estimate", True)>
    <InlineData("TIME", "1,3", "TimePeriod", "2000,2002", True)>
    <InlineData("IC_IUS", "3", "IC_IUSNId", "3,6", True)>
    <InlineData("IC", "20", "IC_Info", "Primary schools", True)>
    <InlineData("XSLT", "2", "XSLT_File", "b.xsl", False)>
    <InlineData("Element_XSLT", "1", "XSLT_NId", "2", False)>
    <InlineData("NOTES", "2", "Notes", "Second", False)>
    <InlineData("NOTES_DATA", "3", "Notes_NId", "2", False)>
    <InlineData("NOTES_CLASSIFICATION", "1", "Classification_Name", "Comment", False)>
    <InlineData("NOTES_PROFILE", "2", "Profile_Name", "Bob", False)>
    <InlineData("DISTINCT_NOTES", "3", "Notes_NId", "2", False)>
    <InlineData("DISTINCT_PROFILES", "1", "Profile_NId", "2", False)>
    <InlineData("DISTINCT_CLASSIFICATIONS", "2", "Classification_NId", "1", False)>
    <InlineData("DISTINCT_IUS_GIDS", "3", "Indicator_GId", "POP", False)>
    <InlineData("ASSISTANT", "", "Topic_Name", "Literacy", False)>
    <InlineData("ASSISTANT_Ebook", "", "EBook", "Book", False)>
    <InlineData("ASSISTANT_TOPIC", "", "Topic_Name", "Literacy", False)>
    <InlineData("GET_ICONS", "", "Icon_Type", "AREA,IND", False)>
    Public Sub Data_GetMasters_ReadsEachMasterByItsIds(ByVal p_Master As String, ByVal p_NIds As String, ByVal p_Column As String, ByVal p_Expected As String, ByVal p_BothClasses As Boolean)
        ' Masters marked False are read only through the desktop class. Worked cases: AREA "2"
        ' gives Nepal's parent 1. AREA_MAP "2" gives both map rows of area 2. IC_IUS "3" gives the
        ' auto-numbered links 3 and 6, because TRUNCATE restarts the numbering and IUS 3 sits in
        ' the third and sixth inserted rows. FNT "-1,2" expects no empty text from footnote -1.
        SeedExport()
        For Each l_Web As Boolean In If(p_BothClasses, {False, True}, {False})
            ' Each class gets a fresh selection, so nothing left over from the first class can
            ' affect the second.
            Dim l_Query As Object = Open(l_Web, Selection())
            Try
                Assert.Equal(p_Expected, Column(l_Query.Data_GetMasters(p_Master, p_NIds), p_Column))
            Finally
                l_Query.Dispose()
            End Try
        Next
    End Sub

    ' Job 21: a selection saved under StoragePath and loaded back as another instance
    <Fact>
    Public Sub UserSelections_SavedAndLoadedBack()
        ' Assert.Equal on a structure compares every field. Load must therefore restore all of
        ' them, including the connection values that Selection() sets.
        Dim l_Selection As UserSelections = Selection()
        l_Selection.Indicators = "1,2"
        l_Selection.Areas = "2"
        l_Selection.Time = "1,3"
        l_Selection.Filters = "D.Data_Value > 5"
        l_Selection.FilterType = CurrentFilterType.MRD
        ' The "selections" folder under m_Folder is not created by the test before Save.
        l_Selection.StoragePath = IO.Path.Combine(m_Folder, "selections", "user.sel")
        l_Selection.Save()

        Dim l_Loaded As UserSelections = UserSelections.Load(l_Selection.StoragePath)
        Assert.Equal(l_Selection, l_Loaded)
        Assert.Equal("1,2", l_Loaded.Indicators)
        Assert.Equal(DBServerType.MY_SQL, l_Loaded.ServerType)
    End Sub

    ' Job 21: settings under two keys saved to path\name.pref and to XML, and loaded back
    <Fact>
    Public Sub UserSettings_SavedAndLoadedBack()
        ' Settings is a structure, so its fields can be assigned without New. l_Body.Alignment
        ' keeps its default of 0, and that default must survive the round trip as well.
        Dim l_Title, l_Body As UserSettings.Settings
        l_Title.Font = New System.Drawing.Font("DejaVu Sans", 10.5F, System.Drawing.FontStyle.Bold)
        l_Title.FontColor = System.Drawing.Color.Red
        l_Title.BackColor = System.Drawing.Color.FromArgb(128, 10, 20, 30)
        l_Title.Alignment = 2
        l_Body.Font = New System.Drawing.Font("DejaVu Serif", 8, System.Drawing.FontStyle.Italic)
        l_Body.FontColor = System.Drawing.Color.FromArgb(1, 2, 3)
        l_Body.BackColor = System.Drawing.Color.White
        Dim l_Settings As New UserSettings
        l_Settings.Add("Title", l_Title)
        ' The keys are read back as "TITLE" and "Body", so the test expects lookups to ignore
        ' case.
        l_Settings.Add("body", l_Body)

        Dim l_Path As String = IO.Path.Combine(m_Folder, "prefs")
        l_Settings.Save(l_Path, "user")
        Assert.True(IO.File.Exists(IO.Path.Combine(l_Path, "user.pref")))
        Dim l_Binary As UserSettings = UserSettings.Load(l_Path, "user")

        l_Settings.SaveToXML(IO.Path.Combine(m_Folder, "user.xml"))
        Dim l_Xml As New UserSettings
        ' The "Stale" entry checks that LoadXML replaces existing entries instead of adding to
        ' them: the count must be 2 afterwards.
        l_Xml.Add("Stale", l_Body)
        l_Xml.LoadXML(IO.Path.Combine(m_Folder, "user.xml"))

        For Each l_Loaded As UserSettings In {l_Binary, l_Xml}
            Assert.Equal(2, l_Loaded.UserSelections.Count)
            Assert.Equal(l_Title, l_Loaded("TITLE"))
            Assert.Equal(l_Body, l_Loaded("Body"))
        Next
    End Sub

    ' A missing file gives an empty selection and empty settings; a broken one the defaults
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub Load_OfAMissingOrBrokenFile(ByVal p_Broken As Boolean)
        ' The selection is loaded from "user" exactly, while the settings are read from user.pref
        ' in the same folder. The broken case writes text to both files.
        IO.Directory.CreateDirectory(m_Folder)
        Dim l_File As String = IO.Path.Combine(m_Folder, "user")
        If p_Broken Then
            IO.File.WriteAllText(l_File, "not saved by the library")
            IO.File.WriteAllText(l_File & ".pref", "not saved by the library")
        End If

        Dim l_Selection As UserSelections = UserSelections.Load(l_File)
        If p_Broken Then
            Assert.Equal(DBServerType.SQL_Server, l_Selection.ServerType)
            Assert.Equal("_en", l_Selection.DefaultLanguage)
            Assert.Equal("", l_Selection.Indicators)
            Assert.Equal("TimePeriod DESC", l_Selection.Sort)
        Else
            ' A missing file yields a bare New UserSelections, without the values InitializeValues
            ' would give.
            Assert.Equal(New UserSelections, l_Selection)
        End If
        Assert.Equal(0, UserSettings.Load(m_Folder, "user").UserSelections.Count)
    End Sub

    ' A settings file that exists but cannot be opened (held by another writer) gives the defaults
    <Fact>
    Public Sub UserSettings_LoadOfALockedFile_GivesTheDefaults()
        IO.Directory.CreateDirectory(m_Folder)
        Dim l_Settings As New UserSettings
        l_Settings.Save(m_Folder, "locked")
        ' FileShare.None holds the file exclusively while Load runs. The test expects an empty
        ' result rather than an exception.
        Using l_Lock As New IO.FileStream(IO.Path.Combine(m_Folder, "locked.pref"), IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None)
            Assert.Equal(0, UserSettings.Load(m_Folder, "locked").UserSelections.Count)
        End Using
    End Sub

    ' ResetData clears the view's filters, deletions and sort but keeps what was selected
    <Fact>
    Public Sub ResetData_KeepsTheSelection()
        ' The expected value is Selection() with only Indicators and Areas set. So PageNumber,
        ' Filters, FilterType, the deletion lists, FilterBySource and Sort must all return to the
        ' values Selection() gives.
        Dim l_Selection As UserSelections = Selection()
        l_Selection.Indicators = "1"
        l_Selection.Areas = "2"
        l_Selection.PageNumber = 3
        l_Selection.Filters = "D.Data_Value > 5"
        l_Selection.FilterType = CurrentFilterType.MRD
        l_Selection.NormalDeleted = "1"
        l_Selection.SourceDeleted = "10"
        l_Selection.FilterBySource = True
        l_Selection.Sort = "Area_Name"
        l_Selection.ResetData()
        Dim l_Expected As UserSelections = Selection()
        l_Expected.Indicators = "1"
        l_Expected.Areas = "2"
        Assert.Equal(l_Expected, l_Selection)
    End Sub

    ' The filter's data value is made numeric in the form of each server type
    <Theory>
    <InlineData(DBServerType.MS_ACCESS, "Val(D.Data_Value) > 5 AND A.AREA_NAME='NEPAL'")>
    <InlineData(DBServerType.MY_SQL, "d.data_value > 5 AND A.Area_Name='Nepal'")>
    <InlineData(DBServerType.ORACLE, "d.data_value > 5 AND A.Area_Name='Nepal'")>
    <InlineData(DBServerType.SQL_Server, "CASE WHEN (PATINDEX('%[^0-9.]%', Data_Value) > 0) THEN (CAST(LEFT(Data_Value, PATINDEX('%[^0-9.]%', Data_Value) - 1) AS Real)) ELSE (CAST(Data_Value AS Real)) END > 5 AND A.AREA_NAME='NEPAL'")>
    <InlineData(DBServerType.SQL_Server_OLE, "CASE WHEN (PATINDEX('%[^0-9.]%', Data_Value) > 0) THEN (CAST(LEFT(Data_Value, PATINDEX('%[^0-9.]%', Data_Value) - 1) AS Real)) ELSE (CAST(Data_Value AS Real)) END > 5 AND A.AREA_NAME='NEPAL'")>
    Public Sub FixFilterString_PerServerType(ByVal p_ServerType As DBServerType, ByVal p_Expected As String)
        ' A bare New UserSelections has Filters as Nothing. The first assertion expects
        ' FixFilterString to leave "" in that case.
        Dim l_Selection As New UserSelections
        l_Selection.ServerType = p_ServerType
        l_Selection.FixFilterString()
        Assert.Equal("", l_Selection.Filters)
        l_Selection.Filters = "d.data_value > 5 AND A.Area_Name='Nepal'"
        l_Selection.FixFilterString()
        ' Access and both SQL Server types upper-case the whole filter, while MySQL and Oracle
        ' leave it unchanged. The SQL Server form keeps the leading numeric part. For '12.5 est',
        ' PATINDEX finds the space at 5, so LEFT takes 4 characters, and '12.5' is cast to Real.
        Assert.Equal(p_Expected, l_Selection.Filters)
    End Sub

End Class
