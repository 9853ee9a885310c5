' Jobs 12 to 15: maps and shape files, footnotes/sources/metadata, notes, free-text search.
' Each Theory runs QueryBase (web False) and QueryBase_Web (web True) where both have the member;
' files go only under a temporary folder.
Public Class Jobs12To15Tests
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets its own folder under the temp path, named with a GUID in "N" format (32
    ''' hex digits, no dashes), so two tests never share layer files or a saved selection. The
    ''' folder itself is not created here; it appears only when something writes into it.
    ''' </summary>
    Private ReadOnly m_Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "Jobs12To15_" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' xUnit builds a new instance for every test case, so the database is seeded again before each
    ''' one. Changes a test makes, such as the Update_Timestamp update in
    ''' Job12_AreaGetMapWritesOnlyNewerLayers, therefore never reach the next case.
    ''' </summary>
    Public Sub New()
        SeedJobs12To15()
    End Sub

    ''' <summary>
    ''' The Exists check is needed because tests that write nothing leave no folder, and
    ''' Directory.Delete throws on a missing path. The True argument removes the layer files and
    ''' selection.bin together with the folder.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If IO.Directory.Exists(m_Folder) Then IO.Directory.Delete(m_Folder, True)
    End Sub

    ''' <summary>
    ''' Points StoragePath into this test's folder, so a selection saved by a web query lands in a
    ''' file the test can reload with UserSelections.Load and that Dispose removes afterwards.
    ''' </summary>
    Private Function Selection(ByVal p_Indicators As String, Optional ByVal p_Areas As String = "", Optional ByVal p_Time As String = "") As UserSelections
        Dim l_Selection As UserSelections = TestDb.Selection(p_Indicators, p_Areas, p_Time)
        l_Selection.StoragePath = IO.Path.Combine(m_Folder, "selection.bin")
        Return l_Selection
    End Function

    ' The column's values, in the view's order or sorted by p_Sort
    Public Shared Function Column(ByVal p_View As DataView, ByVal p_Column As String, Optional ByVal p_Sort As String = "") As String
        ' Setting Sort changes the caller's view as well, not a copy. An empty p_Sort keeps the
        ' order the query gave, so "Provisional,Estimated" checks that order, while "2,3" with a
        ' sort column does not. An empty view yields "".
        Dim l_Values As New List(Of String)
        If p_Sort.Length > 0 Then p_View.Sort = p_Sort
        For Each l_Row As DataRowView In p_View
            l_Values.Add(l_Row(p_Column).ToString())
        Next
        Return String.Join(",", l_Values)
    End Function

    ''' <summary>
    ''' The reader is read to its end and closed here, so a caller can pass a method's reader
    ''' straight in. Values are sorted as strings, so the query's row order does not matter.
    ''' </summary>
    Public Shared Function Column(ByVal p_Reader As IDataReader, ByVal p_Column As String) As String
        Dim l_Values As New List(Of String)
        While p_Reader.Read()
            l_Values.Add(p_Reader(p_Column).ToString())
        End While
        p_Reader.Close()
        l_Values.Sort()
        Return String.Join(",", l_Values)
    End Function

    ' A comma list with its items sorted
    Public Shared Function Sorted(ByVal p_List As String) As String
        ' Array.Sort keeps empty items, and they sort first. For example, "3,1," splits into
        ' {"3","1",""}, which sorts to {"","1","3"} and joins back to ",1,3". That is how Job14
        ' expects an empty entry in the notes list.
        Dim l_Items() As String = p_List.Split(","c)
        Array.Sort(l_Items)
        Return String.Join(",", l_Items)
    End Function

    ''' <summary>
    ''' DBNull prints as an empty string, so "1,2||2" is a row of three columns whose middle one is
    ''' null or empty.
    ''' </summary>
    Public Shared Function Values(ByVal p_Row As DataRowView) As String
        Return String.Join("|", p_Row.Row.ItemArray)
    End Function

    ' The layer's three files in the folder hold exactly the stored bytes
    Private Sub AssertLayerFiles(ByVal p_LayerNId As Integer, ByVal p_Name As String)
        ' The extensions follow the order of each LayerFiles entry (index 0 Shp, 1 Shx, 2 Dbf).
        ' ReadAllBytes throws when the file is missing, so the loop also proves that each file was
        ' written.
        Dim l_Extensions() As String = {".Shp", ".Shx", ".Dbf"}
        For l_Index As Integer = 0 To 2
            Assert.Equal(LayerFiles(p_LayerNId)(l_Index), IO.File.ReadAllBytes(IO.Path.Combine(m_Folder, p_Name & l_Extensions(l_Index))))
        Next
    End Sub

#Region "Job 12: maps and shape files"

    <Theory, InlineData(False), InlineData(True)>
    Public Sub Job12_MapDataAndLayerFiles(ByVal p_Web As Boolean)
        ' The calls go through Object and are late-bound, so one test body can drive both query
        ' classes even though they share no declared interface for these members.
        Using l_Query As IDisposable = Open(p_Web, Selection("1"))
            Dim q As Object = l_Query
            Assert.Equal("Total,Female", Column(q.Map_IUS(), "Subgroup_Val"))
            ' Time period 2 of indicator 1 holds data rows 2 and 3. Sorting by Data_NId makes the
            ' check independent of the query's order.
            Assert.Equal("2,3", Column(q.Map_GetData("1", "", "", 2), "Data_NId", "Data_NId"))
            ' Only layers 1 and 3 are asked for, so only WorldLayer and NepalRivers must appear as
            ' files. NepalLayer is not checked here.
            Assert.Equal("1,3", Column(q.Area_GetLayers(m_Folder, "1,3"), "Layer_NId"))
            AssertLayerFiles(1, "WorldLayer")
            AssertLayerFiles(3, "NepalRivers")
            ' The online variant returns the stored Shp bytes in a row instead of writing a file.
            ' Layer 2's first file {0,255,7} must come back unchanged.
            Assert.Equal(LayerFiles(2)(0), q.Map_GetLayerObject_Online(2)(0)("Layer_Shp"))
        End Using
    End Sub

    ' The extra filter alone, without indicators, areas or time, narrows the map's IUS
    <Theory, InlineData(False), InlineData(True)>
    Public Sub Job12_MapIUSWithOnlyTheExtraFilter(ByVal p_Web As Boolean)
        Dim l_Selection As UserSelections = Selection("")
        ' The filter is raw SQL on the data table's alias D. It is the only restriction here,
        ' since indicators, areas and time are all empty.
        l_Selection.Filters = "D.Data_Value > 1000"
        Using l_Query As IDisposable = Open(p_Web, l_Selection)
            Assert.Equal("Population", Column(CObj(l_Query).Map_IUS(), "Indicator_Name"))
        End Using
    End Sub

    ' A most-recent map of a selection without data has no rows, by either overload
    <Theory, InlineData(False), InlineData(True)>
    Public Sub Job12_MostRecentMapWithoutData(ByVal p_Web As Boolean)
        Using l_Query As IDisposable = Open(p_Web, Selection("3"))
            Dim q As Object = l_Query
            ' Both the string overload and the three-integer overload are checked. Either Nothing
            ' or an empty view counts as having no rows.
            For Each l_View As DataView In {q.Map_GetData("3"), q.Map_GetData(3, 2, 1)}
                Assert.True(l_View Is Nothing OrElse l_View.Count = 0)
            Next
        End Using
    End Sub

    ' Areas chosen: their layers; else the layers of the areas that hold data of the indicators and time
    <Theory>
    <InlineData(False, "", "1", "", "WorldLayer")>
    <InlineData(True, "", "1", "", "WorldLayer")>
    <InlineData(False, "2", "", "3", "NepalLayer,NepalRivers")>
    <InlineData(True, "2", "", "3", "NepalLayer,NepalRivers")>
    <InlineData(False, "2", "", "1", "WorldLayer")>
    <InlineData(True, "1", "", "1", "NepalLayer,NepalRivers")>
    Public Sub Job12_MapGetAreasFollowsTheSelection(ByVal p_Web As Boolean, ByVal p_Indicators As String, ByVal p_Areas As String, ByVal p_Time As String, ByVal p_Layers As String)
        Using l_Query As IDisposable = Open(p_Web, Selection(p_Indicators, p_Areas, p_Time))
            Dim l_Layers As DataView = CObj(l_Query).Map_GetAreas(m_Folder)
            ' Sorting by name keeps "NepalLayer,NepalRivers" stable whatever order the layers come
            ' back in.
            Assert.Equal(p_Layers, Column(l_Layers, "Layer_Name", "Layer_Name"))
            For Each l_Layer As DataRowView In l_Layers
                ' Every layer that is listed must also have its three files written into the
                ' folder.
                AssertLayerFiles(CInt(l_Layer("Layer_NId")), l_Layer("Layer_Name").ToString())
            Next
        End Using
    End Sub

    ' A map of an area names only its base layer, not feature layers; a file already there is
    ' written again only when the layer was updated after it
    <Theory>
    <InlineData(False, "2999-01-01", True)>
    <InlineData(True, "2999-01-01", True)>
    <InlineData(False, "2000-01-01", False)>
    <InlineData(True, "2000-01-01", False)>
    Public Sub Job12_AreaGetMapWritesOnlyNewerLayers(ByVal p_Web As Boolean, ByVal p_Updated As String, ByVal p_Written As Boolean)
        ' Every layer gets the same timestamp. A date in 2999 is later than the stub file written
        ' below, so the layer must be rewritten. A date in 2000 is earlier, so the stub must be
        ' kept.
        Exec("UPDATE UT_Area_Map_Layer SET Update_Timestamp='" & p_Updated & "'")
        ' The folder must exist before the stub can be written into it.
        IO.Directory.CreateDirectory(m_Folder)
        Dim l_Shp As String = IO.Path.Combine(m_Folder, "NepalLayer.Shp")
        ' The stub byte {99} differs from layer 2's stored {0,255,7}, so reading the file back
        ' afterwards shows whether it was rewritten.
        IO.File.WriteAllBytes(l_Shp, {99})
        Using l_Query As IDisposable = Open(p_Web, Selection(""))
            Dim q As Object = l_Query
            ' Area 2 has layer 2 as its base (Feature_Layer 0) and layer 3 as a feature layer.
            ' Only "2" may be returned.
            Assert.Equal("2", Column(q.Area_GetMapLayerName(2), "Layer_NId"))
            ' Backslashes are turned into slashes on both sides, so the path comparison does not
            ' depend on the separator style the method uses.
            Assert.Equal(l_Shp.Replace("\", "/"), q.Area_GetMap(2, m_Folder)(0)("AreaMapLocation").ToString().Replace("\", "/"))
        End Using
        If p_Written Then
            AssertLayerFiles(2, "NepalLayer")
        Else
            Assert.Equal(New Byte() {99}, IO.File.ReadAllBytes(l_Shp))
        End If
        ' NepalRivers is a feature layer of area 2 and must never be written by Area_GetMap.
        Assert.False(IO.File.Exists(IO.Path.Combine(m_Folder, "NepalRivers.Shp")))
    End Sub

    ' A most-recent map (time 0) leaves the selection's filter type as it was, so a later map
    ' of one time period still reads the whole data view
    <Theory, InlineData(False), InlineData(True)>
    Public Sub Job12_MostRecentMapKeepsTheFilterType(ByVal p_Web As Boolean)
        Using l_Query As IDisposable = Open(p_Web, Selection("1"))
            Dim q As Object = l_Query
            ' The integer overload for indicator 1 gives data row 2. The string form with time "2"
            ' gives row 3, and the fourth argument 1 gives row 1.
            Assert.Equal("2", Column(q.Map_GetData(1, 1, 1), "Data_NId"))
            Assert.Equal("3", Column(q.Map_GetData("1", "1", "2"), "Data_NId"))
            Assert.Equal("1", Column(q.Map_GetData("1", "", "", 1), "Data_NId"))
            ' MAP_IUS_MinMax and Map_GetData with an integer time are exercised only on QueryBase.
            If Not p_Web Then
                ' With True as the fourth argument the count for indicator 1 is 2; without any
                ' extra arguments it is 3.
                Assert.Equal(2, CInt(q.MAP_IUS_MinMax("1", "", "", True)(0)("DV_COUNTS")))
                Assert.Equal(3, CInt(q.MAP_IUS_MinMax("1")(0)("DV_COUNTS")))
                Assert.Equal("2,3", Column(q.Map_GetData(0), "Data_NId", "Data_NId"))
            End If
            ' Running this after the single-period calls above shows that they left no narrowing
            ' behind. Both rows 2 and 3 still come back.
            Assert.Equal("2,3", Column(q.Map_GetData(""), "Data_NId", "Data_NId"))
        End Using
    End Sub

    ' A selection without data rows has no values: a count of 0 and no minimum or maximum
    <Fact>
    Public Sub Job12_MinMaxOfASelectionWithoutData()
        ' Indicator 3 has no data rows in this seed for this call.
        Using q As New QueryBase(Selection("3"))
            Dim l_MinMax As DataView = q.MAP_IUS_MinMax()
            ' Reading row 0 shows that a row still comes back, carrying a count of 0 instead of no
            ' rows at all.
            Assert.Equal(0, CInt(l_MinMax(0)("DV_COUNTS")))
            Assert.True(IsDBNull(l_MinMax(0)("MINIMUM")))
        End Using
    End Sub

#End Region

#Region "Job 13: footnotes, sources, metadata"

    <Theory, InlineData(False), InlineData(True)>
    Public Sub Job13_FootnotesSourcesAndMetadata(ByVal p_Web As Boolean)
        Using l_Query As IDisposable = Open(p_Web, Selection("2"))
            Dim q As Object = l_Query
            ' Footnotes 1 and 2 come back in NId order, with no sort applied.
            Assert.Equal("Provisional,Estimated", Column(q.GetFootNote("1,2"), "FootNote"))
            Assert.Equal("Census 2000,UNESCO_Survey 2001", Column(q.GetUniqueSourceList(), "IC_Name", "IC_Name"))
            ' For data row 3 the columns are indicator, unit, subgroup, the denominator 500 and
            ' footnote 2 "Estimated", both set by the seed's update of Data_NId 3.
            Assert.Equal("Literacy rate|Percent|Female|500|Estimated", Values(q.GetDataRowValues(3)(0)))
            Assert.Equal("Literacy metadata", q.GetMetadataInfo("I", "1")(0)(0))
            Assert.Equal("Indicator.xsl", q.GetXSLT("I", "2", True)(0)("XSLT_File"))
            Assert.Equal("Nepal", q.GetInformationLabel(InformationSheets.Area, 2)(0)("Area_Name"))
            If Not p_Web Then
                ' IC_Info of source 21 ("Survey info") comes back in the ItemInfo column.
                Assert.Equal("Survey info", q.GetInformation(InformationSheets.Source, 21)(0)("ItemInfo"))
                Assert.Equal("UNESCO_Survey 2001", Column(q.SelectAllSource(), "IC_Name"))
                Assert.Equal("Census 2000,UNESCO_Survey 2001", Column(q.Source_GetAutoSelect(), "IC_Name"))
            End If
        End Using
    End Sub

    ' A footnote on several rows of the selection comes back once
    <Theory, InlineData(False), InlineData(True)>
    Public Sub Job13_DistinctFootnotesComeOnce(ByVal p_Web As Boolean)
        Using l_Query As IDisposable = Open(p_Web, Selection("1"))
            ' Footnote 1 sits on data rows 1 and 2, and footnote 2 on row 3. Each NId appears
            ' once, so the result is "1,2" and not "1,1,2".
            Assert.Equal("1,2", Column(CObj(l_Query).GetDistinctFootnote_NIDs(), "FootNote_Nid"))
        End Using
    End Sub

    ' By indicator NIds the sources are those classified (Indicator_Classifications_IUS) for the
    ' indicators' IUS; by IUS NIds those of the data rows
    <Theory>
    <InlineData(False, False, "1", "", "Census 2000")>
    <InlineData(True, False, "1", "", "Census 2000")>
    <InlineData(False, False, "2", "1", "Census 2000")>
    <InlineData(True, False, "2", "1", "Census 2000")>
    <InlineData(False, True, "3", "2", "UNESCO_Survey 2001")>
    <InlineData(True, True, "3", "2", "UNESCO_Survey 2001")>
    Public Sub Job13_GetUniqueSourceListFollowsTheSelection(ByVal p_Web As Boolean, ByVal p_ShowIUS As Boolean, ByVal p_Indicators As String, ByVal p_Time As String, ByVal p_Sources As String)
        Dim l_Selection As UserSelections = Selection(p_Indicators, "", p_Time)
        ' ShowIUS True makes p_Indicators IUS NIds. For example, IUS 3 at time 2 reaches data row
        ' 6, whose source is 21, "UNESCO_Survey 2001".
        l_Selection.ShowIUS = p_ShowIUS
        Using l_Query As IDisposable = Open(p_Web, l_Selection)
            Assert.Equal(p_Sources, Column(CObj(l_Query).GetUniqueSourceList(), "IC_Name", "IC_Name"))
        End Using
    End Sub

    ' With the source filter off the deleted sources are IUSNId_SourceNId keys, quoted or not
    <Theory>
    <InlineData("1_10", "Census 2000")>
    <InlineData("1_10, 2_10", "")>
    <InlineData("'1_10','2_10'", "")>
    Public Sub Job13_WebUniqueSourceListLeavesOutDeletedSources(ByVal p_Deleted As String, ByVal p_Sources As String)
        Dim l_Selection As UserSelections = Selection("1,2")
        l_Selection.ShowIUS = True
        ' "1_10" drops source 10 only for IUS 1, so Census 2000 still comes in through IUS 2.
        ' Dropping both keys leaves nothing, and the quoted list behaves like the unquoted one.
        l_Selection.SourceDeleted = p_Deleted
        Using l_Query As New QueryBase_Web(l_Selection)
            Assert.Equal(p_Sources, Column(l_Query.GetUniqueSourceList(), "IC_Name", "IC_Name"))
        End Using
    End Sub

#End Region

#Region "Job 14: notes"

    <Theory, InlineData(False), InlineData(True)>
    Public Sub Job14_NotesOnDataPoints(ByVal p_Web As Boolean)
        Using l_Query As IDisposable = Open(p_Web, Selection("1,2"))
            Dim q As Object = l_Query
            If p_Web Then
                Assert.True(q.isDFIDNotesAvailable())
                ' Data row 1 carries notes 1 and 3, both approved, so both texts appear.
                Assert.Equal("Checked with census,Source agrees", Column(q.Data_Notes(1), "Notes"))
                Assert.Equal("Ann,Bob", Column(q.Data_Notes_Profiles(), "Profile_Name"))
                ' Data row 1 appears twice (notes 1 and 3) and row 4 once (note 3). Row 2's note 2
                ' is not approved and is left out.
                Assert.Equal("1,1,4", Column(q.Data_Notes_Filter(), "Data_Nid", "Data_Nid"))
                Assert.Equal("1,3", Column(q.Data_Notes_DV("1,4", True), "Notes_Nid", "Notes_Nid"))
            Else
                ' The notes list for data 1 holds an empty item, which Sorted puts first.
                Assert.Equal(",1,3", Sorted(q.GetNotes("1")(0)("Note")))
                Assert.Equal("Checked with census", q.GetNotesString("1")(0)("Notes"))
                Assert.Equal("Literacy rate,Population", Column(q.Data_GetNotesDataView_Fast("1,4"), "Indicator_Name", "Data_NId"))
            End If
        End Using
    End Sub

    ' Only approved notes count, within the classification and profile asked for
    <Theory>
    <InlineData(-1, -1, "1:1,1:3,4:3")>
    <InlineData(1, 1, "1:1")>
    <InlineData(-1, 2, "1:3,4:3")>
    <InlineData(2, -1, "")>
    Public Sub Job14_WebNotesFilterTakesApprovedNotes(ByVal p_Classification As Integer, ByVal p_Profile As Integer, ByVal p_Pairs As String)
        Using l_Query As New QueryBase_Web(Selection("1,2"))
            Dim l_Pairs As New List(Of String)
            Dim l_View As DataView = l_Query.Data_Notes_Filter(False, p_Classification, p_Profile)
            ' The sort makes each pair order fixed as data:note.
            l_View.Sort = "Data_Nid,Notes_NId"
            For Each l_Row As DataRowView In l_View
                l_Pairs.Add(l_Row("Data_Nid").ToString() & ":" & l_Row("Notes_NId").ToString())
            Next
            ' Classification 2 holds only note 2, which is not approved, so that case gives "".
            ' Profile 2 (Bob) has approved note 3 on data rows 1 and 4.
            Assert.Equal(p_Pairs, String.Join(",", l_Pairs))
        End Using
    End Sub

    ' Condition 0: data with notes, 1: by classification and/or profile, 2: of one note (taken
    ' whether approved or not)
    <Theory>
    <InlineData(0, -1, -1, -1, True, "1,4")>
    <InlineData(0, -1, -1, -1, False, "1,2,4")>
    <InlineData(1, 2, -1, -1, True, "")>
    <InlineData(1, 2, -1, -1, False, "2")>
    <InlineData(1, 1, -1, 2, True, "1,4")>
    <InlineData(2, -1, 2, -1, True, "2")>
    Public Sub Job14_NotesFilteredDataViewTakesApprovedNotes(ByVal p_Condition As Integer, ByVal p_Classification As Integer, ByVal p_Note As Integer, ByVal p_Profile As Integer, ByVal p_ApprovedOnly As Boolean, ByVal p_DataNIds As String)
        Using l_Query As New QueryBase(Selection("1,2"))
            Dim l_View As DataView = l_Query.Data_GetNotesFilteredDataView(False, p_Classification, p_Note, p_Profile, p_Condition, "", p_ApprovedOnly)
            ' Condition 1 with classification 2 finds rows only when unapproved notes are allowed
            ' (data 2). Classification 1 with profile 2 reaches note 3, giving data rows 1 and 4.
            Assert.Equal(p_DataNIds, Column(l_View, "Data_NId", "Data_NId"))
        End Using
    End Sub

    ' Rebuilding the selection from the notes saves the indicators of the noted data only,
    ' narrowed to the user's selection when p_WithComments is on
    <Theory>
    <InlineData(False, "1,2", "1", "1,2", "1,1,4")>
    <InlineData(True, "1", "1", "2", "1")>
    Public Sub Job14_WebNotesFilterSavesTheSelection(ByVal p_WithComments As Boolean, ByVal p_Indicators As String, ByVal p_Time As String, ByVal p_Areas As String, ByVal p_DataNIds As String)
        Dim l_Selection As UserSelections = Selection("1")
        Using l_Query As New QueryBase_Web(l_Selection)
            ' The call saves the selection to StoragePath as a side effect, and the file is read
            ' back only after the query is disposed.
            Assert.NotNull(l_Query.Data_Notes_Filter(p_WithComments, -1, -1, False))
        End Using
        Dim l_Saved As UserSelections = UserSelections.Load(l_Selection.StoragePath)
        ' Filters is saved as "Data_Nid IN (...)". Stripping that wrapper leaves the comma list of
        ' data NIds to compare.
        Assert.Equal({p_Indicators, p_Time, p_Areas, p_DataNIds},
                     {Sorted(l_Saved.Indicators), Sorted(l_Saved.Time), Sorted(l_Saved.Areas), Sorted(l_Saved.Filters.Replace("Data_Nid IN (", "").TrimEnd(")"c))})
    End Sub

    ' The rows of one note become the saved selection; a note without rows gives Nothing and
    ' saves nothing
    <Theory>
    <InlineData("3", "1,2|1|1,2|1,4")>
    <InlineData("4", Nothing)>
    Public Sub Job14_WebNotesRecordsOnlySavesTheNotesRows(ByVal p_Note As String, ByVal p_Saved As String)
        Dim l_Selection As UserSelections = Selection("1")
        Using l_Query As New QueryBase_Web(l_Selection)
            ' Note 4 does not exist, so that call returns Nothing.
            Assert.Equal(p_Saved IsNot Nothing, l_Query.Data_Notes_RecordsOnly(p_Note) IsNot Nothing)
        End Using
        ' The file check shows that a note without rows saves no selection at all.
        Assert.Equal(p_Saved IsNot Nothing, IO.File.Exists(l_Selection.StoragePath))
        If p_Saved Is Nothing Then Return
        Dim l_Saved As UserSelections = UserSelections.Load(l_Selection.StoragePath)
        Assert.Equal(p_Saved, String.Join("|", Sorted(l_Saved.Indicators), Sorted(l_Saved.Time), Sorted(l_Saved.Areas), Sorted(l_Saved.Filters.Replace("Data_Nid IN (", "").TrimEnd(")"c))))
    End Sub

#End Region

#Region "Job 15: free-text search"

    <Theory, InlineData(False), InlineData(True)>
    Public Sub Job15_TextSearchSetsTheSelection(ByVal p_Web As Boolean)
        Dim l_Selection As UserSelections = Selection("")
        Using l_Query As IDisposable = Open(p_Web, l_Selection)
            ' The web class returns a Boolean and saves the selection, while QueryBase returns a
            ' view. The result is therefore kept as Object.
            Dim l_Result As Object = CObj(l_Query).Data_TextSearch("Nepal literacy")
            If p_Web Then
                Assert.True(l_Result)
                Dim l_Saved As UserSelections = UserSelections.Load(l_Selection.StoragePath)
                ' Besides the found IUS and area, the saved selection turns ShowIUS on and fills
                ' both time periods.
                Assert.Equal({"True", "1,2", "1,2", "2"}, {l_Saved.ShowIUS.ToString(), Sorted(l_Saved.Indicators), Sorted(l_Saved.Time), l_Saved.Areas})
            Else
                ' The QueryBase row holds IUS "1,2", an empty time and area "2".
                Assert.Equal("1,2||2", Values(l_Result(0)))
            End If
        End Using
    End Sub

    ' Words are matched one by one; a quoted phrase as a whole; an unclosed quote splits at spaces
    <Theory>
    <InlineData("rate Nepal", "1,2||2")>
    <InlineData("""rate Nepal""", Nothing)>
    <InlineData("""Literacy rate"" 2001", "1,2|2|")>
    <InlineData("""Literacy rate", "1,2||")>
    <InlineData("female ""2001""", "2|2|")>
    <InlineData("", Nothing)>
    <InlineData("   ", Nothing)>
    <InlineData(""" """, Nothing)>
    Public Sub Job15_TextSearchSplitsWordsAndPhrases(ByVal p_Pattern As String, ByVal p_Found As String)
        Using l_Query As New QueryBase(Selection(""))
            Dim l_Result As DataView = l_Query.Data_TextSearch(p_Pattern)
            ' A phrase that occurs nowhere, an empty pattern and a quoted blank all give Nothing.
            ' An unclosed quote is split at spaces, so "Literacy rate still matches IUS 1,2.
            Assert.Equal(p_Found, If(l_Result Is Nothing, Nothing, Values(l_Result(0))))
        End Using
        Dim l_Selection As UserSelections = Selection("")
        Using l_Query As New QueryBase_Web(l_Selection)
            ' The web class must agree with QueryBase case by case: True exactly when QueryBase
            ' found a row.
            Assert.Equal(p_Found IsNot Nothing, l_Query.Data_TextSearch(p_Pattern))
        End Using
        ' A selection file exists only after a successful web search.
        Assert.Equal(p_Found IsNot Nothing, IO.File.Exists(l_Selection.StoragePath))
    End Sub

#End Region

End Class
