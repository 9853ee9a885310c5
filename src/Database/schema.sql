-- Schema of the statistics database for prefix UT_ and language _en (MariaDB).
-- Table names are folded to lower case by lower_case_table_names=1.

DROP TABLE IF EXISTS DB_Available_Databases, UT_Language, UT_Indicator_en, UT_Unit_en,
    UT_Subgroup_Vals_en, UT_Subgroup_en, UT_Indicator_Unit_Subgroup, UT_Indicator_Classifications_en,
    UT_Indicator_Classifications_IUS, UT_TimePeriod, UT_Area_en, UT_Area_Level_en, UT_Area_Map,
    UT_Area_Map_Layer, UT_Area_Map_Metadata_en, UT_Area_Feature_Type_en, UT_FootNote_en, UT_Data,
    UT_Notes_en, UT_Notes_Data, UT_Notes_Classification_en, UT_Notes_Profile, UT_XSLT,
    UT_Element_XSLT, UT_Icons, UT_Assistant_en, UT_Assistant_Topic_en, UT_Assistant_EBook_en,
    UT_CF_FlowChart;

CREATE TABLE DB_Available_Databases (
    AvlDB_Name varchar(255) NOT NULL,
    AvlDB_Prefix varchar(50) NOT NULL,
    AvlDB_Default tinyint(1) NOT NULL DEFAULT 0
);

CREATE TABLE UT_Language (
    Language_NId int AUTO_INCREMENT PRIMARY KEY,
    Language_Name varchar(255),
    Language_Code varchar(10),
    Language_Default tinyint(1) NOT NULL DEFAULT 0
);

CREATE TABLE UT_Indicator_en (
    Indicator_NId int AUTO_INCREMENT PRIMARY KEY,
    Indicator_Name varchar(255),
    Indicator_GId varchar(255),
    Indicator_Info text,
    Indicator_Global tinyint(1) NOT NULL DEFAULT 0
);

CREATE TABLE UT_Unit_en (
    Unit_NId int AUTO_INCREMENT PRIMARY KEY,
    Unit_Name varchar(255),
    Unit_GId varchar(255),
    Unit_Global tinyint(1) NOT NULL DEFAULT 0
);

CREATE TABLE UT_Subgroup_Vals_en (
    Subgroup_Val_NId int AUTO_INCREMENT PRIMARY KEY,
    Subgroup_Val varchar(255),
    Subgroup_Val_GId varchar(255),
    Subgroup_Val_Global tinyint(1) NOT NULL DEFAULT 0,
    Subgroup_Val_Age int NOT NULL DEFAULT -1,
    Subgroup_Val_Sex int NOT NULL DEFAULT -1,
    Subgroup_Val_Location int NOT NULL DEFAULT -1,
    Subgroup_Val_Others int NOT NULL DEFAULT -1
);

CREATE TABLE UT_Subgroup_en (
    Subgroup_NId int AUTO_INCREMENT PRIMARY KEY,
    Subgroup_Name varchar(255),
    Subgroup_GId varchar(255),
    Subgroup_Global tinyint(1) NOT NULL DEFAULT 0,
    Subgroup_Type int
);

CREATE TABLE UT_Indicator_Unit_Subgroup (
    IUSNId int AUTO_INCREMENT PRIMARY KEY,
    Indicator_NId int NOT NULL,
    Unit_NId int NOT NULL,
    Subgroup_Val_NId int NOT NULL,
    Min_Value double,
    Max_Value double
);

CREATE TABLE UT_Indicator_Classifications_en (
    IC_NId int AUTO_INCREMENT PRIMARY KEY,
    IC_Parent_NId int NOT NULL DEFAULT -1,
    IC_GId varchar(255),
    IC_Name varchar(255),
    IC_Global tinyint(1) NOT NULL DEFAULT 0,
    IC_Info text,
    IC_Type char(2)
);

CREATE TABLE UT_Indicator_Classifications_IUS (
    IC_IUSNId int AUTO_INCREMENT PRIMARY KEY,
    IC_NId int NOT NULL,
    IUSNId int NOT NULL,
    RecommendedSource tinyint(1) NOT NULL DEFAULT 0
);

CREATE TABLE UT_TimePeriod (
    TimePeriod_NId int AUTO_INCREMENT PRIMARY KEY,
    TimePeriod varchar(255),
    TimePeriod_DataExists int NOT NULL DEFAULT 0
);

CREATE TABLE UT_Area_en (
    Area_NId int AUTO_INCREMENT PRIMARY KEY,
    Area_Parent_NId int NOT NULL DEFAULT -1,
    Area_ID varchar(255),
    Area_Name varchar(255),
    Area_GId varchar(255),
    Area_Level int,
    Area_Map varchar(255),
    Area_Block text,
    Area_Global tinyint(1) NOT NULL DEFAULT 0
);

