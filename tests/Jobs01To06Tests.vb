' Jobs 1 to 6 (session, indicators, look-ups, classifications, time periods, areas) on both
' classes, each test on the rows that Seed writes.
Public Class Jobs01To06Tests

    ''' <summary>
    ''' Indicators 1 Literacy rate (IUS 1 Total, 2 Female), 2 Population (IUS 3), 3 Unused (IUS 4,
    ''' no data), 4 Mortality (IUS 5); sectors Education > Primary > Reading (IUS 1, 2) and
    ''' Health (IUS 3, 5), a goal with a target, a theme, sources under UN; periods 2000, 2001,
    ''' 2002, 2005; areas World > Asia > Nepal, India and World > Africa > Kenya on three levels.
    ''' </summary>
    Private Shared Sub Seed()
        ' Clear runs before the inserts, which use fixed NIds; the asserts below name these NIds
        ' and rows directly, so changing a row here changes expected strings throughout the file.
        Clear()
        ' UT is the prefix of the default database and en the code of the default language, which
        ' is why the tables carry those names. Data row 5 holds 'NA' as its Data_Value, and IUS 4
        ' (Unused) has no data rows at all.
        Exec("INSERT INTO DB_Available_Databases VALUES ('Test data','UT',1),('Other data','OT',0)",
             "INSERT INTO UT_Language (Language_Name,Language_Code,Language_Default) VALUES ('English','en',1),('French','fr',0)",
             "INSERT INTO UT_Indicator_en (Indicator_NId,Indicator_Name,Indicator_GId,Indicator_Info,Indicator_Global) VALUES (1,'Literacy rate','LIT','Reads',1),(2,'Population','POP','People',0),(3,'Unused','UNU',NULL,0),(4,'Mortality','MOR','Deaths',0)",
             "INSERT INTO UT_Unit_en (Unit_NId,Unit_Name,Unit_GId) VALUES (1,'Percent','PCT'),(2,'Number','NUM')",
             "INSERT INTO UT_Subgroup_en (Subgroup_NId,Subgroup_Name,Subgroup_GId,Subgroup_Type) VALUES (1,'Total','T',4),(2,'Female','F',2),(3,'Male','M',2)",
             "INSERT INTO UT_Subgroup_Vals_en (Subgroup_Val_NId,Subgroup_Val,Subgroup_Val_GId,Subgroup_Val_Age,Subgroup_Val_Sex,Subgroup_Val_Location,Subgroup_Val_Others) VALUES (1,'Total','T',1,1,1,1),(2,'Female','F',1,2,1,1),(3,'Male','M',1,3,1,1)",
             "INSERT INTO UT_Indicator_Unit_Subgroup (IUSNId,Indicator_NId,Unit_NId,Subgroup_Val_NId) VALUES (1,1,1,1),(2,1,1,2),(3,2,2,1),(4,3,2,1),(5,4,1,3)",
             "INSERT INTO UT_Indicator_Classifications_en (IC_NId,IC_Parent_NId,IC_GId,IC_Name,IC_Type) VALUES (1,-1,'EDU','Education','SC'),(2,1,'PRI','Primary','SC'),(3,2,'RDG','Reading','SC'),(4,-1,'HEA','Health','SC'),(5,-1,'G1','Goal 1','GL'),(6,5,'T11','Target 1.1','GL'),(7,-1,'TH1','Theme one','TH'),(10,-1,'UN','UN','SR'),(11,10,'CEN','Census 2000','SR'),(12,10,'SUR','Survey 2001','SR')",
             "INSERT INTO UT_Indicator_Classifications_IUS (IC_NId,IUSNId,RecommendedSource) VALUES (3,1,0),(3,2,0),(4,3,0),(4,5,0),(6,1,0),(11,1,1),(11,2,0),(12,3,0),(12,5,0)",
             "INSERT INTO UT_TimePeriod (TimePeriod_NId,TimePeriod) VALUES (1,'2000'),(2,'2001'),(3,'2002'),(4,'2005')",
             "INSERT INTO UT_Area_Level_en (Level_NId,Area_Level,Area_Level_Name) VALUES (1,1,'Global'),(2,2,'Region'),(3,3,'Country')",
             "INSERT INTO UT_Area_en (Area_NId,Area_Parent_NId,Area_ID,Area_Name,Area_GId,Area_Level) VALUES (1,-1,'WLD','World','WLD',1),(2,1,'ASI','Asia','ASI',2),(3,2,'NPL','Nepal','NPL',3),(4,2,'IND','India','IND',3),(5,1,'AFR','Africa','AFR',2),(6,5,'KEN','Kenya','KEN',3)",
             "INSERT INTO UT_Data (Data_NId,IUSNId,TimePeriod_NId,Area_NId,Data_Value,Source_NId) VALUES (1,1,1,3,'45.5',11),(2,1,2,3,'48',11),(3,2,2,4,'40.25',11),(4,3,1,1,'6000',12),(5,3,3,6,'NA',12),(6,5,3,4,'12',12)")
    End Sub

    ''' <summary>The column's values, from a DataView or from a reader that the Web class returns.</summary>
    Private Shared Function Values(ByVal p_Result As Object, ByVal p_Column As String) As String()
        Dim l_Values As New List(Of String)
        ' Any object that is not a DataView is cast to IDataReader, so a result of another type
        ' throws InvalidCastException.
        If TypeOf p_Result Is DataView Then
            For Each l_Row As DataRowView In CType(p_Result, DataView)
                l_Values.Add(l_Row(p_Column).ToString())
            Next
        Else
            Dim l_Reader As IDataReader = CType(p_Result, IDataReader)
            ' The reader is consumed to its end, so a result can be passed to Values only once.
            While l_Reader.Read()
                l_Values.Add(l_Reader(p_Column).ToString())
            End While
        End If
        Return l_Values.ToArray()
    End Function

    Private Shared Function Csv(ByVal p_Result As Object, ByVal p_Column As String) As String
        ' Keeps the order the query returned, so every assert that uses Csv also checks the sort
        ' order of the result.
        Return String.Join(",", Values(p_Result, p_Column))
    End Function

    Private Shared Function SortedCsv(ByVal p_Result As Object, ByVal p_Column As String) As String
        Dim l_Values() As String = Values(p_Result, p_Column)
        ' An ordinal sort takes the row order and the culture out of the comparison; Total and
        ' Female, for example, always give 'Female,Total'.
        Array.Sort(l_Values, StringComparer.Ordinal)
        Return String.Join(",", l_Values)
    End Function

    ''' <summary>The test database after Seed, with these indicators, areas and periods selected.</summary>
    Private Shared Function Seeded(ByVal p_Indicators As String, Optional ByVal p_Areas As String = "", Optional ByVal p_Time As String = "") As UserSelections
        ' Seeds first, then builds the selection; blank areas and periods are handed on to
        ' Selection as they are.
        Seed()
        Return Selection(p_Indicators, p_Areas, p_Time)
    End Function

    <Fact>
    Public Sub Job1_OpensASessionOnTheDatabaseAndListsItsNameAndLanguages()
        Seed()
        Dim l_Selection As UserSelections = Selection()
        ' Both classes must give the same name for the selection's database, the 'Test data' row
        ' written by Seed.
        Assert.Equal("Test data", QueryBase.GetDatabaseName(l_Selection))
        Assert.Equal("Test data", QueryBase_Web.GetDatabaseName(l_Selection))
        ' True keeps only the default database, so 'Other data' (flag 0) is left out.
        Assert.Equal("Test data", Csv(QueryBase_Web.GetDataBases(DBServerType.MY_SQL, Name, Password, Host, User, True), "AvlDB_Name"))
        Using l_Query As New QueryBase(l_Selection)
            ' True keeps only the default language, English (flag 1); False lists both languages.
            Assert.Equal("English", Csv(l_Query.GetLanguageName(True), "Language_Name"))
            Assert.Equal("English,French", Csv(l_Query.GetLanguageName(False), "Language_Name"))
            Assert.Equal("UT", Csv(l_Query.Import_Prefix(), "AvlDB_Prefix"))
        End Using
        ' Built outside a Using block, so that Dispose can be called by hand and its effect
        ' checked afterwards.
        Dim l_Web As New QueryBase_Web(l_Selection)
        Assert.Equal("en", Csv(l_Web.GetLanguageName(True), "Language_Code"))
        l_Web.Dispose()
        ' After Dispose the object's UserSelections is expected to hold no database name.
        Assert.Null(l_Web.UserSelections.DbName)
    End Sub

    <Fact>
    Public Sub Job2_ListsAndSearchesTheIndicatorsOfTheSelection()
        ' Indicators 1 and 2, areas Nepal (3) and India (4) and periods 2000 and 2001 match data
        ' rows 1 to 3 only. Those rows belong to IUS 1 and 2, both of Literacy rate, which is why
        ' auto select and GetDistinctIUS give what follows.
        Dim l_Selection As UserSelections = Seeded("1,2", "3,4", "1,2")
        Using l_Query As New QueryBase(l_Selection)
            Assert.Equal("Literacy rate", Csv(l_Query.Indicator_GetAutoSelect(0), "Indicator_Name"))
            ' Classification 4 is Health, which holds IUS 3 (Population) and 5 (Mortality). The
            ' two rows fill one page, so Records is 2, Pages is 1 and no paging is needed.
            Assert.Equal("Mortality,Population", Csv(l_Query.Indicator_GetAvailable(4, True, ClassificationType.Sector), "Indicator_Name"))
            Assert.Equal("2/1/False", l_Query.Records & "/" & l_Query.Pages & "/" & l_Query.PagingRequired)
            Assert.Equal("1,2", Csv(l_Query.GetDistinctIUS(), "IUSNID"))
        End Using
        Using l_Web As New QueryBase_Web(l_Selection)
            ' 'rate' occurs only in Literacy rate, and Records is expected to follow this latest
            ' search.
            Assert.Equal("Literacy rate", Csv(l_Web.Indicator_GetKeySearch("rate", True), "Indicator_Name"))
            Assert.Equal(1, l_Web.Records)
            Assert.Equal(2, l_Web.Indicator_GetSelectionsCount())
        End Using
    End Sub

    ' Five IUS in pages of two: the page asked for, -99 for the last one, and past the end
    <Theory>
    <InlineData(2, "5,3")>
    <InlineData(3, "4")>
    <InlineData(-99, "4")>
    <InlineData(9, "4")>
    Public Sub Paging_CutsTheListIntoPagesOfPageSize(ByVal p_Page As Integer, ByVal p_IUSNIds As String)
        ' The expected pages fit an order by indicator name and then subgroup: Literacy rate
        ' Female (2) and Total (1), Mortality (5), Population (3), Unused (4). Page 2 therefore
        ' holds 5 and 3, and page 3 holds 4 alone.
        Seed()
        Dim l_Selection As UserSelections = Selection()
        l_Selection.ShowIUS = True
        l_Selection.PageSize = 2
        l_Selection.PageAfter = 1
        Using l_Query As New QueryBase(l_Selection), l_Web As New QueryBase_Web(l_Selection)
            ' The page number is set only after both objects are built, so each class must read it
            ' from UserSelections when the query runs.
            Dim l_Paged As UserSelections = l_Selection
            l_Paged.PageNumber = p_Page
            l_Query.UserSelections = l_Paged
            l_Web.UserSelections = l_Paged
            Assert.Equal(p_IUSNIds, Csv(l_Query.Indicator_GetKeySearch(""), "IUSNId"))
            Assert.Equal(p_IUSNIds, Csv(l_Web.Indicator_GetKeySearch(""), "IUSNId"))
            ' Five records in pages of two make three pages (5/2 rounded up), and this holds
            ' whichever page was asked for.
            Assert.Equal("5/3/True", l_Query.Records & "/" & l_Query.Pages & "/" & l_Query.PagingRequired)
            Assert.Equal("5/3/True", l_Web.Records & "/" & l_Web.Pages & "/" & l_Web.PagingRequired)
        End Using
    End Sub

    ' A search or a classification without indicators gives no rows and no paging
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub EmptySearch_GivesNoRowsAndNoRecords(ByVal p_ShowIUS As Boolean)
        Seed()
        Dim l_Selection As UserSelections = Selection()
        l_Selection.ShowIUS = p_ShowIUS
        Using l_Query As New QueryBase(l_Selection), l_Web As New QueryBase_Web(l_Selection)
            ' 'zzz' matches no indicator name, with or without ShowIUS.
            Assert.Empty(Values(l_Query.Indicator_GetKeySearch("zzz"), "Indicator_Name"))
            Assert.Equal(0, l_Query.Records)
            Assert.Empty(Values(l_Web.Indicator_GetKeySearch("zzz"), "Indicator_Name"))
            ' With no rows the Web class still reports one page, not zero, and no paging.
            Assert.Equal("0/1/False", l_Web.Records & "/" & l_Web.Pages & "/" & l_Web.PagingRequired)
            ' No classification has NId 99, so the list is empty and Records goes back to 0.
            Assert.Empty(Values(l_Web.Indicator_GetAvailable(99, False, ClassificationType.Sector), "Indicator_Name"))
            Assert.Equal(0, l_Web.Records)
        End Using
    End Sub

    ' With ShowIUS the Indicators list holds IUS NIds (1 = Literacy rate, Total), else indicator NIds
    <Theory>
    <InlineData(False, "Female,Total", "1,2")>
    <InlineData(True, "Total", "1")>
    Public Sub ShowIUS_ReadsTheIndicatorListAsIUSOrIndicators(ByVal p_ShowIUS As Boolean, ByVal p_Subgroups As String, ByVal p_IUSNIds As String)
        Dim l_Selection As UserSelections = Seeded("1")
        ' Without ShowIUS, '1' means indicator 1, whose IUS 1 and 2 carry Total and Female; with
        ' ShowIUS it means IUS 1 only, which carries Total.
        l_Selection.ShowIUS = p_ShowIUS
        Using l_Query As New QueryBase(l_Selection), l_Web As New QueryBase_Web(l_Selection)
            Assert.Equal(p_Subgroups, SortedCsv(l_Query.Indicator_Subgroup_Selected(), "Subgroup_Val"))
            Assert.Equal(p_Subgroups, SortedCsv(l_Web.Indicator_Subgroup_Selected(), "Subgroup_Val"))
            Assert.Equal(p_IUSNIds, SortedCsv(l_Query.GetDistinctIUS(), "IUSNID"))
        End Using
    End Sub

    ' Deleted indicator_subgroup keys, with the subgroup filter off, are read as quoted keys,
    ' given bare or quoted
    <Fact>
    Public Sub DeletedSubgroupKeys_AreQuotedWithTheSubgroupFilterOff()
        Dim l_Selection As UserSelections = Seeded("1")
        l_Selection.FilterBySubgroup = False
        ' l_Quoted is built while the key is quoted and l_Bare after it is set bare, and both must
        ' list the same subgroups.
        l_Selection.SubgroupDeleted = "'1_2'"
        Using l_Quoted As New QueryBase_Web(l_Selection)
            l_Selection.SubgroupDeleted = "1_2"
            Using l_Bare As New QueryBase_Web(l_Selection)
                Assert.Equal(SortedCsv(l_Quoted.Indicator_Subgroup_Selected(), "Subgroup_Val"), SortedCsv(l_Bare.Indicator_Subgroup_Selected(), "Subgroup_Val"))
            End Using
        End Using
    End Sub

    ' Each classification type selects the classifications of its own code
    <Theory>
    <InlineData(ClassificationType.Sector, "SC")>
    <InlineData(ClassificationType.Goal, "GL")>
    <InlineData(ClassificationType.CF, "CF")>
    <InlineData(ClassificationType.Theme, "TH")>
    <InlineData(ClassificationType.Source, "SR")>
    <InlineData(ClassificationType.Institution, "IT")>
    <InlineData(ClassificationType.Convention, "CN")>
    Public Sub ClassificationType_SelectsItsOwnCode(ByVal p_Type As ClassificationType, ByVal p_Code As String)
        Seed()
        ' Every classification is replaced by seven roots, one for each type code and named after
        ' it, each linked to IUS 1 alone. Every call below must therefore return the single row of
        ' the type asked for, and Literacy rate as the only indicator.
        Exec("DELETE FROM UT_Indicator_Classifications_en",
             "DELETE FROM UT_Indicator_Classifications_IUS",
             "INSERT INTO UT_Indicator_Classifications_en (IC_NId,IC_Parent_NId,IC_Name,IC_Type) VALUES (1,-1,'SC','SC'),(2,-1,'GL','GL'),(3,-1,'CF','CF'),(4,-1,'TH','TH'),(5,-1,'SR','SR'),(6,-1,'IT','IT'),(7,-1,'CN','CN')",
             "INSERT INTO UT_Indicator_Classifications_IUS (IC_NId,IUSNId) SELECT IC_NId, 1 FROM UT_Indicator_Classifications_en")
        Using l_Query As New QueryBase(Selection()), l_Web As New QueryBase_Web(Selection())
            ' -1 is the parent NId that the seeded roots carry.
            Assert.Equal(p_Code, Csv(l_Query.Indicator_GetTreeNodes(p_Type, -1), "IC_Name"))
            Assert.Equal(p_Code, Csv(l_Web.Indicator_GetTreeNodes(p_Type, -1), "IC_Name"))
            Assert.Equal(1, l_Web.Indicator_GetTreeNodesCount(p_Type, -1))
            Assert.Equal(p_Code, Csv(l_Query.Indicator_GetTreeView(p_Type), "LABEL"))
            Assert.Equal(p_Code, Csv(l_Query.IC_GetDistinct(p_Type), "IC_Name"))
            Assert.Equal(p_Code, Csv(l_Query.IC_Selected(p_Type), "IC_Name"))
            Assert.Equal(p_Code, Csv(l_Web.IC_Selected(p_Type), "IC_Name"))
            ' Table_GetHierarchy takes the type as its name in text, such as 'Sector', where the
            ' other calls take the enum value.
            Assert.Equal(p_Code, Csv(l_Query.Table_GetHierarchy(p_Type.ToString(), 1), "AIC_Name"))
            Assert.Equal(p_Code, Csv(l_Web.Table_Web_GetHierarchy(p_Type, 1, ""), "Level1Name"))
            Assert.Equal(p_Code, Csv(l_Query.Classsification_GetHeirarchy(p_Type, 1, True), "IC_Name"))
            Assert.Equal("Literacy rate", Csv(l_Query.Indicator_GetAvailable(0, True, p_Type), "Indicator_Name"))
            Assert.Equal("Literacy rate", Csv(l_Web.Indicator_GetAvailable(0, True, p_Type), "Indicator_Name"))
            Assert.Equal("Literacy rate", Csv(l_Query.CAP_Indicator_GetAvailable(0, True, p_Type), "Indicator_Name"))
            Assert.Equal("Literacy rate", Csv(l_Query.Indicator_GetAutoSelectAll(p_Type), "Indicator_Name"))
        End Using
    End Sub

    <Fact>
    Public Sub Job3_LooksUpElementsAndConvertsReportKeys()
        Seed()
        Using l_Query As New QueryBase(Selection()), l_Web As New QueryBase_Web(Selection())
            ' LIT is the GId of indicator 1, so the lookup gives NId 1.
            Assert.Equal("1", Csv(l_Query.GetElementDetails("LIT", 0, 4), "Indicator_NId"))
            ' Unit NId 2 is Number in the seeded units.
            Assert.Equal("Number", Csv(l_Web.GetElementDetails("2", SearchType.NId, SelectionType.Units, False), "Unit_Name"))
            ' Subgroup vals 1 and 3 are Total and Male, expected in name order.
            Assert.Equal("Male,Total", Csv(l_Query.SG_Get("1,3"), "Subgroup_Val"))
            ' An IUS key joins the indicator, unit and subgroup GIds with '_{#}_'; LIT, PCT and F
            ' together identify IUS 2.
            Assert.Equal("2", Csv(l_Web.IUS_GetIUSNIdFromGIds("'LIT_{#}_PCT_{#}_F'"), "IUSNId"))
            ' Indicator 1's Indicator_Info, 'Reads', comes back under the column INFO.
            Assert.Equal("Reads", l_Query.Global_GetInformation(1, True)("INFO"))
            ' IUS 1 and 2, classification 11 and the sex subgroup 2 to GIds and back
            Dim l_GIds As DataView = l_Query.Report_GetGIDs("IUS{[#~#]}x{[#~#]}IC{[#~#]}subgroup_val_sex{[(#~#)]}1,2{[#~#]}{[#~#]}11{[#~#]}2")
            ' Sorting by field name and GID fixes the order, since the order of the rows as they
            ' come back is not what is tested.
            l_GIds.Sort = "Field_Name, GID"
            Assert.Equal("CEN,LIT_{#}_PCT_{#}_F,LIT_{#}_PCT_{#}_T,F", Csv(l_GIds, "GID"))
            Assert.Equal("IC,IUS,IUS,sex", Csv(l_GIds, "Field_Name"))
            ' The reverse call: GIds are quoted and those of one field are parted by {[#]}. CEN
            ' gives 11, the two keys give IUS 1 and 2, and F gives sex 2.
            Dim l_NIds As DataView = l_Query.Report_GetNIDs("IUS{[#~#]}x{[#~#]}IC{[#~#]}subgroup_val_sex{[(#~#)]}'LIT_{#}_PCT_{#}_T'{[#]}'LIT_{#}_PCT_{#}_F'{[#~#]}{[#~#]}'CEN'{[#~#]}'F'")
            l_NIds.Sort = "Field_Name, NID"
            Assert.Equal("11,1,2,2", Csv(l_NIds, "NID"))
            Assert.Equal("3", Csv(l_Query.MDG_GetGIdsAgainstIUSNID("3"), "IUSNId"))
            ' The quoted GIds LIT, PCT and F of indicator, unit and subgroup resolve to IUS 2.
            Assert.Equal("2", Csv(l_Query.MDG_Get_IUS_GIds("'LIT'", "'PCT'", "'F'"), "IUSNId"))
            ' LIT is expected twice, matching the two IUS of indicator 1.
            Assert.Equal("LIT,LIT", Csv(l_Web.MDG_IndicatorGid("LIT"), "Indicator_GId"))
        End Using
    End Sub

    ' Indicators by GId and IUS by GId key land in one NID column, whichever list is given
    <Theory>
    <InlineData("'LIT'", "'POP_{#}_NUM_{#}_T'", "1,3", "Indicator,IUS")>
    <InlineData("", "'POP_{#}_NUM_{#}_T'", "3", "IUS")>
    <InlineData("'LIT'", "", "1", "Indicator")>
    Public Sub ReportGetIndicators_ReturnsTheRowsOfBothLists(ByVal p_IndGIds As String, ByVal p_IUSGIds As String, ByVal p_NIds As String, ByVal p_Fields As String)
        Seed()
        Using l_Query As New QueryBase(Selection())
            ' 'LIT' resolves to indicator 1 and POP_{#}_NUM_{#}_T to IUS 3, and each row names its
            ' list in Field_Name. An empty list simply adds no rows.
            Dim l_Result As DataView = l_Query.Report_GetIndicators(p_IndGIds, p_IUSGIds)
            Assert.Equal(p_NIds, Csv(l_Result, "NID"))
            Assert.Equal(p_Fields, Csv(l_Result, "Field_Name"))
            ' The same three columns come back whichever lists are given, so rows from both lists
            ' share one table.
            Assert.Equal(3, l_Result.Table.Columns.Count)
        End Using
    End Sub

    <Fact>
    Public Sub Job4_BuildsTheClassificationTreesAndHierarchies()
        Seed()
        Using l_Query As New QueryBase(Selection()), l_Web As New QueryBase_Web(Selection())
            Dim l_Tree As DataView = l_Query.Indicator_GetTreeView(ClassificationType.Sector)
            ' Each label joins the names from the root down with {[~-~]}, and Health, having no
            ' children, stands alone.
            Assert.Equal("Education,Education{[~-~]}Primary,Education{[~-~]}Primary{[~-~]}Reading,Health", Csv(l_Tree, "LABEL"))
            ' Reading sits two levels below its root Education, and TreeLevels comes out as 2.
            Assert.Equal(2, l_Query.TreeLevels)
            ' Primary is the only child of Education (NId 1).
            Assert.Equal("Primary", Csv(l_Web.Indicator_GetTreeNodes(ClassificationType.Sector, 1), "IC_Name"))
            Assert.Equal("Reading", Csv(l_Query.Table_GetHierarchy("Sector", 3), "CIC_Name"))
            Dim l_Hierarchy As DataView = l_Web.Table_Web_GetHierarchy(ClassificationType.Sector, 2, "")
            l_Hierarchy.RowFilter = "Level2Name='Reading'"
            ' Reading is linked to IUS 1 and 2 of Literacy rate.
            Assert.Equal("1,2", Csv(l_Hierarchy, "IUSNID"))
            Assert.Equal("-1,1", SortedCsv(l_Web.Table_GetClassificationLevels(ClassificationType.Sector), "IC_Parent_Nid"))
            Assert.Equal("Reading", Csv(l_Query.GetICName("1", 2, "Sector"), "IC_Name"))
            ' Indicator 1's IUS are linked to Reading, so that is its sector.
            Assert.Equal("Reading", Csv(l_Query.GetSectorChain_Indicator(1), "IC_Name"))
        End Using
    End Sub

    ' The chain from a classification up to its root comes root first
    <Fact>
    Public Sub ClassificationHierarchy_ComesRootFirst()
        Seed()
        Using l_Query As New QueryBase(Selection()), l_Web As New QueryBase_Web(Selection())
            ' Starting from Reading (3), both classes climb through Primary to Education and must
            ' return the chain root first.
            Assert.Equal("Education,Primary,Reading", Csv(l_Query.Classsification_GetHeirarchy(ClassificationType.Sector, 3, False), "IC_Name"))
            Assert.Equal("Education,Primary,Reading", Csv(l_Web.Classsification_GetHeirarchy(ClassificationType.Sector, 3, False), "IC_Name"))
        End Using
    End Sub

    ' Without an indicator selection every used classification is listed; a type with no
    ' classifications gives an empty hierarchy
    <Theory>
    <InlineData("", "Health,Reading")>
    <InlineData("4", "Health")>
    Public Sub ClassificationLists_WorkWithOrWithoutSelection(ByVal p_Indicators As String, ByVal p_Names As String)
        Dim l_Selection As UserSelections = Seeded(p_Indicators)
        Using l_Query As New QueryBase(l_Selection), l_Web As New QueryBase_Web(l_Selection)
            ' Without a selection, Health and Reading are the sector classifications that hold
            ' IUS; indicator 4 (Mortality, IUS 5) sits under Health only.
            Assert.Equal(p_Names, SortedCsv(l_Web.IC_Selected(ClassificationType.Sector), "IC_Name"))
            ' No convention classifications are seeded, so the hierarchy is empty with or without
            ' a selection, in both classes.
            Assert.Empty(Values(l_Query.Table_Web_GetHierarchy(ClassificationType.Convention, 1, p_Indicators), "Level1Name"))
            Assert.Empty(Values(l_Web.Table_Web_GetHierarchy(ClassificationType.Convention, 1, p_Indicators), "Level1Name"))
        End Using
    End Sub

    <Fact>
    Public Sub Job5_ListsTimePeriodsAndAddsOne()
        Dim l_Selection As UserSelections = Seeded("1", "3")
        Using l_Query As New QueryBase(l_Selection), l_Web As New QueryBase_Web(l_Selection)
            ' Indicator 1 in Nepal has data for 2000 and 2001 only (rows 1 and 2), newest first.
            Assert.Equal("2001,2000", Csv(l_Query.Time_GetAutoSelect(), "TimePeriod"))
            Assert.Equal("2000,2001", Csv(l_Query.Time_GetTimePeriods(), "TimePeriod"))
            ' Every stored period from 2001 to 2005 is listed, newest first, including 2002, which
            ' has no Nepal data.
            Assert.Equal("2005,2002,2001", Csv(l_Web.GetTimeList("2001", "2005"), "TimePeriod"))
            ' The quoted periods 2000 and 2002 map to NIds 1 and 3.
            Assert.Equal("1,3", Csv(l_Query.DPP_GetTimeNids("'2000','2002'"), "TimePeriod_Nid"))
            Assert.Equal(2, l_Web.Time_GetSelectionsCount("2,4"))
            Assert.Equal("2002,2001", Csv(l_Query.GetTimePeriodRange("2001", "2002"), "TimePeriod"))
            ' 2010 is new and is expected to get NId 5, the next after the seeded 4.
            l_Query.DB_InsertUpdate_Time("2010", 0)
            Assert.Equal("5", Csv(l_Web.Time_GetByPeriod("2010"), "TimePeriod_NID"))
            ' The newly inserted 2010 is listed with 2005, newest first when no order is given.
            Assert.Equal("2010,2005", Csv(l_Query.Time_Between("2005", "2010"), "TimePeriod"))
        End Using
    End Sub

    ' Time_Between sorts ascending for ASC or blank, descending otherwise
    <Theory>
    <InlineData("DESC", "2002,2001,2000")>
    <InlineData("ASC", "2000,2001,2002")>
    <InlineData("", "2000,2001,2002")>
    <InlineData("1; DELETE FROM UT_TimePeriod", "2002,2001,2000")>
    Public Sub TimeBetween_SortsByTheOrderGiven(ByVal p_Order As String, ByVal p_Periods As String)
        Seed()
        Using l_Query As New QueryBase(Selection())
            ' Any order text other than ASC or blank gives descending order. That includes one
            ' that carries a second statement, which still returns all three periods.
            Assert.Equal(p_Periods, Csv(l_Query.Time_Between("2000", "2002", p_Order), "TimePeriod"))
        End Using
    End Sub

    <Fact>
    Public Sub Job6_ListsAreasByLevelParentAndKey()
        Dim l_Selection As UserSelections = Seeded("1", "", "1,2")
        Using l_Query As New QueryBase(l_Selection), l_Web As New QueryBase_Web(l_Selection)
            ' Under World, the countries with indicator 1 data in 2000 or 2001 are Nepal (rows 1
            ' and 2) and India (row 3); Kenya has only Population data.
            Assert.Equal("India,Nepal", Csv(l_Query.Area_GetAutoSelect(1, 1, 3), "Area_Name"))
            Assert.Equal("India,Nepal", Csv(l_Web.Area_GetAutoSelect(1, 1, 3), "Area_Name"))
            ' False gives only Country, the level of the areas with data for the selection; True
            ' gives all three levels.
            Assert.Equal("Country", Csv(l_Query.Area_GetLevels(False), "Area_Level_Name"))
            Assert.Equal("Global,Region,Country", Csv(l_Web.Area_GetLevels(True), "Area_Level_Name"))
            ' 'ia' occurs in Asia and India only.
            Assert.Equal("Asia,India", Csv(l_Web.Area_GetKeySearch("ia"), "Area_Name"))
            Assert.Equal("India", Csv(l_Query.Area_GetByAreaGId("IND"), "Area_Name"))
            ' The children of World (1) are Africa and Asia, in name order.
            Assert.Equal("Africa,Asia", Csv(l_Web.Area_GetTreeNodes(1), "Area_Name"))
            ' Level 3 holds the countries 3, 4 and 6.
            Assert.Equal("3,4,6", Csv(l_Query.Report_GetAreaNIDs(3), "Area_NId"))
            Assert.Equal("India,Kenya,Nepal", Csv(l_Query.Area_GetAvailableLevels(3), "Area_Name"))
        End Using
    End Sub

    ' The required level below the parent picks how many Area joins are made
    <Theory>
    <InlineData(-1, 0, 1, "World")>
    <InlineData(1, 1, 2, "Africa,Asia")>
    <InlineData(1, 1, 3, "India,Kenya,Nepal")>
    <InlineData(2, 2, 3, "India,Nepal")>
    Public Sub AreaAutoSelect_WalksDownToTheRequiredLevel(ByVal p_Parent As Integer, ByVal p_Current As Integer, ByVal p_Required As Integer, ByVal p_Names As String)
        Seed()
        Using l_Query As New QueryBase(Selection()), l_Web As New QueryBase_Web(Selection())
            ' With no indicators or periods chosen, every area on the required level under the
            ' parent comes back in name order. From World at level 1 to level 3 the walk crosses
            ' two levels and reaches all three countries.
            Assert.Equal(p_Names, Csv(l_Query.Area_GetAutoSelect(p_Parent, p_Current, p_Required, False), "Area_Name"))
            Assert.Equal(p_Names, Csv(l_Web.Area_GetAutoSelect(p_Parent, p_Current, p_Required, False), "Area_Name"))
            Assert.Equal(p_Names, Csv(l_Query.CAP_Area_GetAutoSelect(p_Parent, p_Current, p_Required, False), "Area_Name"))
        End Using
    End Sub

    ' A parent with an Area_Block lists the areas of the block instead of its children
    <Fact>
    Public Sub AreaBlock_ReplacesTheChildrenOfItsParent()
        Seed()
        ' Gives Africa (5) a block of Nepal and Kenya, although Nepal lies under Asia.
        Exec("UPDATE UT_Area_en SET Area_Block='3,6' WHERE Area_NId=5")
        Using l_Query As New QueryBase(Selection()), l_Web As New QueryBase_Web(Selection())
            ' Africa's list becomes its block, Kenya and Nepal, rather than Kenya alone.
            Assert.Equal("Kenya,Nepal", Csv(l_Query.Area_GetAvailable(5), "Area_Name"))
            Assert.Equal("Kenya,Nepal", Csv(l_Web.Area_GetAvailable(5), "Area_Name"))
            Assert.Equal("Kenya,Nepal", Csv(l_Query.Area_GetAutoSelect(5, 2, 3, False), "Area_Name"))
            ' Asia has no block, so its own children, India and Nepal, are listed.
            Assert.Equal("India,Nepal", Csv(l_Query.Area_GetAvailable(2), "Area_Name"))
        End Using
    End Sub

    ' NId lists are trimmed; the desktop class refuses a list with junk, the Web class drops it
    <Fact>
    Public Sub IdLists_AreTrimmedAndJunkIsRefusedOrDropped()
        Seed()
        Using l_Query As New QueryBase(Selection()), l_Web As New QueryBase_Web(Selection())
            ' Spaces around the NIds are trimmed, and the rows come in name order, Kenya before
            ' Nepal, not list order.
            Assert.Equal("Kenya,Nepal", Csv(l_Query.Area_GetSelections(" 6, 3 "), "Area_Name"))
            ' The desktop class refuses the whole list when one item is not a number.
            Assert.Throws(Of FormatException)(Function() l_Query.Area_GetSelections("3) OR (1=1"))
            ' The Web class drops the item '3) OR (1=1' whole and keeps 6, so only Kenya comes
            ' back.
            Assert.Equal("Kenya", Csv(l_Web.Area_GetSelections(" 6, 3) OR (1=1"), "Area_Name"))
            ' ' x ' is dropped, and 2 and 1 give the two indicators in name order.
            Assert.Equal("Literacy rate,Population", Csv(l_Web.Indicator_GetSelections(" 2, x ,1"), "Indicator_Name"))
            ' An empty list gives no rows rather than every period.
            Assert.Empty(Values(l_Web.Time_GetSelections(""), "TimePeriod"))
            ' A GId that holds a quote is refused with ArgumentException instead of being searched
            ' for.
            Assert.Throws(Of ArgumentException)(Function() l_Web.GetElementDetails("LIT') OR ('1", SearchType.GUID, SelectionType.Indicator, True))
        End Using
    End Sub

End Class
