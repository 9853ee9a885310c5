' Jobs 16 to 19: goal/target report data, range check, data-entry grids, assistant.
Public Class Jobs16To19Tests

    ''' <summary>
    ''' Returns the values in the view's current order, unlike the joined and sortable Column helper
    ''' in Jobs12To15Tests.
    ''' </summary>
    Private Shared Function Column(ByVal p_View As DataView, ByVal p_Name As String) As String()
        Dim l_Values As New List(Of String)
        For Each l_Row As DataRowView In p_View
            l_Values.Add(l_Row(p_Name).ToString())
        Next
        Return l_Values.ToArray()
    End Function

    Private Shared Function Column(ByVal p_Reader As Object, ByVal p_Name As String) As String()
        Dim l_Table As New DataTable
        ' The reader comes in as Object because it is the result of a late-bound or untyped call.
        ' Loading it into a DataTable lets it be read like any view.
        l_Table.Load(CType(p_Reader, IDataReader))
        Return Column(l_Table.DefaultView, p_Name)
    End Function

    <Fact>
    Public Sub Job16_GoalReportOfTheSelection()
        ' This class has no constructor, so each test seeds the database itself before querying.
        SeedJobs16To19()
        ' The two objects use different selections: areas 1,2 for QueryBase and area 2 for the web
        ' class.
        Using l_Query As New QueryBase(Selection("1,2", "1,2")), l_Web As New QueryBase_Web(Selection("1,2", "2"))
            ' The time is passed already quoted. IUS 1 is classified under 23, "Target 1.B" of
            ' "Goal 1", which is why that value's goal and target read so.
            Dim l_Data As DataView = l_Query.CAP_GetDataView("2", "1", "'2001'")
            Assert.Equal({"48"}, Column(l_Data, "Data_Value"))
            Assert.Equal("Goal 1", l_Data(0)("GOAL"))
            Assert.Equal("Target 1.B", l_Data(0)("TARGET"))
            Dim l_Goals As DataTable = l_Web.CAP_GetGoals("1,2")
            ' Targets come from the two GL classifications: IUS 3 under 22 (1.A) and IUS 1 under
            ' 23 (1.B).
            Assert.Equal({"Target 1.A", "Target 1.B"}, Column(l_Goals.DefaultView, "TARGET"))
            ' The area's ID and name come back in one string, separated by two pipes.
            Assert.Equal("NPL||Nepal", l_Web.CAP_GetAreaName(2))
            Assert.Equal({"2001", "2000", "2000"}, Column(l_Web.CAP_DataTimeBased(1, "2000", "2001"), "TimePeriod"))
            ' Values of indicators 1 and 2 in area 2 between 2000 and 2001, in the order the
            ' method returns them.
            Assert.Equal({"48", "45.5", "44"}, Column(l_Query.MAXDataValue_Between_Two_Years("1", "2", "2000", "2001"), "Data_Value"))
        End Using
    End Sub

    ' The goal view is sorted by target first: Target 1.A (Population) before Target 1.B (Literacy rate)
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub Job16_GoalViewIsSortedByTarget(ByVal p_Web As Boolean)
        SeedJobs16To19()
        Dim l_View As DataView
        If p_Web Then
            Using l_Query As New QueryBase_Web(Selection("1,2", "1,2"))
                ' The view is read after the Using has disposed the query, so the assertion also
                ' relies on the view staying readable after disposal.
                l_View = l_Query.Data_CAPGetFilteredDataView_Fast_NEW()
            End Using
        Else
            Using l_Query As New QueryBase(Selection("1,2", "1,2"))
                l_View = l_Query.Data_CAPGetFilteredDataView_Fast_NEW()
            End Using
        End If
        ' Six rows, three under each target, with every 1.A row before any 1.B row.
        Assert.Equal({"Target 1.A", "Target 1.A", "Target 1.A", "Target 1.B", "Target 1.B", "Target 1.B"}, Column(l_View, "TARGET"))
    End Sub

    ' Only the recommended source of each IUS is chosen; the data view carries each row's own flag
    <Fact>
    Public Sub Job16_RecommendedSourceIsChosen()
        SeedJobs16To19()
        Using l_Query As New QueryBase(Selection("1,2", "")), l_Web As New QueryBase_Web(Selection("1", "2"))
            Dim l_Sources As DataView = l_Query.CAP_GetRecommendSource("1,2", "1")
            ' Sorting by IUSNID fixes the order of IUS 1 and 3 for the two parallel checks below.
            l_Sources.Sort = "IUSNID"
            Assert.Equal({"1", "3"}, Column(l_Sources, "IUSNID"))
            ' IUS 3 is flagged recommended for source 11 in the seed. IUS 1's link to source 11
            ' has flag 0, so source 10 is chosen for it.
            Assert.Equal({"10", "11"}, Column(l_Sources, "Source_NId"))
            Dim l_Data As DataView = l_Web.MainQueryWithRecommendedSource(Selection("1", "2", "1"), "Source_Nid").Tables(0).DefaultView
            Assert.Equal({"10", "11"}, Column(l_Data, "Source_Nid"))
            ' Data rows of IUS 1 at area 2, time 1 come from sources 10 and 11. Only source 10's
            ' row is flagged.
            Assert.Equal({"True", "False"}, Column(l_Data, "RecommendedSource"))
            Dim l_Sorted As UserSelections = Selection("1", "2", "1")
            l_Sorted.Sort = "TimePeriod DESC, Area_Name"
            ' Adding a sort, an empty third argument and True must not change which rows come back
            ' or their order.
            Assert.Equal(Column(l_Data, "Data_NId"), Column(l_Web.MainQueryWithRecommendedSource(l_Sorted, l_Sorted.Sort, "", True).Tables(0).DefaultView, "Data_NId"))
        End Using
    End Sub

    ' Only IUS, time and area with more than one source are listed, in both classes
    <Fact>
    Public Sub Job16_MultipleSources()
        SeedJobs16To19()
        Using l_Query As New QueryBase(Selection()), l_Web As New QueryBase_Web(Selection())
            Dim l_Rows As DataView = l_Query.Data_GetIUSTimePeriodAreaWithMultipleSources()
            l_Rows.Sort = "Data_Nid"
            ' Data rows 6 and 7, added with source 11, each share IUS, time and area with an
            ' existing row, forming the pairs listed here.
            Assert.Equal({"1", "4", "6", "7"}, Column(l_Rows, "Data_Nid"))
            Assert.Equal({"True", "False", "False", "True"}, Column(l_Rows, "RecommendedSource"))
            Assert.Equal({"1", "3"}, Column(l_Web.GetIUSTimePeriodWithMultipleSources(), "IUSNID"))
            ' Narrowed by these arguments, only IUS 3 still has more than one source.
            Assert.Equal({"3"}, Column(l_Web.GetIUSTimePeriodWithMultipleSources("2", "", "2000", "1"), "IUSNID"))
        End Using
    End Sub

    ' Newest period first, so that the first row of an IUS is its latest; 2015 can be left out
    <Fact>
    Public Sub Job16_LatestPeriodFirst()
        SeedJobs16To19()
        ' Adds a 2015 value for IUS 1 in area 2 from source 10, newer than every other period.
        Exec("INSERT INTO UT_TimePeriod (TimePeriod_NId,TimePeriod) VALUES (4,'2015')",
             "INSERT INTO UT_Data (Data_NId,IUSNId,TimePeriod_NId,Area_NId,Data_Value,Source_NId) VALUES (8,1,4,2,'60',10)")
        Using l_Query As New QueryBase(Selection()), l_Web As New QueryBase_Web(Selection())
            Assert.Equal({"2015", "2001", "2000", "2000"}, Column(l_Web.Data_CAPGetLatestAsPerYear("1", "2", "", "1"), "TimePeriod"))
            ' With True, QueryBase leaves the 2015 row out, while the web class above keeps it.
            Assert.Equal({"2001", "2000", "2000"}, Column(l_Query.Data_CAPGetLatestAsPerYear("1", "2", "", "1", True), "TimePeriod"))
            Assert.Equal({"2015", "2001", "2000", "2000"}, Column(l_Query.MDG_GetLatestAsPerYear("2", "", "1"), "TimePeriod"))
        End Using
    End Sub

    ' Its SQL is Access SQL (Val, IIf, IsNull, !), which MariaDB refuses as written
    <Fact>
    Public Sub Job17_RangeCheckSendsItsAccessSql()
        SeedJobs16To19()
        Using l_Query As New QueryBase(Selection())
            ' ThrowsAny accepts any DbException subtype, so the test does not depend on the
            ' provider's own exception class.
            Dim l_Error As Exception = Assert.ThrowsAny(Of System.Data.Common.DbException)(Function() l_Query.GetValues_RangeCheck())
            Assert.Contains("![Min_Value]", l_Error.Message)
        End Using
    End Sub

    <Fact>
    Public Sub Job18_DataEntryGrids()
        SeedJobs16To19()
        Dim l_Selection As UserSelections = Selection("1", "2", "1,2")
        ' SG_Exp "1" limits the grid to subgroup expression 1.
        l_Selection.SG_Exp = "1"
        Using l_Query As New QueryBase(l_Selection)
            Dim l_Grid As DataView = l_Query.Data_GetAutoSelect_Exp()
            l_Grid.Sort = "Data_Nid"
            Assert.Equal({"1", "2", "6"}, Column(l_Grid, "Data_Nid"))
            ' Footnote -1 has the text '', so rows without a footnote show "". Row 2 shows
            ' "Provisional".
            Assert.Equal({"", "Provisional", ""}, Column(l_Grid, "Footnote"))
            ' The blank grid for the same selection has 4 rows.
            Assert.Equal(4, l_Query.Data_GetBlankDSE_Exp().Count)
        End Using
    End Sub

    ' MRD keeps only the latest period of each IUS and area
    <Fact>
    Public Sub Job18_MostRecentGrid()
        SeedJobs16To19()
        Dim l_Selection As UserSelections = Selection("1,2", "2")
        l_Selection.FilterType = CurrentFilterType.MRD
        Using l_Query As New QueryBase(l_Selection)
            Dim l_Grid As DataView = l_Query.Data_GetAutoSelect_Exp()
            l_Grid.Sort = "Data_Nid"
            ' MRD leaves one row per IUS and area, the latest one: data rows 2, 3 and 5.
            Assert.Equal({"2", "3", "5"}, Column(l_Grid, "Data_Nid"))
        End Using
    End Sub

    ' The blank grid is every IUS of the selection times every area, time period and source (SR)
    <Theory>
    <InlineData("1", "", "", 16)>
    <InlineData("1", "1", "11", 4)>
    <InlineData("1,2", "", "", 24)>
    Public Sub Job18_BlankGridIsTheCrossProduct(ByVal p_Indicators As String, ByVal p_SG As String, ByVal p_Source As String, ByVal p_Rows As Integer)
        SeedJobs16To19()
        Dim l_Selection As UserSelections = Selection(p_Indicators, "1,2", "1,2")
        l_Selection.SG_Exp = p_SG
        l_Selection.Source = p_Source
        Using l_Query As New QueryBase(l_Selection)
            Dim l_Grid As DataView = l_Query.Data_GetBlankDSE_Exp()
            ' With subgroup 1 and source 11 the product is 4 = 1 IUS × 2 areas × 2 times × 1
            ' source.
            Assert.Equal(p_Rows, l_Grid.Count)
            ' Counting distinct rows over the four key columns equals the row count, which proves
            ' the grid holds no duplicate combinations.
            Assert.Equal(p_Rows, l_Grid.ToTable(True, "IUSNId", "Area_ID", "TimePeriod", "IC_Name").Rows.Count)
        End Using
    End Sub

    ' A unit or subgroup expression or a source list left unset narrows nothing, as in Data_GetAutoSelect_Exp
    <Theory>
    <InlineData(True, False, False)>
    <InlineData(False, True, False)>
    <InlineData(False, False, True)>
    Public Sub Job18_BlankGridWithSelectionsUnset(ByVal p_NoUnit As Boolean, ByVal p_NoSubgroup As Boolean, ByVal p_NoSource As Boolean)
        SeedJobs16To19()
        Dim l_Selection As UserSelections = Selection("1", "1,2", "1,2")
        If p_NoUnit Then l_Selection.Unit_Exp = Nothing
        If p_NoSubgroup Then l_Selection.SG_Exp = Nothing
        If p_NoSource Then l_Selection.Source = Nothing
        Using l_Query As New QueryBase(l_Selection)
            ' Clearing any one of the three gives the same 16 rows as the unnarrowed "1" case of
            ' Job18_BlankGridIsTheCrossProduct.
            Assert.Equal(16, l_Query.Data_GetBlankDSE_Exp().Count)
        End Using
    End Sub

    <Fact>
    Public Sub Job19_AssistantEBookTopicsAndIcons()
        SeedJobs16To19()
        Using l_Query As New QueryBase(Selection()), l_Web As New QueryBase_Web(Selection())
            ' The count column is named literally "COUNT(*)". The seed adds one icon.
            Assert.Equal({"1"}, Column(l_Query.GetIconTblExists(), "COUNT(*)"))
            Assert.Equal(3, l_Query.GetAssistantTblExists().Count)
            Assert.Equal({"<html>e-book</html>"}, Column(l_Query.GetEBook(), "EBook"))
            ' Topic 2's Indicator_GId is NULL, which prints as "".
            Assert.Equal({"LIT", ""}, Column(l_Query.GetTopicInfo(True), "Indicator_GID"))
            Assert.Equal({"All data"}, Column(l_Query.GetALLTopics(" WHERE Topic_NId=2"), "Assistant"))
            Assert.True(l_Web.isTALMENEXAssistantAvailable())
            Assert.Equal({"Literacy rate", ""}, Column(l_Web.getDataAssistant(True), "Indicator_Name"))
            ' With False the result carries e-book rows instead of topic rows.
            Assert.Equal({"1"}, Column(l_Web.getDataAssistant(False), "EBook_NId"))
            Assert.Equal({"About literacy"}, Column(l_Web.getFilterDataAssitant("1"), "Topic_Intro"))
            Assert.Equal({"Definition", "Method"}, Column(l_Web.getAssistantType("1"), "Assistant_Type"))
            Assert.Equal({"Counted in the census"}, Column(l_Web.getSelctedDropDownAssistantType("1", "Method"), "Assistant"))
        End Using
    End Sub

    ' A database without assistant or icon tables: the checks say so instead of failing
    <Fact>
    Public Sub Job19_MissingTablesAreReported()
        SeedJobs16To19()
        Dim l_Selection As UserSelections = Selection()
        ' No tables use the "XX_" prefix, so every lookup below points at tables that do not
        ' exist.
        l_Selection.DataPrefix = "XX_"
        Using l_Query As New QueryBase(l_Selection), l_Web As New QueryBase_Web(l_Selection)
            ' The checks return Nothing or False rather than throwing when the tables are missing.
            Assert.Null(l_Query.GetIconTblExists())
            Assert.Null(l_Query.GetEBook())
            Assert.False(l_Web.isTALMENEXAssistantAvailable())
            Assert.Null(l_Web.getDataAssistant(True))
        End Using
    End Sub

End Class
