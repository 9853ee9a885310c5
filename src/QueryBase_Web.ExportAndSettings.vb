Partial Public Class QueryBase_Web
    Implements IDisposable

    Public Enum ColumnType
        'NEVER CHANGE THE ORDER OF THESE VALUES.
        '   COLUMN_ORDER VALUES ARE BASED ON THESE VALUES
        Indicator = 0
        TimePeriod = 1
        AreaID = 2
        AreaName = 3
        Unit = 4
        Source = 5
        Age = 6
        Sex = 7
        Location = 8
        Others = 9
        Subgroup = 10
    End Enum

    ''' <summary> This function will add the Indicator_Unit_Subgroup Association </summary> 
    ''' <returns>
    '''			IUS_NId
    ''' </returns>
    Public Function ExportDB_IUS(ByVal p_IndicatorName As String, ByVal p_IndicatorGID As String, ByVal p_UnitName As String, ByVal p_UNITGId As String, ByVal p_SubgroupName As String, ByVal p_SubgroupGID As String, ByVal p_NewSettings As UserSelections) As Integer
        ' Opens the Access database named by p_NewSettings.DbName. Every lookup and insert below
        ' runs against it, and Finally disposes it even when a step throws. The method finds or
        ' creates the indicator, unit and subgroup value rows by GID, then finds or creates the
        ' IUS row that joins their three NIds, and returns that IUS NId.
        Dim l_SourceDB As New DI5_DB.DataBase(DI5_DB.DBServerType.MS_ACCESS, p_NewSettings.DbName, p_NewSettings.Password, "", "")

        Dim l_Prefix As String

        Dim l_strSQL As String
        Dim l_In_Nid, l_ius_nId, l_Unit_NId, l_SubgroupVal_NId As Object
        Dim l_ret As Integer

        Try
            ' The table prefix comes from the row flagged AvlDb_Default. With prefix "UT" and
            ' DefaultLanguage "_en" the indicator table becomes "UT_Indicator_en".
            ' Language-specific tables carry the suffix; Indicator_Unit_Subgroup does not.
            l_Prefix = l_SourceDB.ExecuteScalar("SELECT Avldb_Prefix FROM db_Available_Databases WHERE AvlDb_Default=true") & "_"
            ' GIDs are matched with single quotes doubled, so O'Brien is written as O''Brien
            ' inside the SQL literal. Names go through RemoveQuotes instead.
            l_strSQL = "SELECT Indicator_NId FROM " & l_Prefix & "Indicator" & p_NewSettings.DefaultLanguage & " WHERE Indicator_GId='" & Replace(p_IndicatorGID, "'", "''") & "'"
            l_In_Nid = l_SourceDB.ExecuteScalar(l_strSQL)

            ' ExecuteScalar yields Nothing when no row matches. CInt(Nothing) is 0, so the inner
            ' test passes and the indicator is inserted. SELECT @@Identity must follow the INSERT
            ' directly on the same connection, because it reads the AutoNumber just generated
            ' there.
            If IsNothing(l_In_Nid) Then
                If CInt(l_In_Nid) <= 0 Then
                    l_SourceDB.ExecuteNonQuery("INSERT INTO " & l_Prefix & "Indicator" & p_NewSettings.DefaultLanguage & "(Indicator_Name,Indicator_GID) values ('" & RemoveQuotes(p_IndicatorName) & "','" & Replace(p_IndicatorGID, "'", "''") & "')")
                    l_In_Nid = l_SourceDB.ExecuteScalar("SELECT @@Identity")
                End If
            End If

            ' The same find-or-insert step for the unit, keyed on Unit_GID.
            l_strSQL = "SELECT Unit_NId FROM " & l_Prefix & "Unit" & p_NewSettings.DefaultLanguage & " WHERE Unit_GID='" & Replace(p_UNITGId, "'", "''") & "'"
            l_Unit_NId = l_SourceDB.ExecuteScalar(l_strSQL)
            If IsNothing(l_Unit_NId) Then
                If CInt(l_Unit_NId) <= 0 Then
                    l_SourceDB.ExecuteNonQuery("INSERT INTO " & l_Prefix & "Unit" & p_NewSettings.DefaultLanguage & "(Unit_Name,Unit_GID) values ('" & RemoveQuotes(p_UnitName) & "','" & Replace(p_UNITGId, "'", "''") & "')")
                    l_Unit_NId = l_SourceDB.ExecuteScalar("SELECT @@Identity")
                End If
            End If

            ' The same find-or-insert step again for the subgroup value, keyed on
            ' Subgroup_Val_GID.
            l_strSQL = "SELECT Subgroup_Val_NId FROM " & l_Prefix & "Subgroup_vals" & p_NewSettings.DefaultLanguage & " WHERE Subgroup_Val_gid='" & Replace(p_SubgroupGID, "'", "''") & "'"
            l_SubgroupVal_NId = l_SourceDB.ExecuteScalar(l_strSQL)
            If IsNothing(l_SubgroupVal_NId) Then
                If CInt(l_SubgroupVal_NId) <= 0 Then
                    l_SourceDB.ExecuteNonQuery("INSERT INTO " & l_Prefix & "Subgroup_vals" & p_NewSettings.DefaultLanguage & "(Subgroup_Val,Subgroup_Val_GID) values ('" & RemoveQuotes(p_SubgroupName) & "','" & Replace(p_SubgroupGID, "'", "''") & "')")
                    l_SubgroupVal_NId = l_SourceDB.ExecuteScalar("SELECT @@Identity")
                End If
            End If

            ' CInt renders each NId as a bare integer. For NIds 12, 3 and 40 this gives WHERE
            ' Indicator_Nid=12 AND Unit_NId=3 AND Subgroup_Val_NId=40.
            l_strSQL = "SELECT IUSNId FROM " & l_Prefix & "Indicator_Unit_Subgroup" & " WHERE Indicator_Nid=" & CInt(l_In_Nid).ToString _
                    & "  AND Unit_NId=" & CInt(l_Unit_NId).ToString _
                    & " AND Subgroup_Val_NId=" & CInt(l_SubgroupVal_NId).ToString

            l_ius_nId = l_SourceDB.ExecuteScalar(l_strSQL)
            ' A new IUS row is inserted only when no row joins the three NIds. Calling the method
            ' twice with the same GIDs therefore returns the same IUS NId.
            If IsNothing(l_ius_nId) Then
                If CInt(l_ius_nId) <= 0 Then
                    l_SourceDB.ExecuteNonQuery("INSERT INTO " & l_Prefix & "Indicator_Unit_Subgroup" & "(Indicator_NId,Unit_Nid,Subgroup_Val_NId) values (" & _
                                        CInt(l_In_Nid).ToString & "," & CInt(l_Unit_NId).ToString & "," & CInt(l_SubgroupVal_NId).ToString & ")")
                    l_ius_nId = l_SourceDB.ExecuteScalar("SELECT @@Identity")
                End If
            End If

            ' l_ret is set only after every lookup has succeeded. An exception leaves the method
            ' once Finally has run, so no partial value is returned.
            l_ret = CInt(l_ius_nId)

        Finally
            l_SourceDB.Dispose()
        End Try
        Return l_ret
    End Function

    ''' <summary>This function imports Information Sheets from one DB to another according to classifications </summary>
    Public Sub ExportDB_MapClassifiction(ByVal p_ClassNId As Integer, ByVal p_IUSNId As Integer, ByVal p_NewSettings As UserSelections)
        ' Makes sure the target database links IUS p_IUSNId to classification p_ClassNId and to
        ' each ancestor of that classification. Any ancestor missing from the target is copied
        ' from m_ActiveConnection.
        Dim l_SourceDB As New DI5_DB.DataBase(DI5_DB.DBServerType.MS_ACCESS, p_NewSettings.DbName, p_NewSettings.Password, "", "")
        Dim l_strSQL As String
        Dim l_ParentId As Object
        Dim l_Prefix As String

        Try
            l_Prefix = l_SourceDB.ExecuteScalar("SELECT Avldb_Prefix FROM db_Available_Databases WHERE AvlDb_Default=true") & "_"

            ' Checking the existence of IUS_NID

            l_strSQL = "SELECT IC_IUSNId FROM " & l_Prefix & "Indicator_Classifications_IUS" & " WHERE IC_NId=" & p_ClassNId & " AND IUSNId=" & p_IUSNId
            l_ParentId = l_SourceDB.ExecuteScalar(l_strSQL)
            ' The walk runs only when the direct link is absent. If the link already exists,
            ' nothing is written.
            If IsNothing(l_ParentId) Then
                If CInt(l_ParentId) <= 0 Then

                    ' The loop climbs one level per pass: p_ClassNId is the classification being
                    ' linked and l_ParentId is its parent. Example: class 7 has parent 2, and 2
                    ' has parent -1. Pass one links 7 and moves to 2; pass two links 2, reads -1
                    ' and ends the loop.
                    l_ParentId = p_ClassNId
                    Do
                        p_ClassNId = CInt(l_ParentId)

                        l_strSQL = "SELECT IC_Parent_NID FROM " & l_Prefix & "Indicator_Classifications" & p_NewSettings.DefaultLanguage & " WHERE IC_NID=" & l_ParentId.ToString
                        ' The parent is read from the target first. When the class is missing
                        ' there, the parent comes from the source row copied below.
                        l_ParentId = l_SourceDB.ExecuteScalar(l_strSQL)

                        Dim d As DataView
                        If IsNothing(l_ParentId) Then
                            If CInt(l_ParentId) <= 0 Then
                                ' The full classification row is read from the active connection,
                                ' which is the database being exported from. It is inserted into
                                ' the target with its original IC_NID so that parent references
                                ' stay valid.
                                d = m_ActiveConnection.ExtractDataView("SELECT * FROM " & l_Prefix & "Indicator_Classifications" & p_NewSettings.DefaultLanguage & " WHERE IC_NID=" & p_ClassNId.ToString)

                                ' IC_Global passes through CInt(CBool(...)), which gives -1 for
                                ' true and 0 for false. These are the values Access stores for a
                                ' Yes/No field.
                                l_SourceDB.ExecuteNonQuery("INSERT INTO " & l_Prefix & "Indicator_Classifications" & p_NewSettings.DefaultLanguage & " values(" & d.Item(0).Item("IC_NID").ToString & "," & d.Item(0).Item("IC_Parent_NID").ToString & ",'" & Replace(d.Item(0).Item("IC_GID").ToString, "'", "''") & "','" & RemoveQuotes(d.Item(0).Item("IC_Name").ToString) & "'," & CInt(CBool(d.Item(0).Item("IC_Global"))).ToString & ",'" & Replace(d.Item(0).Item("IC_info").ToString, "'", "''") & "','" & Replace(d.Item(0).Item("IC_Type").ToString, "'", "''") & "')")
                                l_ParentId = d.Item(0).Item("IC_Parent_NId")
                                d = Nothing
                            End If
                        End If
                        ' The link check is repeated on every pass, so an ancestor already tied to
                        ' this IUS is not inserted twice.
                        l_strSQL = "SELECT IC_IUSNId FROM " & l_Prefix & "Indicator_Classifications_IUS" & " WHERE IC_NId=" & p_ClassNId & " AND IUSNId=" & p_IUSNId
                        If IsNothing(l_SourceDB.ExecuteScalar(l_strSQL)) Then
                            l_SourceDB.ExecuteNonQuery("INSERT INTO " & l_Prefix & "Indicator_Classifications_IUS" & "(IC_NID,IUSNID) values(" & p_ClassNId.ToString & "," & p_IUSNId & ")")
                        End If

                    Loop Until CInt(l_ParentId) = -1
                End If
            End If
        Finally
            l_SourceDB.Dispose()
        End Try
    End Sub

    ''' <summary> Inserts the data rows having a final value for the given IUS </summary>
    Public Sub ExportDB_NewRecords(ByVal p_IUSNid As Integer, ByVal p_Data As DataTable, ByVal p_NewSettings As UserSelections, ByVal p_Decimals As Integer)
        ' Writes one Data row for each input row that has a Final value; rows whose Final is
        ' DBNull are skipped. Each row's timenid, AreaNID, footnote and SourceNid values go into
        ' the SQL unquoted. p_IUSNid ties every row to the same IUS.
        Dim l_SourceDB As New DI5_DB.DataBase(DI5_DB.DBServerType.MS_ACCESS, p_NewSettings.DbName, p_NewSettings.Password, "", "")

        Dim l_Prefix As String

        Dim l_Row As DataRow
        Dim l_Error As String

        Try
            l_Prefix = l_SourceDB.ExecuteScalar("SELECT Avldb_Prefix FROM db_Available_Databases WHERE AvlDb_Default=true") & "_"
            For Each l_Row In p_Data.Rows
                Try
                    If Not IsDBNull(l_Row.Item("Final")) Then
                        ' Final is turned into a number with Val, then formatted to p_Decimals
                        ' places without digit grouping and stored as text. With p_Decimals 2, a
                        ' Final of 1234.567 is written as '1234.57'. The decimal separator follows
                        ' the current culture.
                        l_SourceDB.ExecuteNonQuery("INSERT INTO " & l_Prefix & "Data (IUSNID,Timeperiod_NId,Area_NID,Data_Value,Footnote_Nid,Source_NId) values (" & p_IUSNid & "," & l_Row.Item("timenid").ToString & "," & l_Row.Item("AreaNID").ToString & ",'" & FormatNumber(Val(l_Row.Item("Final")), p_Decimals, , , TriState.False) & "'," & l_Row.Item("footnote").ToString & "," & l_Row.Item("SourceNid").ToString & ")")
                    End If
                Catch ex As Exception
                    l_Error = ex.Message
                    ' The exception is rethrown unchanged, so the first failing row stops the loop
                    ' and no later row is attempted.
                    Throw
                End Try
            Next
            Return
        Finally
            l_SourceDB.Dispose()
        End Try
    End Sub

