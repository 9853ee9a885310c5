Imports DI5_DB
Imports Galtario.Library

#Region "QueryBase"

Partial Public Class QueryBase
    Implements IDisposable

#Region "vars"

#End Region

#Region "Master Data Queries"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' New procedure to return query which will return corresponding result as DataView object.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Function Export_MDB_GetDataNIds() As DataView
        ' Returns the data rows to export, with their IUS indicator, unit and subgroup ids. In
        ' most-recent mode the ids come from running MainQuery and reducing its rows with
        ' MRDQuery_New. Otherwise the WHERE clause is built from the current selection, the extra
        ' filters, and the lists of deleted rows, sources, subgroups and units.
        Dim l_sSelect As String
        Dim l_sFrom As String
        Dim l_sWhere As String
        Dim l_dvExportDataN_Ids As DataView
        Dim blnIUS_SGValNId As Boolean = False

        If m_userSelection.FilterType = CurrentFilterType.MRD Then
            Dim l_sNIds As String = ""
            ' The full result of MainQuery is read only to feed MRDQuery_New, which turns it into
            ' the id list used below; the view is disposed once that list exists.
            l_dvExportDataN_Ids = m_ActiveConnection.ExecuteDataset(Me.MainQuery()).Tables(0).DefaultView
            l_sNIds = Me.MRDQuery_New(l_dvExportDataN_Ids)
            l_dvExportDataN_Ids.Dispose()
            ' "0" keeps the IN list from being empty when no most-recent rows are found.
            If l_sNIds.Length = 0 Then l_sNIds = "0"

            l_sSelect = "SELECT DISTINCT D.Data_NId, D.IUSNID, D.TimePeriod_NId, D.Area_NId, D.Data_Value, " & _
                        " D.Start_Date, D.End_Date, D.Data_Denominator, D.FootNote_Nid, D.Source_Nid, " & _
                        " IUS.Indicator_NId, IUS.Unit_NId, IUS.Subgroup_Val_NId "
            l_sFrom = " FROM " & m_userSelection.DataPrefix & "Data D , " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS "
            l_sWhere = " WHERE D.Data_Nid in(" & l_sNIds & ") AND D.IUSNId=IUS.IUSNId "

            Return ExtractDataView(l_sSelect & l_sFrom & l_sWhere)
        Else

            ' Setting the flag here means the IUS table is joined on every non-most-recent call,
            ' which the IUS columns in the select list and the IUS conditions below need.
            blnIUS_SGValNId = True

            l_sSelect = "SELECT DISTINCT D.Data_NId, D.IUSNID, D.TimePeriod_NId, D.Area_NId, D.Data_Value, " & _
                                      " D.Start_Date, D.End_Date, D.Data_Denominator, D.FootNote_Nid, D.Source_Nid, " & _
                                      " IUS.Indicator_NId, IUS.Unit_NId, IUS.Subgroup_Val_NId "

            l_sFrom = "FROM " & m_userSelection.DataPrefix & "Data D "

            ' "1=1" lets every following condition start with AND, whether or not any condition
            ' came before it.
            l_sWhere = " WHERE 1=1 "

            If m_userSelection.Indicators.Length > 0 Then
                ' ShowIUS decides what the indicator selection holds: IUSNIDs matched against
                ' D.IUSNID, or indicator ids matched through the IUS table.
                If m_userSelection.ShowIUS = False Then
                    l_sWhere = l_sWhere & " AND IUS.Indicator_Nid in (" & m_userSelection.Indicators & ") "
                    blnIUS_SGValNId = True
                Else
                    l_sWhere = l_sWhere & " AND D.IUSNID in (" & m_userSelection.Indicators & ")"
                End If

            End If
            If m_userSelection.Areas.Length > 0 Then
                l_sWhere = l_sWhere & " AND D.Area_NId in (" & m_userSelection.Areas & ")"
            End If
            If m_userSelection.Time.Length > 0 Then
                l_sWhere = l_sWhere & " AND D.Timeperiod_NId in (" & m_userSelection.Time & ")"
            End If
            ' Filters is appended as SQL text as it stands, so it must be a valid condition over
            ' the aliases D and IUS.
            If m_userSelection.Filters.Length > 0 Then
                l_sWhere = l_sWhere & " AND " & m_userSelection.Filters
            End If
            If m_userSelection.NormalDeleted.Length > 0 Then
                l_sWhere = l_sWhere & " AND D.Data_Nid NOT IN (" & m_userSelection.NormalDeleted & ")"
            End If

            ' FilterBySource excludes whole sources by id. Otherwise each entry names one source
            ' for one IUS, matched against IUSNID and Source_Nid cast to text and joined with '_';
            ' e.g. IUSNID 12 with source 3 gives '12_3'.
            If m_userSelection.SourceDeleted.Length > 0 Then
                If m_userSelection.FilterBySource = True Then
                    l_sWhere = l_sWhere & " AND D.Source_Nid NOT IN (" & ToNIdList(m_userSelection.SourceDeleted) & ")"
                Else
                    l_sWhere = l_sWhere & " AND " & DataBase.TypeCastToString("D.IUSNID", m_userSelection.ServerType) & "+ '_' + " & DataBase.TypeCastToString("D.Source_Nid", m_userSelection.ServerType) & _
                                              " NOT IN (" & ToQuotedList(m_userSelection.SourceDeleted) & ")"
                End If
            End If

            If m_userSelection.SubgroupDeleted.Length > 0 Then

                blnIUS_SGValNId = True

                ' Same scheme for subgroups: either subgroup value ids, or entries that pair an
                ' indicator id with a subgroup value id, such as '5_9'.
                If m_userSelection.FilterBySubgroup = True Then
                    l_sWhere = l_sWhere & " AND IUS.Subgroup_Val_NId NOT IN (" & ToNIdList(m_userSelection.SubgroupDeleted) & ")"
                Else
                    l_sWhere = l_sWhere & " AND " & DataBase.TypeCastToString("IUS.Indicator_NId", m_userSelection.ServerType) & " + '_' + " & DataBase.TypeCastToString("IUS.Subgroup_Val_NId", m_userSelection.ServerType) & _
                                           " NOT IN (" & ToQuotedList(m_userSelection.SubgroupDeleted) & ")"
                End If
            End If

            If m_userSelection.UnitDeleted.Length > 0 Then

                blnIUS_SGValNId = True

                ' UnitDeleted is inserted as given in both branches, without ToNIdList or
                ' ToQuotedList, so its text must already be in the form each IN list needs.
                If m_userSelection.FilterByUnit = True Then
                    l_sWhere = l_sWhere & " AND IUS.Unit_NId NOT IN (" & m_userSelection.UnitDeleted & ")"
                Else
                    l_sWhere = l_sWhere & " AND " & DataBase.TypeCastToString("IUS.Indicator_NId", m_userSelection.ServerType) & "+ '_' + " & DataBase.TypeCastToString("IUS.Unit_NId", m_userSelection.ServerType) & _
                                            " NOT IN (" & m_userSelection.UnitDeleted & ")"
                End If

            End If

            ' The IUS join condition is added together with the table, so the FROM list never
            ' holds an unjoined IUS.
            If blnIUS_SGValNId = True Then
                l_sFrom = l_sFrom & ", " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS"
                l_sWhere = l_sWhere & " AND D.IUSNId=IUS.IUSNId "
            End If

            Return ExtractDataView(l_sSelect & l_sFrom & l_sWhere)
        End If
    End Function

    ''' <summary>
    ''' Returns the rows of one master table, named by a code such as "IND", "UNIT" or "AREA". Rows
    ''' are limited to the ids in p_NIDs when it is not empty. Every table name gets DataPrefix in
    ''' front, and tables with language-specific text also get DefaultLanguage appended. ASSISTANT,
    ''' ASSISTANT_Ebook, ASSISTANT_TOPIC and GET_ICONS ignore p_NIDs and return the whole table.
    ''' </summary>
    Public Function Data_GetMasters(ByVal sMasterTbl As String, ByVal p_NIDs As String) As DataView

        Dim sSql As String
        Select Case sMasterTbl
            Case "IND"
                sSql = "SELECT I.Indicator_NId, I.Indicator_Name, I.Indicator_GId, I.Indicator_Info, I.Indicator_Global "
                sSql = sSql & " FROM " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I "
                If (p_NIDs.Length > 0) Then
                    sSql = sSql & " WHERE I.Indicator_NId in (" & p_NIDs & ")"
                End If
            Case "UNIT"
                sSql = "SELECT U.Unit_NId, U.Unit_Name, U.Unit_GId, U.Unit_Global "
                sSql = sSql & " FROM " & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U "
                If (p_NIDs.Length > 0) Then
                    sSql = sSql & " WHERE U.Unit_NId in (" & p_NIDs & ")"
                End If
            Case "SG_VAL"
                sSql = "SELECT Subgroup_Val_NId, Subgroup_Val, Subgroup_Val_GId, " & _
                       "Subgroup_Val_Global, Subgroup_Val_Age, Subgroup_Val_Sex, " & _
                       "Subgroup_Val_Location, Subgroup_Val_Others "
                sSql = sSql & " FROM " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage
                If (p_NIDs.Length > 0) Then
                    sSql = sSql & " WHERE Subgroup_Val_NId in (" & p_NIDs & ")"
                End If
            Case "SG"
                sSql = "SELECT Subgroup_NId, Subgroup_Name, Subgroup_GId, Subgroup_Global, Subgroup_Type "
                sSql = sSql & " FROM " & m_userSelection.DataPrefix & "Subgroup" & m_userSelection.DefaultLanguage
                If (p_NIDs.Length > 0) Then
                    sSql = sSql & " WHERE Subgroup_NId in (" & p_NIDs & ")"
                End If

            Case "AREA"
                sSql = "SELECT Area_NId, Area_Parent_NId, Area_ID, Area_Name, Area_GId, " & _
                       "Area_Level, Area_Map, " & _
                       " Area_Block, Area_Global "
                sSql = sSql & " FROM " & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage
                If (p_NIDs.Length > 0) Then
                    sSql = sSql & " WHERE Area_NId in (" & p_NIDs & ")"
                End If

            ' AREA_MAP filters on Area_NId, not Area_Map_NId, so p_NIDs here are area ids.
            Case "AREA_MAP"
                sSql = "SELECT Area_Map_NId, Area_NId, Feature_Layer, Feature_Type_NId, Layer_NId"
                sSql = sSql & " FROM " & m_userSelection.DataPrefix & "Area_Map"
                If (p_NIDs.Length > 0) Then
                    sSql = sSql & " WHERE Area_NId in (" & p_NIDs & ")"
                End If

            ' The layer rows include the three binary file columns, so this result can be large.
            Case "AREA_MAP_LYR"
                sSql = "SELECT Layer_NId, Layer_Size, Layer_Shp, Layer_Shx, Layer_Dbf, Layer_Type, " & _
                        "MinX, MinY, MaxX, MaxY, Start_Date, End_Date, Metadata_NId, Update_Timestamp"
                sSql = sSql & " FROM " & m_userSelection.DataPrefix & "Area_Map_Layer"
                If (p_NIDs.Length > 0) Then
                    sSql = sSql & " WHERE Layer_NId in (" & p_NIDs & ")"
                End If
            Case "AREA_FEAT"
                sSql = "SELECT Feature_Type_NId, Feature_Type"
                sSql = sSql & " FROM " & m_userSelection.DataPrefix & "Area_Feature_Type" & m_userSelection.DefaultLanguage
                If (p_NIDs.Length > 0) Then
                    sSql = sSql & " WHERE Feature_Type_NId in (" & p_NIDs & ")"
                End If
            ' AREA_META is keyed by Layer_NId, so p_NIDs are layer ids.
            Case "AREA_META"
                sSql = "SELECT Metadata_NId, Layer_NId, Metadata_Text, Layer_Name"
                sSql = sSql & " FROM " & m_userSelection.DataPrefix & "Area_Map_Metadata" & m_userSelection.DefaultLanguage
                If (p_NIDs.Length > 0) Then
                    sSql = sSql & " WHERE Layer_NId in (" & p_NIDs & ")"
                End If
            Case "AREA_LVL"
                sSql = "SELECT Level_NId, Area_Level, Area_Level_Name"
                sSql = sSql & " FROM " & m_userSelection.DataPrefix & "Area_Level" & m_userSelection.DefaultLanguage
                If (p_NIDs.Length > 0) Then
                    sSql = sSql & " WHERE Level_NId in (" & p_NIDs & ")"
                End If
            ' FootNote_NId -1 is always left out; the id filter is then added with AND because a
            ' WHERE already exists.
            Case "FNT"
                sSql = "SELECT FootNote_NId, FootNote, FootNote_GId"
                sSql = sSql & " FROM " & m_userSelection.DataPrefix & "FootNote" & m_userSelection.DefaultLanguage
                sSql = sSql & " WHERE FootNote_NId <> -1 "
                If (p_NIDs.Length > 0) Then
                    sSql = sSql & " AND FootNote_NId in (" & p_NIDs & ")"
                End If
            Case "TIME"
                sSql = "SELECT TimePeriod_NId, TimePeriod"
                sSql = sSql & " FROM " & m_userSelection.DataPrefix & "TimePeriod"
                If (p_NIDs.Length > 0) Then
                    sSql = sSql & " WHERE TimePeriod_NId in (" & p_NIDs & ")"
                End If
            ' IC_IUS filters by IUSNId, returning the classification links of the given IUS rows.
            Case "IC_IUS"
                sSql = "SELECT IC_IUSNId, IC_NId, IUSNId, RecommendedSource"
                sSql = sSql & " FROM " & m_userSelection.DataPrefix & "Indicator_Classifications_IUS"
                If (p_NIDs.Length > 0) Then
                    sSql = sSql & " WHERE IUSNId in (" & p_NIDs & ")"
                End If
            Case "IC"
                sSql = "SELECT IC_NId, IC_Parent_NId, IC_GId, IC_Name, IC_Global, IC_Info, IC_Type"
                sSql = sSql & " FROM " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage
                If (p_NIDs.Length > 0) Then
                    sSql = sSql & " WHERE IC_NId in (" & p_NIDs & ")"
                End If
            Case "XSLT"
                sSql = "SELECT XSLT_NId, XSLT_Text, XSLT_File"
                sSql = sSql & " FROM " & m_userSelection.DataPrefix & "XSLT"
                If (p_NIDs.Length > 0) Then
                    sSql = sSql & " WHERE XSLT_NId in (" & p_NIDs & ")"
                End If
            ' Element_XSLT filters by Element_NId, returning the XSLT links of the given elements.
            Case "Element_XSLT"
                sSql = "SELECT Element_XSLT_NId, Element_NId, Element_Type, XSLT_NId"
                sSql = sSql & " FROM " & m_userSelection.DataPrefix & "Element_XSLT"
                If (p_NIDs.Length > 0) Then
                    sSql = sSql & " WHERE Element_NId in (" & p_NIDs & ")"
                End If
            Case "NOTES"
                sSql = "SELECT Notes_NId, Profile_NId, Classification_NId, Notes_DateTime,Notes,Notes_Approved"
                sSql = sSql & " FROM " & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage
                If (p_NIDs.Length > 0) Then
                    sSql = sSql & " WHERE Notes_NId in (" & p_NIDs & ")"
                End If
            ' NOTES_DATA filters by Data_NId, giving the note links of the given data rows.
            Case "NOTES_DATA"
                sSql = "SELECT Notes_NId, Data_NId "
                sSql = sSql & " FROM " & m_userSelection.DataPrefix & "Notes_Data"
                If (p_NIDs.Length > 0) Then
                    sSql = sSql & " WHERE Data_NId in (" & p_NIDs & ")"
                End If
            Case "NOTES_CLASSIFICATION"
                sSql = "SELECT Classification_NId,Classification_Name "
                sSql = sSql & " FROM " & m_userSelection.DataPrefix & "Notes_Classification" & m_userSelection.DefaultLanguage
                If (p_NIDs.Length > 0) Then
                    sSql = sSql & " WHERE Classification_NId in (" & p_NIDs & ")"
                End If
            Case "NOTES_PROFILE"
                sSql = "SELECT Profile_Nid,Profile_Name,Profile_EMail,Profile_Country,Profile_Org,Profile_Org_Type "
                sSql = sSql & " FROM " & m_userSelection.DataPrefix & "Notes_Profile"
                If (p_NIDs.Length > 0) Then
                    sSql = sSql & " WHERE Profile_NId in (" & p_NIDs & ")"
                End If

            ' Lists the distinct notes linked to the given data rows through Notes_Data.
            Case "DISTINCT_NOTES"
                sSql = "select distinct a.Notes_NId "
                sSql = sSql & " FROM " & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage & " a," & m_userSelection.DataPrefix & "Notes_Data b WHERE a.Notes_NId= b.Notes_NId"
                If (p_NIDs.Length > 0) Then
                    sSql = sSql & " AND Data_NId in (" & p_NIDs & ")"
                End If
            Case "DISTINCT_PROFILES"
                sSql = "select distinct Profile_NId "
                sSql = sSql & " FROM " & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage
                If (p_NIDs.Length > 0) Then
                    sSql = sSql & " WHERE Notes_NId in (" & p_NIDs & ")"
                End If

            Case "DISTINCT_CLASSIFICATIONS"
                sSql = "select distinct Classification_NId "
                sSql = sSql & " FROM " & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage
                If (p_NIDs.Length > 0) Then
                    sSql = sSql & " WHERE Notes_NId in (" & p_NIDs & ")"
                End If

            Case "DISTINCT_IUS_GIDS"
                ' The tables are named in full rather than by alias, so the prefix and language
                ' suffix are repeated in every column reference. The nested INNER JOINs link each
                ' IUS row to its indicator, unit and subgroup value GIds.
                sSql = "SELECT " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & ".Indicator_GId, " & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & ".Unit_GId, " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & ".Subgroup_Val_GId " & _
                       " FROM " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " INNER JOIN (" & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " INNER JOIN (" & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " INNER JOIN " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup ON " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & ".Indicator_NId = " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup.Indicator_NId) ON " & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & ".Unit_NId = " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup.Unit_NId) ON " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & ".Subgroup_Val_NId = " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup.Subgroup_Val_NId "

                If (p_NIDs.Length > 0) Then
                    sSql = sSql & " WHERE IUSNId in (" & p_NIDs & ")"
                End If


            Case "ASSISTANT"
                sSql = "SELECT * "
                sSql = sSql & " FROM " & m_userSelection.DataPrefix & "Assistant" & m_userSelection.DefaultLanguage


            Case "ASSISTANT_Ebook"
                sSql = "SELECT * "
                sSql = sSql & " FROM " & m_userSelection.DataPrefix & "Assistant_Ebook" & m_userSelection.DefaultLanguage


            Case "ASSISTANT_TOPIC"
                sSql = "SELECT * "
                sSql = sSql & " FROM " & m_userSelection.DataPrefix & "Assistant_Topic" & m_userSelection.DefaultLanguage

            Case "GET_ICONS"
                sSql = "SELECT Icon_Type,Icon_Dim_W,Icon_Dim_H,Element_Type,Element_NId,Element_Icon "
                sSql = sSql & " FROM " & m_userSelection.DataPrefix & "Icons"

        End Select
        Return ExtractDataView(sSql)
    End Function

    ''' <summary>
    ''' Overload by level: returns the layers mapped to areas at level p_Level and writes their
    ''' shape files to p_Destinationpath. Unlike Map_GetAreas with a path only, it does not check
    ''' for the folder or create it.
    ''' </summary>
    Public Function Map_GetAreas(ByVal p_Destinationpath As String, ByVal p_Level As Integer) As DataView

        Dim l_dv As DataView

        l_dv = ExtractDataView("SELECT DISTINCT AML.Layer_NId,AMM.Layer_Name, AML.Layer_Type,A.Area_Level,AML.Start_Date,AML.End_Date,AM.Feature_Layer FROM  " & m_userSelection.DataPrefix & _
                               "Area" & m_userSelection.DefaultLanguage & " A ," & m_userSelection.DataPrefix & _
                               "Area_Map AM ," & m_userSelection.DataPrefix & _
                               "Area_Map_Layer AML," & m_userSelection.DataPrefix & _
                               "Area_Map_Metadata" & m_userSelection.DefaultLanguage & " AMM" & _
                               "  WHERE AML.Layer_Nid = AM.Layer_NId AND AM.Area_Nid=A.Area_NID AND AMM.Layer_NId=AML.Layer_Nid AND A.Area_Level=" & p_Level)
        '--Build all layer arrays
        Map_GetLayerObject(p_Destinationpath, l_dv)

        Return l_dv

    End Function

    ''' <summary>
    ''' Returns the distinct indicator, unit and subgroup value combinations, with names, that have
    ''' numeric data rows matching the current selection and deletion lists. The three arguments
    ''' narrow the result to one combination only when all three are above zero; if any is left at
    ''' -1, none of them applies.
    ''' </summary>
    Public Function Map_IUS(Optional ByVal p_IndicatorNID As Integer = -1, _
                   Optional ByVal p_UnitNID As Integer = -1, _
                   Optional ByVal p_SubgroupNID As Integer = -1) As DataView

        Dim sSql As String
        Dim dvMIUS As DataView

        ' Set True so the numeric-value condition below is always added; it goes back to False
        ' before returning.
        m_NumericDataOnly = True

        ' Data D is joined so only combinations with at least one data row appear, and so the data
        ' filters below can test D. Rows are ordered by indicator, unit and subgroup value ids.
        sSql = "SELECT DISTINCT IUS.Indicator_Nid,IUS.Unit_Nid,IUS.Subgroup_Val_Nid,I.Indicator_Name,U.Unit_Name,S.Subgroup_Val " & _
                           "FROM " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & m_userSelection.DataPrefix & "Data D," & _
                                     m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I ," & _
                                     m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," & _
                                     m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S " & _
                                   "WHERE IUS.IUSNID=D.IUSNID AND U.Unit_Nid=IUS.Unit_Nid AND I.Indicator_Nid=IUS.Indicator_NId AND S.Subgroup_Val_NId=IUS.Subgroup_Val_NId"

        If m_userSelection.Indicators.Length > 0 Then
            If m_userSelection.ShowIUS = True Then
                sSql = sSql & " AND IUS.IUSNID in (" & m_userSelection.Indicators & ")"
            Else
                sSql = sSql & " AND I.Indicator_nid in (" & m_userSelection.Indicators & ")"
            End If
        End If

        If (p_IndicatorNID > 0 AndAlso p_UnitNID > 0 AndAlso p_SubgroupNID > 0) Then
            sSql = sSql & " AND IUS.Indicator_nid =" & p_IndicatorNID & _
                          " AND IUS.Unit_NID=" & p_UnitNID & _
                          " AND IUS.Subgroup_Val_NId=" & p_SubgroupNID
        End If

        If m_userSelection.Indicators.Length > 0 Then
            If m_userSelection.ShowIUS = False Then
                sSql = sSql & " AND IUS.Indicator_Nid in (" & m_userSelection.Indicators & ") "
            Else
                sSql = sSql & " AND D.IUSNID in (" & m_userSelection.Indicators & ")"
            End If
        End If

        If m_userSelection.Areas.Length > 0 Then
            sSql = sSql & " AND D.Area_NId in (" & m_userSelection.Areas & ")"
        End If

        If m_userSelection.Time.Length > 0 Then
            sSql = sSql & " AND D.Timeperiod_NId in (" & m_userSelection.Time & ")"
        End If

        If m_userSelection.Filters.Length > 0 Then
            sSql = sSql & " AND " & m_userSelection.Filters
        End If

        If m_userSelection.NormalDeleted.Length > 0 Then
            sSql = sSql & " AND D.Data_Nid NOT IN (" & m_userSelection.NormalDeleted & ")"
        End If

        ' Deleted sources, subgroups and units are excluded with the same rules and composite '_'
        ' keys as in Export_MDB_GetDataNIds.
        If m_userSelection.SourceDeleted.Length > 0 Then
            If m_userSelection.FilterBySource = True Then
                sSql = sSql & " AND D.Source_Nid NOT IN (" & ToNIdList(m_userSelection.SourceDeleted) & ")"
            Else
                sSql = sSql & " AND " & DataBase.TypeCastToString("D.IUSNID", m_userSelection.ServerType) & "+ '_' + " & DataBase.TypeCastToString("D.Source_Nid", m_userSelection.ServerType) & _
                                          " NOT IN (" & ToQuotedList(m_userSelection.SourceDeleted) & ")"
            End If
        End If

        If m_userSelection.SubgroupDeleted.Length > 0 Then
            If m_userSelection.FilterBySubgroup = True Then
                sSql = sSql & " AND IUS.Subgroup_Val_NId NOT IN (" & ToNIdList(m_userSelection.SubgroupDeleted) & ")"
            Else
                sSql = sSql & " AND " & DataBase.TypeCastToString("IUS.Indicator_NId", m_userSelection.ServerType) & " + '_' + " _
                                & DataBase.TypeCastToString("IUS.Subgroup_Val_NId", m_userSelection.ServerType) & _
                                " NOT IN (" & ToQuotedList(m_userSelection.SubgroupDeleted) & ")"
            End If
        End If

        If m_userSelection.UnitDeleted.Length > 0 Then
            If m_userSelection.FilterByUnit = True Then
                sSql = sSql & " AND IUS.Unit_NId NOT IN (" & m_userSelection.UnitDeleted & ")"
            Else
                sSql = sSql & " AND " & DataBase.TypeCastToString("IUS.Indicator_NId", m_userSelection.ServerType) & "+ '_' + " _
                                & DataBase.TypeCastToString("IUS.Unit_NId", m_userSelection.ServerType) & _
                                " NOT IN (" & m_userSelection.UnitDeleted & ")"
            End If
        End If

        ' DataBase.GetNumericValues supplies the server-specific condition that keeps only numeric
        ' Data_Value entries.
        If (m_NumericDataOnly) Then
            sSql = sSql & " AND " & DataBase.GetNumericValues("D.Data_Value", m_userSelection.ServerType)
        End If

        sSql = sSql & " ORDER BY IUS.Indicator_Nid,IUS.Unit_Nid,IUS.Subgroup_Val_Nid"

        With m_ActiveConnection
            Dim dsTemp As DataSet = .ExecuteDataset(sSql)

            ' The table is copied before the DataSet is disposed, so the returned view belongs to
            ' a table independent of dsTemp.
            dvMIUS = dsTemp.Tables(0).Copy.DefaultView
            dsTemp.Dispose()
            dsTemp = Nothing

        End With

        m_NumericDataOnly = False
        Return dvMIUS
    End Function

#End Region

End Class

#End Region
