' The tests' database: MariaDB as src/Database/start-db.sh starts it. Each test empties the
' tables and writes the rows that it needs.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module TestDb

    Private Function Setting(ByVal p_Name As String, ByVal p_Default As String) As String
        Dim l_Value As String = Environment.GetEnvironmentVariable(p_Name)
        Return If(String.IsNullOrEmpty(l_Value), p_Default, l_Value)
    End Function

    Public ReadOnly Property Host As String = Setting("GALTARIO_DB_HOST", "127.0.0.1")
    Public ReadOnly Property Name As String = Setting("GALTARIO_DB_NAME", "galtario")
    Public ReadOnly Property User As String = Setting("GALTARIO_DB_USER", "galtario")
    Public ReadOnly Property Password As String = Setting("GALTARIO_DB_PASSWORD", "galtario")

    ''' <summary>A selection as a caller makes it: prefix UT_, language _en, MariaDB.</summary>
    Public Function Selection() As UserSelections
        Dim l_Selection As New UserSelections
        l_Selection.InitializeValues()
        l_Selection.ServerType = DBServerType.MY_SQL
        l_Selection.DBSource = Host
        l_Selection.DbName = Name
        l_Selection.UserName = User
        l_Selection.Password = Password
        l_Selection.DataPrefix = "UT_"
        l_Selection.DefaultLanguage = "_en"
        l_Selection.PageSize = 100
        Return l_Selection
    End Function

    ''' <summary>The selection with these indicators, areas and periods.</summary>
    Public Function Selection(ByVal p_Indicators As String, Optional ByVal p_Areas As String = "", Optional ByVal p_Time As String = "") As UserSelections
        Dim l_Selection As UserSelections = Selection()
        l_Selection.Indicators = p_Indicators
        l_Selection.Areas = p_Areas
        l_Selection.Time = p_Time
        Return l_Selection
    End Function

    ''' <summary>QueryBase_Web or QueryBase on the selection, for checks that run on both classes.</summary>
    Public Function Open(ByVal p_Web As Boolean, ByVal p_Selection As UserSelections) As IDisposable
        If p_Web Then Return New QueryBase_Web(p_Selection)
        Return New QueryBase(p_Selection)
    End Function

    ''' <summary>Runs each statement on the test database.</summary>
    Public Sub Exec(ByVal ParamArray p_Sql() As String)
        Using l_Db As New DI5_DB.DataBase(DI5_DB.DBServerType.MY_SQL, Name, Password, Host, User)
            For Each l_Statement As String In p_Sql
                l_Db.ExecuteNonQuery(l_Statement)
            Next
        End Using
    End Sub

    ''' <summary>Empties every table of the database.</summary>
    Public Sub Clear()
        Using l_Db As New DI5_DB.DataBase(DI5_DB.DBServerType.MY_SQL, Name, Password, Host, User)
            For Each l_Row As DataRow In l_Db.ExecuteDataset("SHOW TABLES").Tables(0).Rows
                l_Db.ExecuteNonQuery("TRUNCATE TABLE " & l_Row(0).ToString())
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Empties the database and writes a small one: indicators 1 Literacy rate and 2 Population
    ''' (IUS 1..3), two areas on two levels, three time periods, one source (IC 10, type SR)
    ''' and a sector (IC 1, type SC), and five data rows.
    ''' </summary>
    Public Sub SeedBasic()
        Clear()
        Exec("INSERT INTO DB_Available_Databases VALUES ('Test data','UT',1),('Other data','OT',0)",
             "INSERT INTO UT_Language (Language_Name,Language_Code,Language_Default) VALUES ('English','en',1)",
             "INSERT INTO UT_Indicator_en (Indicator_NId,Indicator_Name,Indicator_GId,Indicator_Global) VALUES (1,'Literacy rate','LIT',1),(2,'Population','POP',0),(3,'Unused','UNU',0)",
             "INSERT INTO UT_Unit_en (Unit_NId,Unit_Name,Unit_GId) VALUES (1,'Percent','PCT'),(2,'Number','NUM')",
             "INSERT INTO UT_Subgroup_en (Subgroup_NId,Subgroup_Name,Subgroup_GId,Subgroup_Type) VALUES (1,'Total','T',4),(2,'Female','F',2)",
             "INSERT INTO UT_Subgroup_Vals_en (Subgroup_Val_NId,Subgroup_Val,Subgroup_Val_GId,Subgroup_Val_Age,Subgroup_Val_Sex,Subgroup_Val_Location,Subgroup_Val_Others) VALUES (1,'Total','T',1,1,1,1),(2,'Female','F',1,2,1,1)",
             "INSERT INTO UT_Indicator_Unit_Subgroup (IUSNId,Indicator_NId,Unit_NId,Subgroup_Val_NId) VALUES (1,1,1,1),(2,1,1,2),(3,2,2,1),(4,3,2,1)",
             "INSERT INTO UT_Indicator_Classifications_en (IC_NId,IC_Parent_NId,IC_GId,IC_Name,IC_Type) VALUES (1,-1,'EDU','Education','SC'),(10,-1,'CENSUS','Census 2000','SR')",
             "INSERT INTO UT_Indicator_Classifications_IUS (IC_NId,IUSNId,RecommendedSource) VALUES (1,1,0),(1,2,0),(1,3,0),(10,1,1),(10,2,0),(10,3,0)",
             "INSERT INTO UT_TimePeriod (TimePeriod_NId,TimePeriod) VALUES (1,'2000'),(2,'2001'),(3,'2002')",
             "INSERT INTO UT_Area_en (Area_NId,Area_Parent_NId,Area_ID,Area_Name,Area_GId,Area_Level) VALUES (1,-1,'WLD','World','WLD',1),(2,1,'NPL','Nepal','NPL',2)",
             "INSERT INTO UT_Data (Data_NId,IUSNId,TimePeriod_NId,Area_NId,Data_Value,Source_NId) VALUES (1,1,1,2,'45.5',10),(2,1,2,2,'48',10),(3,2,2,2,'40.25',10),(4,3,1,1,'6000',10),(5,3,3,2,'NA',10)")
    End Sub

End Module