End Class

''' <summary>
''' Holds one user's choices: connection details, selected indicators, areas, time, classifications,
''' filters, sort, paging and column lists. Save writes them to a binary file and Load restores
''' them.
''' </summary>
<Serializable()> _
Public Structure UserSelections

    ''' <summary>
    ''' The full file path that Save writes to; Save creates its folder if it is absent.
    ''' </summary>
    Public StoragePath As String

    Public DataGroupID As Integer

    Public DataPrefix As String


    ''' <summary>
    ''' The suffix appended to language-specific table names, such as "_en". Load's fallback sets
    ''' "_en".
    ''' </summary>
    Public DefaultLanguage As String
    Public DbName As String
    Public SelectedDbName As String
    ''' <summary>
    ''' Selects which rewrite FixFilterString applies.
    ''' </summary>
    Public ServerType As DBServerType
    Public DBSource As String
    Public UserName As String
    Public Password As String

    'Extract Data
    Public Indicators As String
    Public Time As String
    Public Areas As String
    Public Unit_Exp As String
    Public SG_Exp As String
    Public Sector As String
    Public Goal As String
    Public CF As String
    Public Theme As String
    Public Convention As String
    Public Institution As String
    Public Source As String

    Public NormalDeleted As String
    Public SourceDeleted As String
    Public UnitDeleted As String
    Public SubgroupDeleted As String

    Public FilterBySource As Boolean
    Public FilterByUnit As Boolean
    Public FilterBySubgroup As Boolean

    Public FilterType As CurrentFilterType

    Public Filters As String
    Public Sort As String
    Public SortByAreaID As Boolean
    Public ShowIUS As Boolean
    ''' <summary>
    ''' Set to 1 by both InitializeValues and ResetData.
    ''' </summary>
    Public PageNumber As Integer
    Public PageSize As Integer
    Public PageAfter As Integer

    Public NotesFilter As Boolean 'If true filtered data would be data which has notes for TimeArea
    Public Notes_DataNIds As String 'Comma separated Data_NId list for data which has notes on TimeArea

    'DataEntryWizard
    Public MRU_Symbols As String

    'Related To DataView 

    Public DataViewCols As String
    Public DataCols As String

    ' This method will format the filter string as per the server type

    Public Sub FixFilterString()

        ' A missing filter becomes an empty string, so callers can concatenate it without a null
        ' check.
        If IsNothing(Filters) Then
            Filters = ""
            Return
        End If
        Select Case ServerType
            Case DBServerType.MS_ACCESS
                ' The whole filter is upper-cased first, because Replace here compares
                ' case-sensitively. "d.data_value > 5" becomes "Val(D.Data_Value) > 5", so Access
                ' compares the text column as a number. Any literal text in the filter is
                ' upper-cased as well.
                Filters = Replace(Filters.ToUpper, "D.Data_Value".ToUpper, "Val(D.Data_Value)", 1)
            ' MySQL and Oracle filters are left exactly as given, without upper-casing.
            Case DBServerType.MY_SQL
            Case DBServerType.ORACLE
            Case DBServerType.SQL_Server, DBServerType.SQL_Server_OLE
                ' For SQL Server the column becomes an expression that casts only the leading
                ' digits and dots. For "12.5a", PATINDEX returns 5, so LEFT takes "12.5" and casts
                ' it to Real. A value made only of digits and dots is cast whole.
                Filters = Replace(Filters.ToUpper, "D.Data_Value".ToUpper, "CASE WHEN (PATINDEX('%[^0-9.]%', Data_Value) > 0) THEN (CAST(LEFT(Data_Value, PATINDEX('%[^0-9.]%', Data_Value) - 1) AS Real)) ELSE (CAST(Data_Value AS Real)) END", 1)

        End Select
    End Sub

    ''' <summary>
    ''' Writes every field of this structure to StoragePath with BinaryFormatter, creating the
    ''' folder first. FileMode.Create replaces any earlier file, and Close in Finally releases it
    ''' even if serialization fails.
    ''' </summary>
    Public Sub Save()
        If Not System.IO.Directory.Exists(IO.Path.GetDirectoryName(StoragePath)) Then
            System.IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(StoragePath))
        End If

        Dim l_BinWriter As New System.IO.FileStream(StoragePath, System.IO.FileMode.Create)
        Dim l_BinFormatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter

        Try
            l_BinFormatter.Serialize(l_BinWriter, Me)

            l_BinWriter.Flush()
        Finally
            l_BinWriter.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns a default UserSelections, with every field empty, zero or False, when the file does
    ''' not exist, since Nothing converts to a structure's default value. If the file exists but
    ''' fails to deserialize, the result is reset by InitializeValues and given language "_en", SQL
    ''' Server and an empty DataPrefix instead of throwing.
    ''' </summary>
    Public Shared Function Load(ByVal p_FileName As String) As UserSelections
        Dim l_BinReader As System.IO.FileStream
        Dim l_BinFormatter As System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Dim l_UserSelection As UserSelections

        If Not System.IO.File.Exists(p_FileName) Then
            Return Nothing
        End If

        ' The stream is opened outside the Try, so a file that exists but cannot be opened still
        ' throws to the caller.
        l_BinReader = New System.IO.FileStream(p_FileName, System.IO.FileMode.Open)
        l_BinFormatter = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter

        Try
            l_UserSelection = l_BinFormatter.Deserialize(l_BinReader)

            l_BinReader.Flush()
        Catch ex As Exception
            l_UserSelection.InitializeValues()
            l_UserSelection.DefaultLanguage = "_en"
            l_UserSelection.ShowIUS = False
            l_UserSelection.ServerType = DBServerType.SQL_Server
            l_UserSelection.DataPrefix = ""
        Finally
            l_BinReader.Close()
        End Try

        Return l_UserSelection
    End Function

    ''' <summary>
    ''' Clears the selection strings, sets both column lists to the same default eight columns, and
    ''' resets paging, filters, deleted lists and sort. DbName, ServerType, DefaultLanguage, ShowIUS
    ''' and the other connection fields are left unchanged.
    ''' </summary>
    Public Sub InitializeValues()
        Indicators = ""
        Time = ""

        Source = ""


        Sector = ""
        CF = ""
        Goal = ""
        Theme = ""
        Convention = ""
        Institution = ""

        MRU_Symbols = ""

        DataViewCols = "TimePeriod,Area_ID,Area_Name,Indicator_Name,Data_Value,Unit_Name,Subgroup_Val,Source_Name"
        DataCols = "TimePeriod,Area_ID,Area_Name,Indicator_Name,Data_Value,Unit_Name,Subgroup_Val,Source_Name"
        Areas = ""

        PageNumber = 1 'start with the first page

        Filters = ""
        FilterType = CurrentFilterType.Normal
        NormalDeleted = ""
        SourceDeleted = ""
        SubgroupDeleted = ""
        UnitDeleted = ""

        Sort = "TimePeriod DESC"
        FilterByUnit = False
        FilterBySource = False
        FilterBySubgroup = False

        Unit_Exp = ""
        SG_Exp = ""
    End Sub

    ''' <summary>
    ''' Resets only paging, filters, deleted lists and sort, which is a subset of InitializeValues.
    ''' The chosen indicators, areas, time periods and column lists are kept.
    ''' </summary>
    Public Sub ResetData()
        PageNumber = 1 'start with the first page

        Filters = ""
        FilterType = CurrentFilterType.Normal
        NormalDeleted = ""
        SourceDeleted = ""
        SubgroupDeleted = ""
        UnitDeleted = ""

        Sort = "TimePeriod DESC"
        FilterByUnit = False
        FilterBySource = False
        FilterBySubgroup = False

    End Sub

