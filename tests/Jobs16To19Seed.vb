' Rows for jobs 16 to 19 on top of SeedBasic: a goal tree of type GL (MDG > Goal 1 > Targets
' 1.A and 1.B), a second source SURVEY (IC 11), several sources for one IUS, time and area,
' footnotes, IUS minimum and maximum values, assistant topics, an e-book and an icon.
Public Module Jobs16To19Seed

    Public Sub SeedJobs16To19()
        SeedBasic()
        Exec("INSERT INTO UT_Indicator_Classifications_en (IC_NId,IC_Parent_NId,IC_GId,IC_Name,IC_Type) VALUES (11,-1,'SURVEY','Survey 2001','SR'),(20,-1,'MDG','MDG','GL'),(21,20,'G1','Goal 1','GL'),(22,21,'T1A','Target 1.A','GL'),(23,21,'T1B','Target 1.B','GL')",
             "INSERT INTO UT_Indicator_Classifications_IUS (IC_NId,IUSNId,RecommendedSource) VALUES (22,3,0),(23,1,0),(11,1,0),(11,3,1)",
             "INSERT INTO UT_FootNote_en (FootNote_NId,FootNote) VALUES (-1,''),(1,'Provisional')",
             "UPDATE UT_Data SET FootNote_NId=1 WHERE Data_NId=2",
             "INSERT INTO UT_Data (Data_NId,IUSNId,TimePeriod_NId,Area_NId,Data_Value,Source_NId) VALUES (6,1,1,2,'44',11),(7,3,1,1,'6100',11)",
             "UPDATE UT_Indicator_Unit_Subgroup SET Min_Value=0,Max_Value=47 WHERE IUSNId=1",
             "INSERT INTO UT_Assistant_Topic_en (Topic_NId,Topic_Name,Indicator_GId,Topic_Intro) VALUES (1,'Literacy','LIT','About literacy'),(2,'General',NULL,'About the data')",
             "INSERT INTO UT_Assistant_en (Assistant_NId,Topic_NId,Topic_Name,Indicator_GId,Assistant_Type,Assistant) VALUES (1,1,'Literacy','LIT','Definition','Share of people who read'),(2,1,'Literacy','LIT','Method','Counted in the census'),(3,2,'General',NULL,'Definition','All data')",
             "INSERT INTO UT_Assistant_EBook_en (EBook_NId,EBook) VALUES (1,'<html>e-book</html>')",
             "INSERT INTO UT_Icons (Icon_Type,Icon_Dim_W,Icon_Dim_H,Element_Type,Element_NId,Element_Icon) VALUES ('png',16,16,'I',1,'x')")
    End Sub

End Module
