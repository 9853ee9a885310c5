' Rows for jobs 12 to 15 (maps, footnotes and sources, notes, text search), written on top of
' SeedBasic.
Public Module Jobs12To15Seed

    ' The stored shape files of each layer: .Shp, .Shx and .Dbf
    Public ReadOnly LayerFiles As New Dictionary(Of Integer, Byte()()) From {
        {1, {New Byte() {1, 2, 3, 4, 5}, New Byte() {10, 11, 12}, New Byte() {17, 18, 19, 20}}},
        {2, {New Byte() {0, 255, 7}, New Byte() {9, 8}, New Byte() {6, 5}}},
        {3, {New Byte() {42}, New Byte() {43}, New Byte() {44}}}}

    Private Function Hex(ByVal p_Bytes As Byte()) As String
        Return "X'" & BitConverter.ToString(p_Bytes).Replace("-", "") & "'"
    End Function

    ''' <summary>
    ''' SeedBasic, then: layers 1 WorldLayer (area 1), 2 NepalLayer (area 2) and 3 NepalRivers
    ''' (area 2, a feature layer); footnotes 1 and 2 on data 1-3; source 21 (child of 20) on a
    ''' new data row 6; metadata and an XSLT for indicator 1; notes 1 and 3 (approved) and 2
    ''' (not approved) by profiles 1 Ann and 2 Bob in classifications 1 Comment and 2 Correction.
    ''' </summary>
    Public Sub SeedJobs12To15()
        SeedBasic()
        Dim l_Layers As New List(Of String)
        For Each l_Layer As KeyValuePair(Of Integer, Byte()()) In LayerFiles
            Dim l_Files As Byte()() = l_Layer.Value
            l_Layers.Add("(" & l_Layer.Key & ",'" & l_Files(0).Length & "," & l_Files(1).Length & "," & l_Files(2).Length & "'," &
                         Hex(l_Files(0)) & "," & Hex(l_Files(1)) & "," & Hex(l_Files(2)) & "," & l_Layer.Key & ",'2000-01-01','2001-12-31','2020-01-01 00:00:00')")
        Next
        Exec("INSERT INTO UT_Area_Map_Layer (Layer_NId,Layer_Size,Layer_Shp,Layer_Shx,Layer_Dbf,Layer_Type,Start_Date,End_Date,Update_Timestamp) VALUES " & String.Join(",", l_Layers),
             "INSERT INTO UT_Area_Map_Metadata_en (Metadata_NId,Layer_NId,Metadata_Text,Layer_Name) VALUES (1,1,'World borders','WorldLayer'),(2,2,'Nepal borders','NepalLayer'),(3,3,'Rivers','NepalRivers')",
             "INSERT INTO UT_Area_Map (Area_NId,Feature_Layer,Layer_NId) VALUES (1,0,1),(2,0,2),(2,1,3)",
             "INSERT INTO UT_FootNote_en (FootNote_NId,FootNote,FootNote_GId) VALUES (1,'Provisional','FN1'),(2,'Estimated','FN2')",
             "UPDATE UT_Data SET FootNote_NId=1 WHERE Data_NId IN (1,2)",
             "UPDATE UT_Data SET FootNote_NId=2, Data_Denominator=500 WHERE Data_NId=3",
             "INSERT INTO UT_Indicator_Classifications_en (IC_NId,IC_Parent_NId,IC_GId,IC_Name,IC_Type,IC_Info) VALUES (20,-1,'UNESCO','UNESCO','SR','Publisher'),(21,20,'UIS','UNESCO_Survey 2001','SR','Survey info')",
             "UPDATE UT_Indicator_Classifications_en SET IC_Info='Census info' WHERE IC_NId=10",
             "INSERT INTO UT_Indicator_Classifications_IUS (IC_NId,IUSNId) VALUES (21,3)",
             "INSERT INTO UT_Data (Data_NId,IUSNId,TimePeriod_NId,Area_NId,Data_Value,Source_NId) VALUES (6,3,2,2,'7000',21)",
             "UPDATE UT_Indicator_en SET Indicator_Info='Literacy metadata' WHERE Indicator_NId=1",
             "INSERT INTO UT_XSLT (XSLT_NId,XSLT_Text,XSLT_File) VALUES (1,'<xsl:stylesheet/>','Indicator.xsl')",
             "INSERT INTO UT_Element_XSLT (Element_NId,Element_Type,XSLT_NId) VALUES (1,'I',1)",
             "INSERT INTO UT_Notes_Profile (Profile_NId,Profile_Name) VALUES (1,'Ann'),(2,'Bob')",
             "INSERT INTO UT_Notes_Classification_en (Classification_NId,Classification_Name) VALUES (1,'Comment'),(2,'Correction')",
             "INSERT INTO UT_Notes_en (Notes_NId,Profile_NId,Classification_NId,Notes_DateTime,Notes,Notes_Approved) VALUES " &
                "(1,1,1,'2020-01-01','Checked with census',1),(2,2,2,'2020-02-01','Draft',0),(3,2,1,'2020-03-01','Source agrees',1)",
             "INSERT INTO UT_Notes_Data (Notes_NId,Data_NId) VALUES (1,1),(2,2),(3,1),(3,4)")
    End Sub

End Module