End Structure

Public Enum ClassificationType
    Sector
    Goal
    CF
    Theme
    Source
    Institution
    Convention
End Enum

Public Enum SelectionType
    [NotSpecified]
    [Source]
    [Units]
    [Subgroup]
    [Indicator]
End Enum

''' <summary>
''' A keyed store of display Settings (font, colours and alignment). It is persisted either as a
''' binary .pref file through Save and Load, or as XML through SaveToXML and LoadXML.
''' </summary>
<Serializable()> _
Public Class UserSettings

    <Serializable()> _
    Public Structure Settings
        Public Font As System.Drawing.Font
        Public FontColor As System.Drawing.Color
        Public BackColor As System.Drawing.Color
        Public Alignment As Int16
    End Structure

    ''' <summary>
    ''' Add upper-cases each key and Item upper-cases its lookup, so "Header" and "HEADER" address
    ''' the same entry. Values are boxed Settings structures.
    ''' </summary>
    Private m_UserSelections As System.Collections.Hashtable

    Public Sub New()
        m_UserSelections = New Hashtable
    End Sub

    ''' <summary>
    ''' Exposes the table itself, not a copy. Entries added through it skip the upper-casing that
    ''' Add performs.
    ''' </summary>
    Public ReadOnly Property UserSelections() As System.Collections.Hashtable
        Get
            Return m_UserSelections
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal Key As String) As Object
        Get
            ' Hashtable returns Nothing for an absent key, so a missing setting yields Nothing
            ' rather than an exception. A Key of Nothing fails at ToUpper.
            Return m_UserSelections.Item(Key.ToUpper)
        End Get
    End Property

    Public Sub Add(ByVal Key As String, ByVal value As Settings)
        ' Hashtable.Add throws if the upper-cased key is already present, so adding "Title" after
        ' "TITLE" fails. Settings is a structure, so a copy is stored.
        m_UserSelections.Add(Key.ToUpper, value)
    End Sub

    Public Sub Save(ByVal p_FilePath As String, ByVal p_FileName As String)

        Dim l_FileName As String = p_FilePath & "\" & p_FileName & ".pref"

        If IO.File.Exists(l_FileName) Then
            ' Any earlier file is deleted before the folder check and the new write.
            IO.File.Delete(l_FileName)
        End If

        If Not System.IO.Directory.Exists(IO.Path.GetDirectoryName(l_FileName)) Then
            System.IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(l_FileName))
        End If

        Dim l_BinWriter As New System.IO.FileStream(l_FileName, System.IO.FileMode.Create)
        Dim l_BinFormatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter

        Try
            l_BinFormatter.Serialize(l_BinWriter, Me)

            l_BinWriter.Flush()
        Finally
            l_BinWriter.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Never returns Nothing. A missing file, or any error while opening or deserializing it,
    ''' yields a new empty UserSettings, because the Catch discards the exception.
    ''' </summary>
    Public Shared Function Load(ByVal p_FilePath As String, ByVal p_FileName As String) As UserSettings
        Dim l_BinReader As System.IO.FileStream
        Dim l_BinFormatter As System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Dim l_UserSetting As UserSettings

        Dim l_FileName As String = p_FilePath & "\" & p_FileName & ".pref"

        If IO.File.Exists(l_FileName) Then
            Try
                l_BinReader = New System.IO.FileStream(l_FileName, System.IO.FileMode.Open)
                l_BinFormatter = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter


                l_UserSetting = l_BinFormatter.Deserialize(l_BinReader)

                l_BinReader.Flush()
            Catch ex As Exception

            Finally
                If Not IsNothing(l_BinReader) Then
                    l_BinReader.Close()
                    l_BinReader.Dispose()
                End If
            End Try
        End If

        If IsNothing(l_UserSetting) Then
            l_UserSetting = New UserSettings
        End If

        Return l_UserSetting
    End Function

    ''' <summary>
    ''' Writes one Settings element per key under a UserSettings root. Font and colours go through
    ''' invariant-culture converters, so the text reads back the same on any locale. Every value in
    ''' the table must be a Settings, because each one is cast to that type.
    ''' </summary>
    Public Sub SaveToXML(ByVal p_FileName As String)
        Dim l_Document As New System.Xml.XmlDocument
        Dim l_Element As System.Xml.XmlElement
        Dim l_Settings As Settings
        Dim l_FontConverter As New System.Drawing.FontConverter
        Dim l_ColorConverter As New System.Drawing.ColorConverter

        l_Document.AppendChild(l_Document.CreateElement("UserSettings"))
        For Each l_Key As String In m_UserSelections.Keys
            l_Settings = m_UserSelections.Item(l_Key)
            l_Element = l_Document.CreateElement("Settings")
            l_Element.SetAttribute("Key", l_Key)
            l_Element.SetAttribute("Font", l_FontConverter.ConvertToInvariantString(l_Settings.Font))
            l_Element.SetAttribute("FontColor", l_ColorConverter.ConvertToInvariantString(l_Settings.FontColor))
            l_Element.SetAttribute("BackColor", l_ColorConverter.ConvertToInvariantString(l_Settings.BackColor))
            l_Element.SetAttribute("Alignment", l_Settings.Alignment.ToString)
            l_Document.DocumentElement.AppendChild(l_Element)
        Next

        l_Document.Save(p_FileName)
    End Sub

    ''' <summary>
    ''' The table is cleared before the file check, so a missing file leaves no settings at all.
    ''' Each child of the root is read back through the same converters. Alignment must parse as a
    ''' 16-bit integer, and a key repeated in the file makes Add throw.
    ''' </summary>
    Public Sub LoadXML(ByVal p_FileName As String)
        Dim l_Document As New System.Xml.XmlDocument
        Dim l_Settings As Settings
        Dim l_FontConverter As New System.Drawing.FontConverter
        Dim l_ColorConverter As New System.Drawing.ColorConverter

        m_UserSelections.Clear()
        If Not IO.File.Exists(p_FileName) Then
            Return
        End If

        l_Document.Load(p_FileName)
        For Each l_Element As System.Xml.XmlElement In l_Document.DocumentElement.ChildNodes
            ' l_Settings is reused on every pass. Each Add stores a copy, so later passes do not
            ' change earlier entries.
            l_Settings.Font = l_FontConverter.ConvertFromInvariantString(l_Element.GetAttribute("Font"))
            l_Settings.FontColor = l_ColorConverter.ConvertFromInvariantString(l_Element.GetAttribute("FontColor"))
            l_Settings.BackColor = l_ColorConverter.ConvertFromInvariantString(l_Element.GetAttribute("BackColor"))
            l_Settings.Alignment = CShort(l_Element.GetAttribute("Alignment"))
            Add(l_Element.GetAttribute("Key"), l_Settings)
        Next
    End Sub

