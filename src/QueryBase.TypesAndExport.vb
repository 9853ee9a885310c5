Imports DI5_DB

Partial Public Class QueryBase
    Implements IDisposable


#Region "Nested Types/Enumerations"

    ''' <summary>
    ''' Only NIds and GIDs have set values; each later member takes the next number, so
    ''' SubgroupTypeNIds is 3 and PARENT_CHILD_NID is 12. No member is 0, so an unset variable of
    ''' this type matches none of them.
    ''' </summary>
    Enum IDType
        NIDs = 1            'Return Code NIDs
        GIDs = 2            'Return Code GIDs
        SubgroupTypeNIds    'Return Code Dimension types (these are global Non Configurable Variables)
        NAMEs               'Return their names
        NID_NOT_IN          'NIDs Not In List of NIDs
        SEARCH              'Search by name wildcards
        PARENT              'Search for parent for a given nid
        AREA_NID
        LAYER_NID
        FEATURE_NID
        AREA_ID
        PARENT_CHILD_NID        ' Search for All Parents and Children for a given nid
    End Enum

    ''' <summary>
    ''' No member has a set value, so they number from 0 in order: Indicator is 0 and Subgroup is
    ''' 10.
    ''' </summary>
    Enum ColumnType
        Indicator
        TimePeriod
        AreaID
        AreaName
        Unit
        Source
        Age
        Sex
        Location
        Others
        Subgroup
    End Enum

#End Region

#Region " Class Variables "


#End Region

#Region " Public Methods "

    'Function to Export Data to .NET DB
    'New Indicator/Unit is Added if not exists in the .NET DB
    Public Function ExportDB_IUS(ByVal p_IndicatorName As String, ByVal p_IndicatorGID As String, ByVal p_UnitName As String, ByVal p_UNITGId As String, ByVal p_SubgroupName As String, ByVal p_SubgroupGID As String, ByVal p_NewSettings As UserSelections) As Integer

        ' The export target is a separate Access database opened from p_NewSettings, not
        ' m_ActiveConnection. It is disposed when the Using block ends, including through the
        ' Return inside it.
        Using localDB As New DataBase(DBServerType.MS_ACCESS, p_NewSettings.DbName, p_NewSettings.Password, "", "")

            ' Indicators are matched by GID only. An existing row is reused with its stored name,
            ' even when p_IndicatorName differs.
            Dim IndicatorID As Object = localDB.ExecuteScalar("SELECT Indicator_NId FROM " + p_NewSettings.DataPrefix + "Indicator" + p_NewSettings.DefaultLanguage + " WHERE Indicator_GId='" + Replace(p_IndicatorGID, "'", "''") + "'")

            ' The insert runs when the lookup gives Nothing. CInt of Nothing is 0, so the second
            ' test holds whenever the first does.
            If IsNothing(IndicatorID) AndAlso CInt(IndicatorID) <= 0 Then
                localDB.ExecuteNonQuery("INSERT INTO " + p_NewSettings.DataPrefix + "Indicator" + p_NewSettings.DefaultLanguage + "(Indicator_Name,Indicator_GID) values ('" + Replace(p_IndicatorName, "'", "''") + "','" + Replace(p_IndicatorGID, "'", "''") + "')")
                'if we are inserting a new indicator record
                'Need to fetch the latest indicator nid.
                IndicatorID = localDB.ExecuteScalar("SELECT @@Identity")
            End If

            ' Units follow the same find-by-GID-or-insert steps as indicators. Each new NId is
            ' read back with @@Identity on the same connection, so the read must directly follow
            ' its insert.
            Dim UnitId As Object = localDB.ExecuteScalar("SELECT Unit_NId FROM " + p_NewSettings.DataPrefix + "Unit" + p_NewSettings.DefaultLanguage + " WHERE Unit_GID='" + Replace(p_UNITGId, "'", "''") + "'")
            If IsNothing(UnitId) AndAlso CInt(UnitId) <= 0 Then
                localDB.ExecuteNonQuery("INSERT INTO " + p_NewSettings.DataPrefix + "Unit" + p_NewSettings.DefaultLanguage + "(Unit_Name,Unit_GID) values ('" + Replace(p_UnitName, "'", "''") + "','" + Replace(p_UNITGId, "'", "''") + "')")
                'if we are inserting a new Unit  record
                'Need to fetch the latest Unit nid.
                UnitId = localDB.ExecuteScalar("SELECT @@Identity")

            End If

            Dim SubgroupValId As Object = localDB.ExecuteScalar("SELECT Subgroup_Val_NId FROM " + p_NewSettings.DataPrefix + "Subgroup_vals" + p_NewSettings.DefaultLanguage + " WHERE Subgroup_Val_gid='" + Replace(p_SubgroupGID, "'", "''") + "'")
            If IsNothing(SubgroupValId) AndAlso CInt(SubgroupValId) <= 0 Then
                localDB.ExecuteNonQuery("INSERT INTO " + p_NewSettings.DataPrefix + "Subgroup_vals" + p_NewSettings.DefaultLanguage + "(Subgroup_Val,Subgroup_Val_GID) values ('" + Replace(p_SubgroupName, "'", "''") + "','" + Replace(p_SubgroupGID, "'", "''") + "')")
                'if we are inserting a new subgroup val record
                'Need to fetch the latest subgroup val nid.
                SubgroupValId = localDB.ExecuteScalar("SELECT @@Identity")
            End If

            'check if given IUS exists
            'If yes( get the iusnid) 
            'else insert and get iusnid
            Dim IUSNID As Object = localDB.ExecuteScalar("SELECT IUSNId FROM " + p_NewSettings.DataPrefix + "Indicator_Unit_Subgroup WHERE Indicator_Nid=" + CInt(IndicatorID).ToString() + "  AND Unit_NId=" + CInt(UnitId).ToString() + " AND Subgroup_Val_NId=" + CInt(SubgroupValId).ToString())
            ' The IUS row is found by the three NIds from the lookups above, whether they were
            ' found or newly inserted. A missing combination is added, and its NId comes from
            ' @@Identity.
            If IsNothing(IUSNID) AndAlso CInt(IUSNID) <= 0 Then
                localDB.ExecuteNonQuery("INSERT INTO " + p_NewSettings.DataPrefix + "Indicator_Unit_Subgroup(Indicator_NId,Unit_Nid,Subgroup_Val_NId) values (" + CInt(IndicatorID).ToString() + "," + CInt(UnitId).ToString() + "," + CInt(SubgroupValId).ToString() + ")")
                IUSNID = localDB.ExecuteScalar("SELECT @@Identity")

            End If

            ' The caller gets the target database's IUSNId, which can differ from the source
            ' database's NId for the same combination.
            Return CInt(IUSNID)

        End Using

    End Function

    'Function to Export Classification Mappings to .NET DB
    Public Sub ExportDB_MapClassifiction(ByVal p_ClassNId As Integer, ByVal p_IUSNId As Integer, ByVal p_NewSettings As UserSelections)
        ' This holds the classification to visit next. After each lookup it holds that class's
        ' parent, so the loop climbs one level per pass.
        Dim localParentId As Object

        Using localDB As New DataBase(DBServerType.MS_ACCESS, p_NewSettings.DbName, p_NewSettings.Password, "", "")

            ' The walk up the tree runs only if the IUS is not yet mapped to the starting class.
            ' If it is, the ancestors are assumed to be mapped as well.
            Dim ICIUSNID As Object = localDB.ExecuteScalar("SELECT IC_IUSNId FROM " + p_NewSettings.DataPrefix + "Indicator_Classifications_IUS WHERE IC_NId=" & p_ClassNId & " AND IUSNId=" & p_IUSNId)
            'get the classification mapping id
            'If not exists
            'insert a record
            If IsNothing(ICIUSNID) AndAlso CInt(ICIUSNID) <= 0 Then


                localParentId = p_ClassNId
                ' For example, class 7 with parent 3, where 3 has parent -1, maps 7 on the first
                ' pass and 3 on the second. The loop then stops, so every ancestor up to the root
                ' is linked to the IUS.
                Do
                    p_ClassNId = CInt(localParentId)
                    localParentId = localDB.ExecuteScalar("SELECT IC_Parent_NID FROM " + p_NewSettings.DataPrefix + "Indicator_Classifications" + p_NewSettings.DefaultLanguage + " WHERE IC_NID=" + localParentId.ToString())
                    ' A class missing from the target is copied from the source connection with
                    ' its original IC_NID, so parent links copied earlier still point to it.
                    If IsNothing(localParentId) AndAlso CInt(localParentId) <= 0 Then
                        'if we are inserting a new classification record
                        'Need to fetch the complete classification info
                        'Also need the parents list.
                        Dim classDataView As DataView = m_ActiveConnection.ExtractDataView("SELECT * FROM " + p_NewSettings.DataPrefix + "Indicator_Classifications" + p_NewSettings.DefaultLanguage + " WHERE IC_NID=" + p_ClassNId.ToString())
                        ' The INSERT has no column list, so the values must follow the table's
                        ' column order. CInt(CBool(...)) writes True as -1 and False as 0.
                        localDB.ExecuteNonQuery("INSERT INTO " + p_NewSettings.DataPrefix + "Indicator_Classifications" + p_NewSettings.DefaultLanguage + " values(" + classDataView(0)("IC_NID").ToString() + "," + classDataView(0)("IC_Parent_NID").ToString() + ",'" + Replace(classDataView(0)("IC_GID").ToString(), "'", "''") + "','" + Replace(classDataView(0)("IC_Name").ToString(), "'", "''") + "'," + CInt(CBool(classDataView(0)("IC_Global"))).ToString() + ",'" + Replace(classDataView(0)("IC_info").ToString(), "'", "''") + "','" + Replace(classDataView(0)("IC_Type").ToString(), "'", "''") + "')")
                        ' The parent for the next pass comes from the source row, because the
                        ' target had no row to read it from.
                        localParentId = classDataView(0)("IC_Parent_NId")
                        classDataView = Nothing
                    End If

                    'insert class mapping, unless an earlier mapping of the IUS already added it
                    If IsNothing(localDB.ExecuteScalar("SELECT IC_IUSNId FROM " + p_NewSettings.DataPrefix + "Indicator_Classifications_IUS WHERE IC_NId=" & p_ClassNId & " AND IUSNId=" & p_IUSNId)) Then
                        ' Each class on the path is checked on its own, since a shared ancestor
                        ' may already be mapped to this IUS.
                        localDB.ExecuteNonQuery("INSERT INTO " + p_NewSettings.DataPrefix + "Indicator_Classifications_IUS(IC_NID,IUSNID) values(" + p_ClassNId.ToString() + "," & p_IUSNId & ")")
                    End If
                Loop Until (CInt(localParentId) = -1)  ' -1 is when the root class is reached 
            End If


        End Using
    End Sub


    'Function to Export New Records(Created Because of Type conversion) to .NET DB
    Public Sub ExportDB_NewRecords(ByVal p_IUSNid As Integer, ByVal p_Data As DataTable, ByVal p_NewSettings As UserSelections, ByVal p_Decimals As Integer)

        ' Each row of p_Data becomes one Data row in the target database under the same p_IUSNid.
        Using localDB As New DataBase(DBServerType.MS_ACCESS, p_NewSettings.DbName, p_NewSettings.Password, "", "")

            For Each row As DataRow In p_Data.Rows
                ' Rows with a null Final are skipped. Other columns are written without quotes, so
                ' timenid, AreaNID, footnote and SourceNid must hold numeric text.
                If Not IsDBNull(row("Final")) Then
                    ' Val reads the leading number from Final. FormatNumber rounds it to
                    ' p_Decimals places with no digit grouping, so 1234.567 with 2 gives
                    ' "1234.57", which is stored as text.
                    localDB.ExecuteNonQuery("INSERT INTO " + p_NewSettings.DataPrefix + "Data (IUSNID,Timeperiod_NId,Area_NID,Data_Value,Footnote_Nid,Source_NId) values (" & p_IUSNid & "," + row("timenid").ToString() + "," + row("AreaNID").ToString() + ",'" + FormatNumber(Val(row("Final")), p_Decimals, , , TriState.False) + "'," + row("footnote").ToString() + "," + row("SourceNid").ToString() + ")")
                End If
            Next

        End Using
    End Sub

    Public Function GetIconTblExists() As DataView

        'This method just checks to see if the Icons table exists.
        'It does this by just selecting the Count(*) from Icons (if it doesn't exist this will throw an exception 
        'which we intercept and return Nothing)
        Try
            Return (m_ActiveConnection.ExtractDataView("SELECT COUNT(*) FROM " & m_userSelection.DataPrefix & "Icons"))
        Catch exp As Exception
            ' Any failure, not only a missing table, returns Nothing. Callers can tell only
            ' Nothing from a view.
            Return Nothing
        End Try


    End Function

    Public Function GetAssistantTblExists() As DataView
        Try
            ' The whole Assistant table is read just to show it exists. Any error returns Nothing
            ' instead of a view.
            Return (m_ActiveConnection.ExtractDataView("Select * from  " & m_userSelection.DataPrefix & "Assistant" & m_userSelection.DefaultLanguage))
        Catch exp As Exception
            Return Nothing
        End Try

    End Function

    Public Function GetEBook() As DataView
        Try
            Return (m_ActiveConnection.ExtractDataView("Select * from " & m_userSelection.DataPrefix & "Assistant_eBook" & m_userSelection.DefaultLanguage))

        Catch
            ' Any error from the query gives Nothing instead of a view.
            Return Nothing

        End Try
    End Function

    Public Function GetTopicInfo(Optional ByVal bWithIndicatorGid As Boolean = False) As DataView
        Try
            Dim _Query As String = "Select distinct Topic_Name "
            ' With the flag set, DISTINCT works on topic and GID pairs, so a topic appears once
            ' for each indicator GID it holds.
            If (bWithIndicatorGid) Then
                _Query &= ", Indicator_GID "
            End If

            _Query &= " from(" & m_userSelection.DataPrefix & "Assistant" & m_userSelection.DefaultLanguage & ")"

            Return (m_ActiveConnection.ExtractDataView(_Query))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function GetALLTopics(Optional ByVal sWhere As String = "") As DataView
        Try
            Dim _Query As String = "Select * from " & m_userSelection.DataPrefix & "Assistant" & m_userSelection.DefaultLanguage
            If (sWhere.Length > 0) Then
                ' sWhere is appended right after the table name with no space, so the caller must
                ' supply the leading space and the WHERE keyword, as in " WHERE Topic_Name='X'".
                _Query &= sWhere
            End If

            Return (m_ActiveConnection.ExtractDataView(_Query))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function DXA_Get_IndicatorName(ByVal sIDs As String) As DataView

        Try
            Dim _Query As String = "SELECT I.Indicator_NId, I.Indicator_Name, I.Indicator_GId "
            _Query &= ", I.Indicator_Global  FROM [" & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & "] I"

            If (sIDs.Length > 0) Then
                ' sIDs goes into IN as written, so it must already be a quoted, comma-separated
                ' GID list. An empty string lists every indicator.
                _Query &= " Where I.Indicator_GId in(" & sIDs & ")"
            End If

            _Query &= " ORDER BY I.Indicator_Name"


            Return (m_ActiveConnection.ExtractDataView(_Query))
        Catch ex As Exception
            Return Nothing
        End Try

    End Function


    Public Function DXA_Get_UnitName(ByVal sIDs As String) As DataView

        Try
            Dim _Query As String = "SELECT  U.Unit_NId, U.Unit_Name, U.Unit_Global, U.Unit_GId "
            _Query &= " FROM [" & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & "] U "

            If (sIDs.Length > 0) Then
                ' Like the indicator lookup, sIDs must hold quoted unit GIDs, and an empty string
                ' returns all units.
                _Query &= " Where U.Unit_GId in(" & sIDs & ")"
            End If

            _Query &= " ORDER BY U.Unit_Name"

            Return (m_ActiveConnection.ExtractDataView(_Query))
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Public Function DXA_Get_SubgroupVal(ByVal sNIDs As String) As DataView

        Try
            Dim _Query As String = "SELECT SGV.Subgroup_Val_NId, SGV.Subgroup_Val, SGV.Subgroup_Val_GId," & _
            " SGV.Subgroup_Val_Global, SGV.Subgroup_val_Sex, SGV.Subgroup_Val_Age," & _
            " SGV.Subgroup_Val_Location, SGV.Subgroup_Val_Others FROM [" & m_userSelection.DataPrefix & _
            "Subgroup_Vals" & m_userSelection.DefaultLanguage & "] SGV "

            If (sNIDs.Length > 0) Then
                ' Although it is named sNIDs, this filters on Subgroup_Val_GId, so it takes quoted
                ' GIDs like the other DXA lookups.
                _Query &= " WHERE SGV.Subgroup_Val_GId in(" & sNIDs & ")"
            End If

            _Query &= " order by SGV.Subgroup_Val"

            Return (m_ActiveConnection.ExtractDataView(_Query))
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    'To get a list of all indicator unit subgroup GIDs
    Public Function GetIUSGIDS(Optional ByVal bGIds As Boolean = True, Optional ByVal sIndGId As String = "", Optional ByVal sUnitGId As String = "", Optional ByVal sSubGId As String = "") As DataView

        Dim sSQL As String = ""

        ' With bGIds, the query returns GID triples for the current indicator selection. Without
        ' it, the query returns the IUSNId for one exact triple of GIDs.
        If (bGIds = True) Then
            sSQL = "SELECT " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & ".Indicator_GId, " & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & ".Unit_GId, " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & ".Subgroup_Val_GId "
        Else
            sSQL = "SELECT " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup.IUSNId "
        End If

        ' The joins are nested in parentheses, the form Access SQL needs when more than two tables
        ' are joined. Each IUS row is linked to its indicator, subgroup and unit.
        sSQL = sSQL & " FROM " & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " INNER JOIN (" & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " INNER JOIN (" & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " INNER JOIN " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup ON " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & ".Indicator_NId=" & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup.Indicator_NId) ON " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & ".Subgroup_Val_NId=" & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup.Subgroup_Val_NId) ON " & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & ".Unit_NId=" & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup.Unit_NId "

        If (bGIds = True) Then
            If m_userSelection.ShowIUS Then
                ' Under ShowIUS, the Indicators selection holds IUS NIds, so it filters IUSNId.
                ' Otherwise it filters Indicator_NId. Either way, it is placed into IN as it
                ' stands.
                sSQL = sSQL & " WHERE " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup.IUSNId " & "In (" & m_userSelection.Indicators & ")"
            Else
                sSQL = sSQL & " WHERE " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup.Indicator_NId " & "In (" & m_userSelection.Indicators & ")"
            End If
        Else
            ' All three GIDs must match for a row to come back. Quotes are doubled so names such
            ' as O'Neil stay inside the string literal.
            sSQL = sSQL & " WHERE Indicator_GId='" & Replace(sIndGId, "'", "''") & "' And Unit_GId='" & Replace(sUnitGId, "'", "''") & "' And Subgroup_Val_GId='" & Replace(sSubGId, "'", "''") & "'"
        End If

        Return (ExtractDataView(sSQL))

    End Function

#End Region


End Class
