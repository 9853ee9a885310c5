' Jobs 7 to 11: the data view, most recent data, editing the view, statistics and the
' display-table columns, through QueryBase and QueryBase_Web on MariaDB.
Public Class Jobs07To11Tests

    ' Data_NIds of all rows in the order "TimePeriod DESC,Data_NId"
    Private Const AllIds As String = "3,8,11,4,6,9,12,2,5,10,1,7"

    ''' <summary>
    ''' Three indicators, two units, three subgroups over eight Age/Sex/Location/Others
    ''' subgroups, five IUS, two sources, three areas, four periods and twelve data rows, two
    ''' of them not numeric ('NA' and '&lt;1').
    ''' </summary>
    Private Shared Sub SeedData()
        ' Each test reseeds from scratch, so the Data_NIds and counts asserted below hold whatever
        ' order the tests run in.
        Clear()
        ' Sources are classification rows 10 and 11 of type 'SR', and only rows 3 and 8 use source
        ' 11. TimePeriod_NIds 1 to 4 stand for 2000 to 2003. Rows 6 ('NA') and 11 ('<1') are the
        ' only non-numeric values.
        Exec("INSERT INTO UT_Indicator_en (Indicator_NId,Indicator_Name,Indicator_GId,Indicator_Global) VALUES (1,'Literacy rate','LIT',1),(2,'Population','POP',0),(3,'Mortality','MOR',0)",
             "INSERT INTO UT_Unit_en (Unit_NId,Unit_Name,Unit_GId,Unit_Global) VALUES (1,'Percent','PCT',1),(2,'Number','NUM',0)",
             "INSERT INTO UT_Subgroup_en (Subgroup_NId,Subgroup_Name,Subgroup_GId,Subgroup_Global,Subgroup_Type) VALUES (1,'All ages','AGEALL',1,1),(2,'0-14 yr','AGE014',0,1),(3,'Both sexes','SEXB',1,2),(4,'Female','SEXF',0,2),(5,'All locations','LOCALL',1,3),(6,'Urban','URB',0,3),(7,'No others','OTHN',1,4),(8,'Poorest','POOR',0,4)",
             "INSERT INTO UT_Subgroup_Vals_en (Subgroup_Val_NId,Subgroup_Val,Subgroup_Val_GId,Subgroup_Val_Global,Subgroup_Val_Age,Subgroup_Val_Sex,Subgroup_Val_Location,Subgroup_Val_Others) VALUES (1,'Total','T',1,1,3,5,7),(2,'Female','F',0,1,4,5,7),(3,'Urban poorest girls 0-14','UPG',0,2,4,6,8)",
             "INSERT INTO UT_Indicator_Unit_Subgroup (IUSNId,Indicator_NId,Unit_NId,Subgroup_Val_NId) VALUES (1,1,1,1),(2,1,1,2),(3,2,2,1),(4,2,2,3),(5,3,1,1)",
             "INSERT INTO UT_Indicator_Classifications_en (IC_NId,IC_Parent_NId,IC_GId,IC_Name,IC_Global,IC_Type) VALUES (10,-1,'CENSUS','Census 2000',1,'SR'),(11,-1,'SURVEY','Survey 2005',0,'SR')",
             "INSERT INTO UT_Indicator_Classifications_IUS (IC_NId,IUSNId,RecommendedSource) VALUES (10,1,1),(11,1,0),(10,2,1),(10,3,1),(11,3,0),(10,4,1),(10,5,1)",
             "INSERT INTO UT_TimePeriod (TimePeriod_NId,TimePeriod) VALUES (1,'2000'),(2,'2001'),(3,'2002'),(4,'2003')",
             "INSERT INTO UT_Area_en (Area_NId,Area_Parent_NId,Area_ID,Area_Name,Area_GId,Area_Level) VALUES (1,-1,'WLD','World','WLD',1),(2,1,'NPL','Nepal','NPL',2),(3,1,'IND','India','IND',2)",
             "INSERT INTO UT_FootNote_en (FootNote_NId,FootNote) VALUES (-1,'')",
             "INSERT INTO UT_Data (Data_NId,IUSNId,TimePeriod_NId,Area_NId,Data_Value,Source_NId) VALUES (1,1,1,2,'45.5',10),(2,1,2,2,'48',10),(3,1,4,2,'52',11),(4,1,3,3,'61',10),(5,2,2,2,'40.25',10),(6,2,3,2,'NA',10),(7,3,1,1,'6000',10),(8,3,4,1,'6100',11),(9,4,3,2,'1200',10),(10,5,2,3,'8.5',10),(11,5,4,3,'<1',10),(12,1,3,2,'50',10)")
    End Sub

    ''' <summary>The whole selection, sorted newest first, one page of 100.</summary>
    Private Shared Function Sel(Optional ByVal p_PageSize As Integer = 100, Optional ByVal p_PageAfter As Integer = 100) As UserSelections
        ' The indicators, areas and periods cover every seeded row, so an unfiltered view holds
        ' all twelve in AllIds order.
        Dim l_Selection As UserSelections = Selection()
        l_Selection.Indicators = "1,2,3"
        l_Selection.Areas = "1,2,3"
        l_Selection.Time = "1,2,3,4"
        l_Selection.Sort = "TimePeriod DESC,Data_NId"
        ' PageSize is the rows per page and PageAfter the row count above which paging starts.
        ' With 12 rows, Sel(100, 20) stays unpaged while Sel(5, 5) makes three pages.
        l_Selection.PageSize = p_PageSize
        l_Selection.PageAfter = p_PageAfter
        Return l_Selection
    End Function

    ''' <summary>QueryBase_Web or QueryBase on the selection; its members are called late-bound.</summary>
    ''' <summary>Runs the check on QueryBase, then on QueryBase_Web, each opened on the selection.</summary>
    Private Shared Sub OnBoth(ByVal p_Selection As UserSelections, ByVal p_Check As Action(Of Object, Boolean))
        ' QueryBase runs first, then QueryBase_Web. The flag lets a check call members that only
        ' the web class has.
        For Each l_Web As Boolean In {False, True}
            ' The query is disposed before the next one opens, so the two runs never share an open
            ' query.
            Using l_Open As IDisposable = Open(l_Web, p_Selection)
                p_Check(l_Open, l_Web)
            End Using
        Next
    End Sub

    ''' <summary>The rows of a view (QueryBase) or of a reader (QueryBase_Web).</summary>
    Private Shared Function Rows(ByVal p_Rows As Object) As DataTable
        ' ToTable copies the view's rows in the view's current sort and filter order.
        If TypeOf p_Rows Is DataView Then Return DirectCast(p_Rows, DataView).ToTable()
        Dim l_Table As New DataTable
        ' Load reads the reader to its end, so a reader can be passed here only once.
        l_Table.Load(DirectCast(p_Rows, IDataReader))
        Return l_Table
    End Function

    ''' <summary>A column of a view or reader, joined with commas, optionally sorted.</summary>
    Private Shared Function Ids(ByVal p_Rows As Object, Optional ByVal p_Column As String = "Data_NId", Optional ByVal p_Sorted As Boolean = False) As String
        Dim l_Values As New List(Of String)
        For Each l_Row As DataRow In Rows(p_Rows).Rows
            l_Values.Add(l_Row(p_Column).ToString())
        Next
        ' The ordinal sort puts "11" before "3", which is why sorted expectations read
        ' "11,3,4,6,8,9" and not in numeric order.
        If p_Sorted Then l_Values.Sort(StringComparer.Ordinal)
        Return String.Join(",", l_Values)
    End Function

