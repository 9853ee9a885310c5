' Opens a QueryBase on the MariaDB database named on the command line and prints its
' indicators and the first page of the data view.
' Usage: Example.exe <database> [host] [user] [password]
Module Program

    ''' <summary>
    ''' Returns the process exit code: 2 when no database name is given, 0 after both listings are
    ''' printed.
    ''' </summary>
    Function Main(ByVal p_Args() As String) As Integer
        If p_Args.Length < 1 Then
            Console.Error.WriteLine("Usage: Example.exe <database> [host] [user] [password]")
            Return 2
        End If
        Dim l_Selection As New UserSelections
        l_Selection.InitializeValues()
        l_Selection.ServerType = DBServerType.MY_SQL
        l_Selection.DbName = p_Args(0)
        ' Host, user and password are positional, and any that are not given fall back to built-in
        ' defaults.
        l_Selection.DBSource = If(p_Args.Length > 1, p_Args(1), "127.0.0.1")
        l_Selection.UserName = If(p_Args.Length > 2, p_Args(2), "galtario")
        l_Selection.Password = If(p_Args.Length > 3, p_Args(3), "galtario")
        ' QueryBase puts the prefix before each table name and the language suffix after it, so
        ' "Area" becomes UT_Area_en.
        l_Selection.DataPrefix = "UT_"
        l_Selection.DefaultLanguage = "_en"
        l_Selection.PageSize = 10

        ' The Using block disposes the query object even if a query throws.
        Using l_Query As New QueryBase(l_Selection)
            Console.WriteLine("Indicators:")
            For Each l_Row As DataRowView In l_Query.Indicator_GetDistinct()
                Console.WriteLine("  {0}  {1}", l_Row("Indicator_NId"), l_Row("Indicator_Name"))
            Next

            Dim l_Data As DataView = l_Query.Data_GetDataView_Fast()
            Console.WriteLine("Data, page 1 of {0} ({1} rows):", l_Query.Pages, l_Query.Records)
            ' Skips the print loop when the data call returns Nothing.
            If l_Data IsNot Nothing Then
                For Each l_Row As DataRowView In l_Data
                    Console.WriteLine("  {0,-6} {1,-8} {2,-20} {3,-10} {4,-10} {5}", l_Row("TimePeriod"), l_Row("Area_ID"), l_Row("Indicator_Name"), l_Row("Unit_Name"), l_Row("Subgroup_Val"), l_Row("Data_Value"))
                Next
            End If
        End Using
        Return 0
    End Function

End Module
