' The library opened on MariaDB as a caller opens it.
Public Class BuildTests

    <Fact>
    Public Sub QueryBase_ListsTheSelectedIndicators()
        SeedBasic()
        Dim l_Selection As UserSelections = Selection()
        ' The list names NId 2 before NId 1, yet the view must give Literacy rate first, so the
        ' rows do not follow the order of the list.
        l_Selection.Indicators = "2,1"
        Using l_Query As New QueryBase(l_Selection)
            Dim l_View As DataView = l_Query.Indicator_GetSelections()
            Assert.Equal(2, l_View.Count)
            Assert.Equal("Literacy rate", l_View(0)("Indicator_Name"))
            Assert.Equal("Population", l_View(1)("Indicator_Name"))
        End Using
    End Sub

    <Fact>
    Public Sub QueryBase_Web_ListsTheSelectedIndicators()
        SeedBasic()
        Dim l_Selection As UserSelections = Selection()
        l_Selection.Indicators = "2,1"
        Using l_Query As New QueryBase_Web(l_Selection)
            Dim l_Names As New List(Of String)
            ' The Web class answers the same call with a forward-only reader, so the names are
            ' gathered in read order and compared as an array.
            Dim l_Reader As IDataReader = l_Query.Indicator_GetSelections()
            While l_Reader.Read()
                l_Names.Add(l_Reader("Indicator_Name").ToString())
            End While
            Assert.Equal({"Literacy rate", "Population"}, l_Names)
        End Using
    End Sub

    <Fact>
    Public Sub GetDataBases_ListsTheDatabases()
        SeedBasic()
        ' With False every listed database comes back, two here; with True only the default one,
        ' whose name and table prefix are then checked.
        Dim l_All As DataView = QueryBase.GetDataBases(DBServerType.MY_SQL, Name, Password, Host, User, False)
        Assert.Equal(2, l_All.Count)
        Dim l_Default As DataView = QueryBase.GetDataBases(DBServerType.MY_SQL, Name, Password, Host, User, True)
        Assert.Equal(1, l_Default.Count)
        Assert.Equal("Test data", l_Default(0)("AvlDB_Name"))
        Assert.Equal("UT", l_Default(0)("AvlDB_Prefix"))
    End Sub

End Class