End Class

Public Enum SearchType
    GUID
    NId
    Name
End Enum

Public Enum CurrentFilterType
    Normal
    MRD
End Enum

''' <summary>
''' UserSelections.Save writes ServerType with the rest of the structure, so changing these numbers
''' would change what the value in an existing file means.
''' </summary>
<Serializable()> _
Public Enum DBServerType
    SQL_Server = 0
    MS_ACCESS = 1
    ORACLE = 2
    MY_SQL = 3
    SQL_Server_OLE = 4
End Enum

Public Enum InformationSheets
    Indicator = 0
    Classifications = 1
    Area = 2
    Source = 3
    All = 4
End Enum

Public Enum SortColumns
    TimePeriod
    Area_ID
    Area_Name
    Indicator_Name
    Data_Value
    Unit_Name
    Subgroup_Val
    IC_Name
    Start_Date
    End_Date
    Subgroup_Age
    Subgroup_Sex
    Subgroup_Location
    Subgroup_Others
    Data_Denominator
End Enum

' Added for web compatibility
<Serializable()> _
Public Structure WebReturn
    ''' <summary>
    ''' Carries the result rows together with the paging figures for a single response.
    ''' </summary>
    Public ReturnData As DataSet
    Public PagingRequired As Boolean
    Public RecordCount As Integer
    Public TotalPages As Integer
    Public TreeLevels As Integer
End Structure