CREATE TABLE UT_Area_Level_en (
    Level_NId int AUTO_INCREMENT PRIMARY KEY,
    Area_Level int,
    Area_Level_Name varchar(255)
);

CREATE TABLE UT_Area_Map (
    Area_Map_NId int AUTO_INCREMENT PRIMARY KEY,
    Area_NId int NOT NULL,
    Feature_Layer tinyint(1) NOT NULL DEFAULT 0,
    Feature_Type_NId int,
    Layer_NId int NOT NULL
);

CREATE TABLE UT_Area_Map_Layer (
    Layer_NId int AUTO_INCREMENT PRIMARY KEY,
    Layer_Size varchar(255),
    Layer_Shp longblob,
    Layer_Shx longblob,
    Layer_Dbf longblob,
    Layer_Type int,
    MinX double,
    MinY double,
    MaxX double,
    MaxY double,
    Start_Date date,
    End_Date date,
    Metadata_NId int,
    Update_Timestamp datetime
);

CREATE TABLE UT_Area_Map_Metadata_en (
    Metadata_NId int AUTO_INCREMENT PRIMARY KEY,
    Layer_NId int NOT NULL,
    Metadata_Text text,
    Layer_Name varchar(255)
);

CREATE TABLE UT_Area_Feature_Type_en (
    Feature_Type_NId int AUTO_INCREMENT PRIMARY KEY,
    Feature_Type varchar(255)
);

CREATE TABLE UT_FootNote_en (
    FootNote_NId int AUTO_INCREMENT PRIMARY KEY,
    FootNote text,
    FootNote_GId varchar(255)
);

CREATE TABLE UT_Data (
    Data_NId int AUTO_INCREMENT PRIMARY KEY,
    IUSNId int NOT NULL,
    TimePeriod_NId int NOT NULL,
    Area_NId int NOT NULL,
    Data_Value varchar(255),
    Start_Date date,
    End_Date date,
    Data_Denominator int,
    FootNote_NId int NOT NULL DEFAULT -1,
    Source_NId int NOT NULL
);

CREATE TABLE UT_Notes_en (
    Notes_NId int AUTO_INCREMENT PRIMARY KEY,
    Profile_NId int,
    Classification_NId int,
    Notes_DateTime datetime,
    Notes text,
    Notes_Approved tinyint(1) NOT NULL DEFAULT 0
);

CREATE TABLE UT_Notes_Data (
    Notes_NId int NOT NULL,
    Data_NId int NOT NULL
);

CREATE TABLE UT_Notes_Classification_en (
    Classification_NId int AUTO_INCREMENT PRIMARY KEY,
    Classification_Name varchar(255)
);

CREATE TABLE UT_Notes_Profile (
    Profile_NId int AUTO_INCREMENT PRIMARY KEY,
    Profile_Name varchar(255),
    Profile_EMail varchar(255),
    Profile_Country varchar(255),
    Profile_Org varchar(255),
    Profile_Org_Type varchar(255)
);

CREATE TABLE UT_XSLT (
    XSLT_NId int AUTO_INCREMENT PRIMARY KEY,
    XSLT_Text longtext,
    XSLT_File varchar(255)
);

CREATE TABLE UT_Element_XSLT (
    Element_XSLT_NId int AUTO_INCREMENT PRIMARY KEY,
    Element_NId int NOT NULL,
    Element_Type varchar(10),
    XSLT_NId int NOT NULL
);

CREATE TABLE UT_Icons (
    Icon_Type varchar(10),
    Icon_Dim_W int,
    Icon_Dim_H int,
    Element_Type varchar(10),
    Element_NId int,
    Element_Icon longblob
);

CREATE TABLE UT_Assistant_Topic_en (
    Topic_NId int AUTO_INCREMENT PRIMARY KEY,
    Topic_Name varchar(255),
    Indicator_GId varchar(255),
    Topic_Intro text
);

CREATE TABLE UT_Assistant_en (
    Assistant_NId int AUTO_INCREMENT PRIMARY KEY,
    Topic_NId int,
    Topic_Name varchar(255),
    Indicator_GId varchar(255),
    Assistant_Type varchar(255),
    Assistant text
);

CREATE TABLE UT_Assistant_EBook_en (
    EBook_NId int AUTO_INCREMENT PRIMARY KEY,
    EBook longtext
);

CREATE TABLE UT_CF_FlowChart (
    CF_FlowChart longtext
);