#Region "Job 7: the data view"

    <Fact>
    Public Sub Job07_DataView_GivesTheRequestedPageWithSubgroupDimensions()
        SeedData()
        ' With pages of five over the twelve AllIds rows, page 2 is positions 6 to 10:
        ' 9,12,2,5,10.
        Dim l_Selection As UserSelections = Sel(5, 5)
        l_Selection.PageNumber = 2
        OnBoth(l_Selection, Sub(l_Query, l_Web)
            Dim l_View As DataView = l_Query.AvailableDataView_Fast(False)
            Assert.Equal("9,12,2,5,10", Ids(l_View))
            ' Twelve records in pages of five gives 3 pages, since two rows are left over for a
            ' third.
            Assert.Equal({12, 3}, {CInt(l_Query.Records), CInt(l_Query.Pages)})
            Assert.True(CBool(l_Query.PagingRequired))
            ' Row 9 has IUS 4, subgroup value 3, whose Age/Sex/Location/Others NIds are 2, 4, 6
            ' and 8. The view resolves them to subgroup names.
            Assert.Equal("0-14 yr|Female|Urban|Poorest", String.Join("|", l_View(0)("Subgroup_Age"), l_View(0)("Subgroup_Sex"), l_View(0)("Subgroup_Location"), l_View(0)("Subgroup_Others")))
            ' The third view method is chosen by class, because only QueryBase_Web has
            ' AvailableDataView_Web.
            Assert.Equal("9,12,2,5,10", Ids(If(l_Web, l_Query.AvailableDataView_Web(False), l_Query.AvailableDataView(False))))
        End Sub)
    End Sub

    <Theory>
    <InlineData(False, 3, 5, 5, False, "1,7", 3, True)>
    <InlineData(False, 9, 5, 5, False, "1,7", 3, True)>
    <InlineData(False, -99, 5, 5, False, "1,7", 3, True)>
    <InlineData(False, 1, 100, 20, False, AllIds, 1, False)>
    <InlineData(False, 2, 5, 5, True, AllIds, 1, True)>
    <InlineData(True, 3, 5, 5, False, "1,7", 3, True)>
    <InlineData(True, 9, 5, 5, False, "1,7", 3, True)>
    <InlineData(True, -99, 5, 5, False, "1,7", 3, True)>
    <InlineData(True, 1, 100, 20, False, AllIds, 1, False)>
    <InlineData(True, 2, 5, 5, True, AllIds, 1, True)>
    Public Sub DataView_PageBounds(ByVal p_Web As Boolean, ByVal p_Page As Integer, ByVal p_PageSize As Integer, ByVal p_PageAfter As Integer, ByVal p_Suppress As Boolean,
                                   ByVal p_Ids As String, ByVal p_Pages As Integer, ByVal p_PagingRequired As Boolean)
        ' Pages 3, 9 and -99 all land on the last page of three ("1,7"). PageAfter 20 above the
        ' twelve rows means one page and no paging. Suppression returns every row with one page,
        ' yet PagingRequired stays True.
        SeedData()
        ' The page is turned on the open query, as the constructor makes a page below 1 the first
        Dim l_Selection As UserSelections = Sel(p_PageSize, p_PageAfter)
        Using l_Open As IDisposable = Open(p_Web, l_Selection)
            Dim l_Query As Object = l_Open
            l_Selection.PageNumber = p_Page
            l_Query.UserSelections = l_Selection
            ' Data_GetDataView_Fast reads PageNumber from the reassigned UserSelections, not from
            ' the one given when the query was opened.
            Assert.Equal(p_Ids, Ids(l_Query.Data_GetDataView_Fast(p_Suppress)))
            Assert.Equal({12, p_Pages}, {CInt(l_Query.Records), CInt(l_Query.Pages)})
            Assert.Equal(p_PagingRequired, CBool(l_Query.PagingRequired))
        End Using
    End Sub

    ''' <summary>
    ''' Data_Value sorts numerically: 6100, 6000, 1200, 61 and so on down to 8.5, with rows 6 and 11
    ''' dropped as non-numeric. The Area_Name sort orders India, Nepal, World inside each period,
    ''' e.g. 11,3,8 for 2003.
    ''' </summary>
    <Theory>
    <InlineData(False, "Data_Value DESC", True, "", "8,7,9,4,3,12,2,1,5,10")>
    <InlineData(True, "Data_Value DESC", True, "", "8,7,9,4,3,12,2,1,5,10")>
    <InlineData(False, "TimePeriod DESC,Data_NId", False, "D.Data_Value > 1000", "8,9,7")>
    <InlineData(True, "TimePeriod DESC,Data_NId", False, "D.Data_Value > 1000", "8,9,7")>
    <InlineData(False, "TimePeriod DESC, Area_Name, Data_NId", False, "", "11,3,8,4,6,9,12,10,2,5,1,7")>
    <InlineData(True, "TimePeriod DESC, Area_Name, Data_NId", False, "", "11,3,8,4,6,9,12,10,2,5,1,7")>
    Public Sub DataView_SortsFiltersAndKeepsNumericValues(ByVal p_Web As Boolean, ByVal p_Sort As String, ByVal p_NumericOnly As Boolean, ByVal p_Filter As String, ByVal p_Ids As String)
        SeedData()
        Dim l_Selection As UserSelections = Sel()
        l_Selection.Sort = p_Sort
        ' Filters is an SQL condition on the data table alias D. Rows 7, 8 and 9 exceed 1000 and
        ' come back in period order: 2003, 2002, 2000.
        l_Selection.Filters = p_Filter
        Using l_Open As IDisposable = Open(p_Web, l_Selection)
            Dim l_Query As Object = l_Open
            ' The numeric-only switch is set on the open query, after the selection, and still
            ' applies to the next view call.
            l_Query.IncludeNumericDataOnly = p_NumericOnly
            Assert.Equal(p_Ids, Ids(l_Query.Data_GetDataView_Fast()))
            If p_Web Then Assert.Equal(p_Ids, Ids(l_Query.Data_GetDataView_Web()))
        End Using
    End Sub

    ' A call with paging suppressed counts the rows and leaves the page asked for to the next call
    <Fact>
    Public Sub DataViewWeb_SuppressedCallCountsAndKeepsThePage()
        SeedData()
        Dim l_Selection As UserSelections = Sel(5, 5)
        l_Selection.PageNumber = 2
        Using l_Query As New QueryBase_Web(l_Selection)
            ' The suppressed call returns all rows and sets Records to 12. The next unsuppressed
            ' call still gives page 2 of five.
            Assert.Equal(AllIds, Ids(l_Query.Data_GetDataView_Web(True)))
            Assert.Equal(12, l_Query.Records)
            Assert.Equal("9,12,2,5,10", Ids(l_Query.Data_GetDataView_Web(False)))
        End Using
    End Sub

    ' A suppressed call on a selection without data also leaves the page asked for
    <Fact>
    Public Sub DataViewWeb_SuppressedCallWithoutDataKeepsThePage()
        SeedData()
        Dim l_Selection As UserSelections = Sel(5, 5)
        l_Selection.PageNumber = 2
        ' Indicator 9 has no data, so the suppressed call finds nothing. Restoring indicators
        ' 1,2,3 shows that the empty result did not reset PageNumber.
        l_Selection.Indicators = "9"
        Using l_Query As New QueryBase_Web(l_Selection)
            Assert.Empty(Ids(l_Query.Data_GetDataView_Web(True)))
            Dim l_Next As UserSelections = l_Query.UserSelections
            l_Next.Indicators = "1,2,3"
            l_Query.UserSelections = l_Next
            Assert.Equal("9,12,2,5,10", Ids(l_Query.Data_GetDataView_Web(False)))
        End Using
    End Sub

    <Fact>
    Public Sub DataView_CountsAndDataNIds()
        SeedData()
        Using l_Query As New QueryBase_Web(Sel(5, 5))
            ' Without an argument the count is the rows on the current page, five. With True it is
            ' the whole selection, twelve.
            Assert.Equal(5, l_Query.Data_GetDataViewCount())
            Assert.Equal(12, l_Query.Data_GetDataViewCount(True))
            ' Data_GetDataNID_Fast ignores paging and returns every Data_NId in the selection's
            ' sort.
            Assert.Equal(AllIds, Ids(l_Query.Data_GetDataNID_Fast()))
        End Using
        Using l_Query As New QueryBase(Sel(5, 5))
            Assert.Equal(AllIds, Ids(l_Query.Data_GetDataNID_Fast()))
        End Using
    End Sub

#End Region

#Region "Job 8: most recent data"

    <Fact>
    Public Sub Job08_MostRecent_TakesTheNewestPeriodPerIUSAndArea()
        SeedData()
        Dim l_Selection As UserSelections = Sel()
        ' With the MRD filter type, each IUS and area pair keeps only its newest period. For IUS 1
        ' in Nepal, rows 1, 2, 12 and 3 span 2000 to 2003, so row 3 alone remains.
        l_Selection.FilterType = CurrentFilterType.MRD
        Using l_Query As New QueryBase(l_Selection)
            ' The six survivors in the selection's sort: 2003 gives 3, 8, 11 and 2002 gives 4, 6,
            ' 9.
            Assert.Equal("3,8,11,4,6,9", Ids(l_Query.AvailableDataView(False)))
            ' The recommended-source query and the MRD SQL give the same six rows in their own
            ' order, so they are compared sorted.
            Assert.Equal("11,3,4,6,8,9", Ids(l_Query.Data_GetMostRecentWithRecommendedSource(False, False, "SR"), "Data_NId", True))
        End Using
        Using l_Query As New QueryBase_Web(l_Selection)
            Assert.Equal("3,8,11,4,6,9", Ids(l_Query.AvailableDataView_Fast(False)))
            Assert.Equal("3,8,11,4,6,9", Ids(l_Query.AvailableDataView_Web(False)))
            ' MDG_MRDQuery returns SQL text, which a separate DI5_DB connection runs with the
            ' test's server settings.
            Using l_Db As New DI5_DB.DataBase(DI5_DB.DBServerType.MY_SQL, Name, Password, Host, User)
                Assert.Equal("11,3,4,6,8,9", Ids(l_Db.ExtractDataView(l_Query.MDG_MRDQuery(l_Selection)), "Data_NId", True))
            End Using
        End Using
    End Sub

    ' A selection without a sort, or with a comma after the last indicator, gives the same rows
    <Theory>
    <InlineData(False, Nothing, "1,2,3")>
    <InlineData(True, Nothing, "1,2,3")>
    <InlineData(False, "TimePeriod DESC,Data_NId", "1,2,3,")>
    <InlineData(True, "TimePeriod DESC,Data_NId", "1,2,3,")>
    Public Sub MostRecent_TakesASelectionWithoutSortOrWithATrailingComma(ByVal p_Web As Boolean, ByVal p_Sort As String, ByVal p_Indicators As String)
        ' Both a missing sort and a trailing comma in Indicators must still give the six most
        ' recent rows.
        SeedData()
        Dim l_Selection As UserSelections = Sel()
        l_Selection.Sort = p_Sort
        l_Selection.Indicators = p_Indicators
        Using l_Open As IDisposable = Open(p_Web, l_Selection)
            Dim l_Query As Object = l_Open
            Assert.Equal("11,3,4,6,8,9", Ids(l_Query.Data_GetMostRecent(), "Data_NId", True))
        End Using
    End Sub

    ''' <summary>
    ''' Without period 4, IUS 1 in Nepal falls back to row 12 from 2002, IUS 3 to row 7 and IUS 5 to
    ''' row 10. Numeric-only skips row 6 ('NA') for row 5 and row 11 ('&lt;1') for row 10.
    ''' </summary>
    <Theory>
    <InlineData(False, "1,2,3", False, "10,12,4,6,7,9")>
    <InlineData(False, "1,2,3,4", True, "10,3,4,5,8,9")>
    <InlineData(True, "1,2,3", False, "10,12,4,6,7,9")>
    <InlineData(True, "1,2,3,4", True, "10,3,4,5,8,9")>
    Public Sub MostRecent_ChoosesAmongSelectedPeriodsAndNumericValues(ByVal p_Web As Boolean, ByVal p_Time As String, ByVal p_NumericOnly As Boolean, ByVal p_Ids As String)
        SeedData()
        Dim l_Selection As UserSelections = Sel()
        l_Selection.Time = p_Time
        Using l_Open As IDisposable = Open(p_Web, l_Selection)
            Dim l_Query As Object = l_Open
            l_Query.IncludeNumericDataOnly = p_NumericOnly
            Assert.Equal(p_Ids, Ids(l_Query.Data_GetMostRecent(), "Data_NId", True))
            ' Data_GetMostRecent_Web exists only on QueryBase_Web.
            If p_Web Then Assert.Equal(p_Ids, Ids(l_Query.Data_GetMostRecent_Web(), "Data_NId", True))
        End Using
    End Sub

    <Fact>
    Public Sub MostRecent_PagesPastPageAfter()
        SeedData()
        ' Pages of four with paging above four rows. The six most recent rows make two pages, and
        ' page 2 holds the last two.
        Dim l_Selection As UserSelections = Sel(4, 4)
        l_Selection.PageNumber = 2
        OnBoth(l_Selection, Sub(l_Query, l_Web)
            ' The page is cut from the most recent rows in the selection's sort
            Assert.Equal("6,9", Ids(l_Query.Data_GetMostRecent()))
            If l_Web Then Assert.Equal("6,9", Ids(l_Query.Data_GetMostRecent_Web()))
            ' After a most-recent call, Records and Pages count the six reduced rows, not the
            ' twelve in the view.
            Assert.Equal({6, 2}, {CInt(l_Query.Records), CInt(l_Query.Pages)})
        End Sub)
    End Sub

#End Region

#Region "Job 9: editing the view"

    <Fact>
    Public Sub Job09_EditView_FiltersSortsDeletesAndRestores()
        SeedData()
        Using l_Query As New QueryBase(Sel())
            ' Each edit works on the result of the one before: the filter leaves 8, 9, 7, and the
            ' sort then orders them by value.
            Assert.Equal("8,9,7", Ids(l_Query.Data_GetFilteredRecords("D.Data_Value > 1000")))
            Assert.Equal("8,7,9", Ids(l_Query.Data_GetSortColumns("Data_Value DESC")))
            ' Type 0 deletes by Data_NId. Undelete then brings row 7 back into its sorted place.
            Assert.Equal("8,9", Ids(l_Query.Data_GetDeleteRecords("7", 0)))
            Assert.Equal("8,7,9", Ids(l_Query.Data_GetUndeleteRecords()))
            ' Type 1 takes quoted IUS_Source keys. '3_11' matches row 8 only.
            l_Query.Data_GetDeleteRecords("'3_11'", 1)
            ' Restore gives back all twelve rows, whatever was filtered or deleted before.
            Assert.Equal(12, l_Query.Data_GetRestoreData().Count)
        End Using
    End Sub

    <Fact>
    Public Sub DeleteRecords_KeepsEachDataNIdApart()
        SeedData()
        Using l_Query As New QueryBase(Sel())
            ' Deleting 12 again together with 1 and 2 keeps a single 12 at the front of
            ' NormalDeleted. 12 is not confused with 1 or 2.
            l_Query.Data_GetDeleteRecords("12", 0)
            Dim l_View As DataView = l_Query.Data_GetDeleteRecords("1,2,12", 0)
            Assert.Equal("12,1,2", l_Query.UserSelections.NormalDeleted)
            ' Only 12, 1 and 2 leave AllIds.
            Assert.Equal("3,8,11,4,6,9,5,10,7", Ids(l_View))
        End Using
    End Sub

    ''' <summary>
    ''' Types 1, 2 and 3 delete by source, unit and subgroup. Without the FilterBy flags the keys
    ''' are pairs: IUS_Source, Indicator_Unit and Indicator_SubgroupVal, quoted. With them, bare
    ''' NIds are used. Source 11 removes rows 3 and 8, unit 2 removes rows 7 to 9, and subgroup
    ''' values 2 and 3 remove rows 5, 6 and 9.
    ''' </summary>
    <Theory>
    <InlineData(1, False, "'1_11','3_11'", "11,4,6,9,12,2,5,10,1,7", "IUSS", "1_10,2_10,3_10,4_10,5_10")>
    <InlineData(1, True, "11", "11,4,6,9,12,2,5,10,1,7", "Source_NId", "10")>
    <InlineData(2, False, "'2_2'", "3,11,4,6,12,2,5,10,1", "IU", "1_1,3_1")>
    <InlineData(2, True, "2", "3,11,4,6,12,2,5,10,1", "Unit_NId", "1")>
    <InlineData(3, False, "'1_2'", "3,8,11,4,9,12,2,10,1,7", "ISG", "1_1,2_1,2_3,3_1")>
    <InlineData(3, True, "2,3", "3,8,11,4,12,2,10,1,7", "Subgroup_Val_NId", "1")>
    Public Sub DeleteTypes_RemoveRowsAndLeaveTheRestSelected(ByVal p_Type As Integer, ByVal p_FilterBy As Boolean, ByVal p_Deleted As String, ByVal p_Ids As String, ByVal p_Key As String, ByVal p_Keys As String)
        SeedData()
        Dim l_Selection As UserSelections = Sel()
        l_Selection.FilterBySource = p_FilterBy
        l_Selection.FilterByUnit = p_FilterBy
        l_Selection.FilterBySubgroup = p_FilterBy
        Using l_Query As New QueryBase(l_Selection)
            Assert.Equal(p_Ids, Ids(l_Query.Data_GetDeleteRecords(p_Deleted, p_Type)))
            ' Data_GetSelected lists the keys still present after the deletion. Both variants must
            ' match, compared sorted.
            Assert.Equal(p_Keys, Ids(l_Query.Data_GetSelected(p_Type), p_Key, True))
            Assert.Equal(p_Keys, Ids(l_Query.Data_GetSelected_Fast(p_Type), p_Key, True))
        End Using
    End Sub

    <Fact>
    Public Sub ChangeFilter_ListsTheDeletedSourcesRows()
        SeedData()
        Dim l_Selection As UserSelections = Selection()
        ' Rows 3 (IUS 1) and 8 (IUS 3) are the only source-11 rows, so their indicators are
        ' Literacy rate and Population.
        l_Selection.SourceDeleted = "11"
        OnBoth(l_Selection, Sub(l_Query, l_Web)
            Assert.Equal("Literacy rate,Population", Ids(l_Query.Data_ChangeFilter(1), "Indicator_Name", True))
        End Sub)
        l_Selection.SourceDeleted = ""
        Using l_Query As New QueryBase(l_Selection)
            ' With no deleted sources, Data_ChangeFilter returns Nothing rather than an empty
            ' view.
            Assert.Null(l_Query.Data_ChangeFilter(1))
        End Using
    End Sub

    ''' <summary>
    ''' Each count matches the seeded data. There are seven distinct IUS-source pairs and two
    ''' sources. There are two units and five indicator-subgroup pairs. There are three indicators.
    ''' </summary>
    <Theory>
    <InlineData(1, False, 7)>
    <InlineData(1, True, 2)>
    <InlineData(2, True, 2)>
    <InlineData(3, False, 5)>
    <InlineData(4, False, 3)>
    Public Sub UniqueList_ListsSourcesUnitsSubgroupsAndIndicators(ByVal p_Type As Integer, ByVal p_FilterBy As Boolean, ByVal p_Count As Integer)
        SeedData()
        Dim l_Selection As UserSelections = Sel()
        l_Selection.FilterBySource = p_FilterBy
        l_Selection.FilterByUnit = p_FilterBy
        OnBoth(l_Selection, Sub(l_Query, l_Web)
            Assert.Equal(p_Count, Rows(l_Query.Data_GetUniqueList(p_Type)).Rows.Count)
        End Sub)
    End Sub

#End Region

#Region "Job 10: statistics"

    ''' <summary>
    ''' Literacy Total is IUS 1: 45.5, 48, 52, 61 and 50 make a count of 5 and an average of 256.5/5
    ''' = 51.3. Under MRD only rows 3 (52) and 4 (61) remain, averaging 56.5. IUS 2 and IUS 5 keep
    ''' only non-numeric rows and vanish, leaving three rows.
    ''' </summary>
    <Theory>
    <InlineData(False, False, 5, "5|45.5|61|51.3")>
    <InlineData(True, False, 5, "5|45.5|61|51.3")>
    <InlineData(False, True, 3, "2|52|61|56.5")>
    <InlineData(True, True, 3, "2|52|61|56.5")>
    Public Sub Job10_Statistics_OfNumericValuesPerIUS(ByVal p_Web As Boolean, ByVal p_MRD As Boolean, ByVal p_Rows As Integer, ByVal p_Literacy As String)
        SeedData()
        Dim l_Selection As UserSelections = Sel()
        If p_MRD Then l_Selection.FilterType = CurrentFilterType.MRD
        Dim l_Table As DataTable
        Using l_Open As IDisposable = Open(p_Web, l_Selection)
            Dim l_Query As Object = l_Open
            ' The table is filled inside the Using block, because a reader from QueryBase_Web
            ' cannot be read after disposal.
            l_Table = Rows(l_Query.Data_GetStatistics())
        End Using
        Assert.Equal(p_Rows, l_Table.Rows.Count)
        ' The Select filter must match exactly one row per IUS; the test takes the first match.
        Dim l_Row As DataRow = l_Table.Select("Indicator_Name='Literacy rate' AND Subgroup_Val='Total'")(0)
        Assert.Equal(p_Literacy, String.Join("|", l_Row("DV_COUNTS"), l_Row("MINIMUM"), l_Row("MAXIMUM"), l_Row("AVERAGE")))
    End Sub

    ' A selection without data gives statistics without rows, in the whole view and the most recent
    <Theory>
    <InlineData(False, False)>
    <InlineData(False, True)>
    <InlineData(True, False)>
    <InlineData(True, True)>
    Public Sub Statistics_OfASelectionWithoutDataHaveNoRows(ByVal p_Web As Boolean, ByVal p_MRD As Boolean)
        SeedData()
        Dim l_Selection As UserSelections = Sel()
        ' No seeded data has indicator 9, so both the full-view and the MRD statistics have no
        ' rows.
        l_Selection.Indicators = "9"
        If p_MRD Then l_Selection.FilterType = CurrentFilterType.MRD
        Using l_Open As IDisposable = Open(p_Web, l_Selection)
            Dim l_Query As Object = l_Open
            Assert.Equal(0, Rows(l_Query.Data_GetStatistics()).Rows.Count)
        End Using
    End Sub

#End Region

#Region "Job 11: display-table columns"

    <Fact>
    Public Sub Job11_TableColumns_NameTheSubgroupDimensions()
        SeedData()
        Dim l_Columns() As String = {"Indicator", "Age", "Sex", "Location", "Others"}
        OnBoth(Sel(), Sub(l_Query, l_Web)
            Dim l_View As DataView = l_Query.Table_GetColumns(l_Columns)
            ' Only subgroup value 3 has age NId 2, so the filter leaves the IUS 4 Population row
            ' with its dimension names. The Others dimension is checked by GId.
            l_View.RowFilter = "Subgroup_Val_Age=2"
            Assert.Equal("Population|0-14 yr|Female|Urban|POOR", String.Join("|", l_View(0)("Indicator_Name"), l_View(0)("Subgroup_Age"), l_View(0)("Subgroup_Sex"), l_View(0)("Subgroup_Location"), l_View(0)("Subgroup_Others_GId")))
        End Sub)
        Using l_Query As New QueryBase(Sel())
            Assert.Equal("1,2,3", Ids(l_Query.Table_GetColumnsList("Indicator"), "ColumnField_ID", True))
            ' List type 6 gives the distinct age subgroup names in use.
            Assert.Equal("0-14 yr,All ages", Ids(l_Query.Table_GetUniqueList(6), "Name", True))
            ' GetpValueFrDataV returns one entry per data row.
            Assert.Equal(12, l_Query.GetpValueFrDataV().Count)
        End Using
    End Sub

    <Theory>
    <InlineData(False, "2000,2001,2002,2003")>
    <InlineData(True, "2002,2003")>
    Public Sub TableUniqueList_FollowsTheFilterOfTheView(ByVal p_MRD As Boolean, ByVal p_Periods As String)
        SeedData()
        Dim l_Selection As UserSelections = Sel()
        If p_MRD Then l_Selection.FilterType = CurrentFilterType.MRD
        Using l_Query As New QueryBase(l_Selection)
            ' Under MRD the surviving rows lie only in 2002 and 2003, so list type 1 narrows the
            ' periods to those two.
            Assert.Equal(p_Periods, Ids(l_Query.Table_GetUniqueList(1), "Name", True))
        End Using
    End Sub

#End Region

End Class
