Imports DI5_DB

Partial Public Class QueryBase

    Implements IDisposable

#Region " Variables "

#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Builds one page of data in two passes. The first MainQuery call returns one row per record,
    ''' and the key in column 0 of each row on the requested page is collected. The second call
    ''' fetches detail rows for those keys. A subgroup lookup table and relations are then added so
    ''' that computed columns show subgroup names. The call updates m_Records, m_Pages and
    ''' m_PagingRequired and may rewrite m_userSelection.PageNumber. It returns Nothing when the
    ''' first pass finds no rows.
    ''' </summary>
    Public Overloads Function Data_GetDataView_Fast(Optional ByVal p_SupressPaging As Boolean = False) As DataView
        Dim l_dataview As DataView
        Dim l_recs As Integer
        Dim r As Integer
        Dim l_Filter As String = ""
        Dim l_fromRec As Integer
        Dim l_toRec As Integer
        ' The first pass runs only when paging is on. Its row count becomes the total record
        ' count, and its column 0 supplies the keys for the page filter built below.
        If (Not p_SupressPaging) Then
            l_dataview = m_ActiveConnection.ExtractDataView(Me.MainQuery("", True, ""))
            l_recs = l_dataview.Count
            ' With no rows, the paging state is reset to zero and the method exits before any
            ' detail query runs, so callers must handle a Nothing result.
            If l_recs = 0 Then
                m_Records = 0
                m_PagingRequired = False
                m_Pages = 0
                Return Nothing
            Else
                m_Records = l_recs
                m_PagingRequired = True
            End If
        End If

        ' Page count is the record count divided by page size, rounded up. For example, 45 records
        ' with a page size of 20 gives 2.25, which becomes 3 pages. When paging is suppressed,
        ' l_recs is still 0 here, so these page values are overwritten with 1 near the end.
        m_Pages = Math.Ceiling(l_recs / m_userSelection.PageSize)

        ' A page number of -99 selects the last page. With 3 pages it becomes 3.
        If (m_userSelection.PageNumber = -99) Then
            m_userSelection.PageNumber = m_Pages
        End If


        ' A page number past the end is pulled back to the last page. For example, page 5 of 3
        ' becomes page 3.
        If m_userSelection.PageNumber > m_Pages Then
            m_userSelection.PageNumber = m_Pages
        End If

        ' The page is turned into zero-based row positions. Page 3 with a size of 20 gives rows 40
        ' to 59. With only 45 records, the end is clamped below to 44, so the loop reads rows 40
        ' to 44.
        l_fromRec = (m_userSelection.PageNumber - 1) * m_userSelection.PageSize
        l_toRec = (m_userSelection.PageNumber * m_userSelection.PageSize) - 1
        'Ensuring that last record number should not exceed current record count
        If l_toRec >= l_recs Then
            l_toRec = l_recs - 1
        End If

        ' Joins the column 0 values of the page's rows into a comma-separated list, such as
        ' "7,12,15", with no trailing comma. When paging is suppressed, the filter stays empty and
        ' the second MainQuery call receives "".
        If l_recs > 0 AndAlso Not p_SupressPaging Then

            For r = l_fromRec To l_toRec
                If l_Filter.Length > 0 Then
                    l_Filter = l_Filter & ","
                End If
                l_Filter = l_Filter & CStr(l_dataview.Item(r).Item(0))
            Next
        End If


        Dim p_dataset As DataSet
        Dim p_DCC As DataColumnCollection


        Dim l_detaildataview As DataView

        With m_ActiveConnection
            ' The detail query uses the key list as its filter. The result is copied so that the
            ' original DataSet can be disposed while the copy is extended and returned.
            Dim l_detaildataset As DataSet = .ExecuteDataset(Me.MainQuery(l_Filter, False, ""))

            p_dataset = l_detaildataset.Copy()


            ' Without the first pass there is no count yet, so the number of detail rows becomes
            ' the record count.
            If p_SupressPaging = True Then
                l_recs = l_detaildataset.Tables(0).Rows.Count
            End If

            ' The relations and column expressions below refer to this table by the name "Parent",
            ' so the rename must come before them.
            p_dataset.Tables(0).TableName = "Parent"
            l_detaildataset.Dispose()
            p_DCC = p_dataset.Tables("Parent").Columns
            ' Eight string columns are added empty. They become computed columns only if the
            ' subgroup lookup below returns rows. Otherwise they stay empty columns in the
            ' returned view.
            p_DCC.Add("Subgroup_Age")
            p_DCC.Add("Subgroup_Age_Global")
            p_DCC.Add("Subgroup_Sex")
            p_DCC.Add("Subgroup_Sex_Global")
            p_DCC.Add("Subgroup_Location")
            p_DCC.Add("Subgroup_Location_Global")
            p_DCC.Add("Subgroup_Others")
            p_DCC.Add("Subgroup_Others_Global")
            p_DCC = Nothing
            l_detaildataset = Nothing

            ' Reads every subgroup's id, name and global flag from a table named by the data
            ' prefix, "Subgroup" and the default language suffix. This is the lookup source for
            ' the eight added columns.
            Dim l_subgroupDataSet As DataSet = .ExecuteDataset("SELECT DISTINCT Subgroup_Nid,Subgroup_Name,Subgroup_Global FROM " & Me.m_userSelection.DataPrefix & "Subgroup" & m_userSelection.DefaultLanguage)
            ' With no subgroup rows, no Child table, relations or expressions are created, and the
            ' method continues with the plain Parent table.
            If (l_subgroupDataSet.Tables(0).Rows.Count > 0) Then
                p_dataset.Tables.Add(l_subgroupDataSet.Tables(0).Copy)
                With p_dataset
                    Dim l_DCColumns() As DataColumn
                    ' The copied lookup table becomes "Child", keyed on Subgroup_Nid. Setting the
                    ' primary key fails if the lookup holds the same Subgroup_Nid twice, so each
                    ' subgroup id maps to exactly one row.
                    .Tables(1).TableName = "Child"
                    ReDim l_DCColumns(0)
                    l_DCColumns(0) = .Tables("Child").Columns("Subgroup_Nid")
                    .Tables("Child").PrimaryKey = l_DCColumns
                    l_DCColumns = Nothing
                    ' Commits the added table and key before the relations are built, so no rows
                    ' are left pending in the DataSet.
                    .AcceptChanges()
                    With .Relations
                        ' Four relations link Child.Subgroup_Nid to each of the Parent's subgroup
                        ' value columns. The final False means no foreign key constraint is
                        ' created, so Parent rows whose value has no matching subgroup are kept.
                        .Add("RelAge", p_dataset.Tables("Child").Columns("Subgroup_Nid"), _
                             p_dataset.Tables("Parent").Columns("Subgroup_Val_Age"), False)
                        .Add("RelSex", p_dataset.Tables("Child").Columns("Subgroup_Nid"), _
                            p_dataset.Tables("Parent").Columns("Subgroup_val_Sex"), False)
                        .Add("RelLoc", p_dataset.Tables("Child").Columns("Subgroup_Nid"), _
                             p_dataset.Tables("Parent").Columns("Subgroup_Val_Location"), False)
                        .Add("RelOther", p_dataset.Tables("Child").Columns("Subgroup_Nid"), _
                             p_dataset.Tables("Parent").Columns("Subgroup_Val_Others"), False)
                    End With


                    With .Tables("Parent").Columns
                        ' Each expression "parent(Relation).Column" reads the value from the Child
                        ' row matched through that relation. For example, if Subgroup_Val_Age is 4
                        ' and Child row 4 is named "15-24", Subgroup_Age shows "15-24". With no
                        ' matching row, the value is null.
                        .Item("Subgroup_Age").Expression = "parent(RelAge).Subgroup_Name"
                        .Item("Subgroup_Age_Global").Expression = "parent(RelAge).Subgroup_Global"

                        .Item("Subgroup_Sex").Expression = "parent(RelSex).Subgroup_Name"
                        .Item("Subgroup_Sex_Global").Expression = "parent(RelSex).Subgroup_Global"

                        .Item("Subgroup_Location").Expression = "parent(RelLoc).Subgroup_Name"
                        .Item("Subgroup_Location_Global").Expression = "parent(RelLoc).Subgroup_Global"

                        .Item("Subgroup_Others").Expression = "parent(RelOther).Subgroup_Name"
                        .Item("Subgroup_Others_Global").Expression = "parent(RelOther).Subgroup_Global"

                    End With
                End With
            End If
            l_subgroupDataSet.Dispose()
            l_subgroupDataSet = Nothing

        End With
        ' Marks every row unchanged, so the returned view carries no pending edits from the copy
        ' and the added columns.
        p_dataset.AcceptChanges()
        l_detaildataview = p_dataset.Tables("Parent").DefaultView
        m_Records = l_recs
        ' Whether paging is needed is judged against the PageAfter threshold, not against
        ' PageSize.
        m_PagingRequired = m_Records > m_userSelection.PageAfter
        ' Only the Else branch does work. When the records do not exceed PageAfter, or paging is
        ' suppressed, the counters collapse to a single page. For example, 45 records with
        ' PageAfter set to 100 ends with m_Pages 1 and PageNumber 1.
        If m_Records > m_userSelection.PageAfter AndAlso p_SupressPaging = False Then
        Else
            m_Pages = 1
            m_userSelection.PageNumber = 1
        End If

        Return l_detaildataview

    End Function

    ''' <summary>
    ''' Returns data rows joined to indicator, unit, subgroup value, time period, area and source
    ''' classification. The joins are WHERE equalities, so a data row is returned only if every
    ''' joined table has a matching row. IC is the data's source, through D.Source_Nid. When all is
    ''' True, data, IUS, time, area and parent area ids are selected as well.
    ''' </summary>
    Public Overloads Function Data_CAPGetFilteredDataView_Fast(Optional ByVal all As Boolean = False) As DataView

        Dim l_Query As String
        If all = True Then
            l_Query = "SELECT D.Data_NId,D.IUSNID,IC.IC_NID,I.Indicator_NId,I.Indicator_Name,T.TimePeriod_NId,T.TimePeriod,A.Area_NId,A.Area_ID,A.Area_Name,A.Area_Level,D.Data_Value,D.FootNote_Nid, A.Area_Parent_NId,S.Subgroup_val ,U.Unit_Name,IC.IC_Nid" & _
                            " FROM " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S," & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," & _
                            m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & _
                            m_userSelection.DataPrefix & "TimePeriod T," & _
                            m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A," & m_userSelection.DataPrefix & "Data D ," & _
                            m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC " & _
                            " WHERE A.Area_NId = D.Area_NId AND T.TimePeriod_NId = D.TimePeriod_NId " & _
                            "AND IUS.IUSNId = D.IUSNID And I.Indicator_NId = IUS.Indicator_NId And U.Unit_NId = IUS.Unit_NId AND S.Subgroup_Val_NId = IUS.Subgroup_Val_NId AND D.Source_Nid=IC.IC_Nid "
        Else
            l_Query = "SELECT I.Indicator_NId,I.Indicator_Name,T.TimePeriod,D.Data_Value,D.FootNote_Nid,S.Subgroup_val ,U.Unit_Name,IC.IC_Nid" & _
                            " FROM " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S," & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," & _
                            m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & _
                            m_userSelection.DataPrefix & "TimePeriod T," & _
                            m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A," & m_userSelection.DataPrefix & "Data D ," & _
                            m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC " & _
                            " WHERE A.Area_NId = D.Area_NId AND T.TimePeriod_NId = D.TimePeriod_NId " & _
                            "AND IUS.IUSNId = D.IUSNID And I.Indicator_NId = IUS.Indicator_NId And U.Unit_NId = IUS.Unit_NId AND S.Subgroup_Val_NId = IUS.Subgroup_Val_NId AND D.Source_Nid=IC.IC_Nid"
        End If

        ' The Indicators list is read as indicator ids, or as IUS ids when ShowIUS is set. Each
        ' list is placed inside IN (...) exactly as given, so it must be a comma-separated list
        ' with no trailing comma. An empty list adds no filter.
        If m_userSelection.Indicators.Length > 0 Then
            If Not m_userSelection.ShowIUS Then
                l_Query = l_Query & " AND IUS.Indicator_Nid in (" & m_userSelection.Indicators & ") "
            Else
                l_Query = l_Query & " AND D.IUSNID in (" & m_userSelection.Indicators & ")"

            End If
        End If

        If m_userSelection.Areas.Length > 0 Then
            l_Query = l_Query & " AND D.Area_NId in (" & m_userSelection.Areas & ")"
        End If
        If m_userSelection.Time.Length > 0 Then
            l_Query = l_Query & " AND D.Timeperiod_NId in (" & m_userSelection.Time & ")"
        End If

        ' Rows are grouped by indicator, with the highest data values first within each indicator,
        ' then ordered by source id.
        l_Query = l_Query & " ORDER BY I.Indicator_NId,D.Data_Value desc,IC.IC_nid"

        ' The connection is disposed and rebuilt from the user selection's server type, database
        ' name, password, source and user name before each query. Anything else using
        ' m_ActiveConnection sees the new instance afterwards, and m_ActiveConnection must not be
        ' Nothing on entry.
        m_ActiveConnection.Dispose()
        m_ActiveConnection = Nothing

        m_ActiveConnection = New DataBase(m_userSelection.ServerType, m_userSelection.DbName, m_userSelection.Password, m_userSelection.DBSource, m_userSelection.UserName)
        Return m_ActiveConnection.ExtractDataView(l_Query)
    End Function

    ''' <summary>
    ''' Extends the data join with a goal hierarchy. ICIUS links each IUS to a classification ICA of
    ''' type 'GL', ICB is ICA's parent, and ICC is ICB's parent. Because both parent ids must differ
    ''' from -1 and ICC must exist, only IUS placed at least three levels deep under a GL
    ''' classification are returned. ICB's name is selected as GOAL and ICA's as TARGET.
    ''' </summary>
    Public Function Data_CAPGetFilteredDataView_Fast_NEW(Optional ByVal all As Boolean = False) As DataView

        Dim l_Query As String
        l_Query = "SELECT I.Indicator_NId,I.Indicator_Name,T.TimePeriod,D.Data_Value,D.FootNote_Nid,S.Subgroup_val ,U.Unit_Name,IC.IC_Nid,IC.IC_NAME,D.IUSNID, ICB.IC_Name AS 'GOAL',ICA.IC_Name AS 'TARGET',ICIUS.RecommendedSource,T.TimePeriod_Nid,D.Source_Nid,A.Area_Name " & _
                         " FROM " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S," & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," & _
                         m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & _
                         m_userSelection.DataPrefix & "TimePeriod T," & _
                         m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A," & m_userSelection.DataPrefix & "Data D ," & _
                         m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC, " & m_userSelection.DataPrefix & "Indicator_Classifications_IUS ICIUS," & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " ICA," & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " ICB," & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " ICC" & _
                         " WHERE A.Area_NId = D.Area_NId AND T.TimePeriod_NId = D.TimePeriod_NId " & _
                         "AND IUS.IUSNId = D.IUSNID And I.Indicator_NId = IUS.Indicator_NId And U.Unit_NId = IUS.Unit_NId AND S.Subgroup_Val_NId = IUS.Subgroup_Val_NId AND D.Source_Nid=IC.IC_Nid" & _
                         " AND ICA.IC_Nid = ICIUS.IC_Nid AND ICIUS.IUSNid = IUS.IUSNid AND ICA.IC_Type = 'GL' AND ICB.IC_Nid = ICA.IC_Parent_Nid " & _
                          " AND ICA.IC_Parent_Nid <> -1 " & _
                          " AND ICC.IC_Nid = ICB.IC_Parent_Nid " & _
                           " AND ICB.IC_Parent_Nid <> -1 "

        ' Trailing commas are stripped from the list before it goes into IN. For example, "3,5,"
        ' becomes "3,5".
        If m_userSelection.Indicators.Length > 0 Then
            If Not m_userSelection.ShowIUS Then
                l_Query = l_Query & " AND IUS.Indicator_Nid in (" & m_userSelection.Indicators.TrimEnd(","c) & ") "
            Else
                l_Query = l_Query & " AND D.IUSNID in (" & m_userSelection.Indicators.TrimEnd(","c) & ")"
            End If
        End If

        If m_userSelection.Areas.Length > 0 Then
            l_Query = l_Query & " AND D.Area_NId in (" & m_userSelection.Areas & ")"
        End If
        If m_userSelection.Time.Length > 0 Then
            l_Query = l_Query & " AND D.Timeperiod_NId in (" & m_userSelection.Time.TrimEnd(","c) & ")"
        End If

        ' Orders by target name, goal name, indicator and IUS. RecommendedSource comes last, so
        ' rows for the same IUS are ordered by that value.
        l_Query = l_Query & " ORDER BY TARGET ASC,ICB.IC_Name,I.Indicator_Nid,D.IUSNID,ICIUS.RecommendedSource"

        m_ActiveConnection.Dispose()
        m_ActiveConnection = Nothing

        m_ActiveConnection = New DataBase(m_userSelection.ServerType, m_userSelection.DbName, m_userSelection.Password, m_userSelection.DBSource, m_userSelection.UserName)

        Return m_ActiveConnection.ExtractDataView(l_Query)
    End Function

    ''' <summary>
    ''' Returns time period, IUS and source triples for data rows whose source is a classification
    ''' linked to that same IUS with a nonzero RecommendedSource value. Empty area or time lists
    ''' leave that filter out, and both lists are inserted as given.
    ''' </summary>
    Public Function CAP_GetRecommendSource(ByVal sAreaNids As String, Optional ByVal sTimeperiodNids As String = "") As DataView
        Dim l_Query As String

        l_Query = "SELECT  D.TimePeriod_NId, D.IUSNID,D.Source_NId" & _
                         " FROM " & m_userSelection.DataPrefix & "Indicator_Classifications_IUS ICIUS," & m_userSelection.DataPrefix & "Data D " & _
                         " WHERE ICIUS.IC_Nid = D.Source_NId AND ICIUS.IUSNid = D.IUSNid"

        l_Query = l_Query & " AND ICIUS.RecommendedSource <> 0 "  ' added to consider all the Succes Indicator

        If sAreaNids.Length > 0 Then
            l_Query = l_Query & " AND D.Area_NId in (" & sAreaNids & ")"
        End If

        If sTimeperiodNids.Length > 0 Then
            l_Query = l_Query & " AND D.Timeperiod_NId in (" & sTimeperiodNids & ")"
        End If

        m_ActiveConnection.Dispose()
        m_ActiveConnection = Nothing

        m_ActiveConnection = New DataBase(m_userSelection.ServerType, m_userSelection.DbName, m_userSelection.Password, m_userSelection.DBSource, m_userSelection.UserName)

        Return m_ActiveConnection.ExtractDataView(l_Query)
    End Function

    ''' <summary>
    ''' Uses the same goal/target hierarchy join as Data_CAPGetFilteredDataView_Fast_NEW, plus the
    ''' footnote table. Because the footnote join is a WHERE equality, data rows whose FootNote_Nid
    ''' has no footnote row are left out. When GetGIDs is set, the GID columns for indicator, unit,
    ''' subgroup value and area are added.
    ''' </summary>
    Public Function CAP_GetDataView(ByVal sAreaNid As String, Optional ByVal sIUSNIDs As String = "", Optional ByVal sTimePeriods As String = "", Optional ByVal OrderbyIUS As Boolean = False, Optional ByVal GetGIDs As Boolean = False) As DataView
        Dim l_Query As String

        If GetGIDs = True Then
            l_Query = "SELECT I.Indicator_NId,I.Indicator_Name,T.TimePeriod,D.Data_Value,D.FootNote_Nid,S.Subgroup_val ,U.Unit_Name,IC.IC_Nid,IC.IC_NAME,D.IUSNID, ICB.IC_Name AS 'GOAL',ICA.IC_Name AS 'TARGET',T.TimePeriod_Nid,ICIUS.RecommendedSource,D.Source_Nid,A.Area_Name,I.Indicator_GID,U.Unit_GID,S.Subgroup_Val_GID,A.Area_Gid" & _
                                ",D.Data_Nid,F.Footnote,A.Area_ID" & _
                             " FROM " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S," & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," & _
                             m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & _
                             m_userSelection.DataPrefix & "TimePeriod T," & _
                             m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A," & m_userSelection.DataPrefix & "Data D ," & _
                             m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC, " & m_userSelection.DataPrefix & "Indicator_Classifications_IUS ICIUS," & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " ICA," & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " ICB," & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " ICC," & m_userSelection.DataPrefix & "Footnote" & m_userSelection.DefaultLanguage & " F" & _
                             " WHERE A.Area_NId = D.Area_NId AND T.TimePeriod_NId = D.TimePeriod_NId " & _
                             "AND IUS.IUSNId = D.IUSNID And I.Indicator_NId = IUS.Indicator_NId And U.Unit_NId = IUS.Unit_NId AND S.Subgroup_Val_NId = IUS.Subgroup_Val_NId AND D.Source_Nid=IC.IC_Nid AND D.Footnote_Nid=F.Footnote_Nid " & _
                             " AND ICA.IC_Nid = ICIUS.IC_Nid AND ICIUS.IUSNid = IUS.IUSNid AND ICA.IC_Type = 'GL' AND ICB.IC_Nid = ICA.IC_Parent_Nid " & _
                              " AND ICA.IC_Parent_Nid <> -1 " & _
                              " AND ICC.IC_Nid = ICB.IC_Parent_Nid " & _
                               " AND ICB.IC_Parent_Nid <> -1 "
        Else
            l_Query = "SELECT I.Indicator_NId,I.Indicator_Name,T.TimePeriod,D.Data_Value,D.FootNote_Nid,S.Subgroup_val ,U.Unit_Name,IC.IC_Nid,IC.IC_NAME,D.IUSNID, ICB.IC_Name AS 'GOAL',ICA.IC_Name AS 'TARGET',T.TimePeriod_Nid,ICIUS.RecommendedSource,D.Source_Nid,A.Area_Name" & _
                              ",D.Data_Nid,F.Footnote,A.Area_ID  FROM " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S," & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," & _
                             m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & _
                             m_userSelection.DataPrefix & "TimePeriod T," & _
                             m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A," & m_userSelection.DataPrefix & "Data D ," & _
                             m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC, " & m_userSelection.DataPrefix & "Indicator_Classifications_IUS ICIUS," & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " ICA," & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " ICB," & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " ICC," & m_userSelection.DataPrefix & "Footnote" & m_userSelection.DefaultLanguage & " F" & _
                             " WHERE A.Area_NId = D.Area_NId AND T.TimePeriod_NId = D.TimePeriod_NId " & _
                             "AND IUS.IUSNId = D.IUSNID And I.Indicator_NId = IUS.Indicator_NId And U.Unit_NId = IUS.Unit_NId AND S.Subgroup_Val_NId = IUS.Subgroup_Val_NId AND D.Source_Nid=IC.IC_Nid AND D.Footnote_Nid=F.Footnote_Nid " & _
                             " AND ICA.IC_Nid = ICIUS.IC_Nid AND ICIUS.IUSNid = IUS.IUSNid AND ICA.IC_Type = 'GL' AND ICB.IC_Nid = ICA.IC_Parent_Nid " & _
                              " AND ICA.IC_Parent_Nid <> -1 " & _
                              " AND ICC.IC_Nid = ICB.IC_Parent_Nid " & _
                               " AND ICB.IC_Parent_Nid <> -1 "
        End If
        If m_userSelection.Indicators.Length > 0 Then
            If Not m_userSelection.ShowIUS Then
                l_Query = l_Query & " AND IUS.Indicator_Nid in (" & m_userSelection.Indicators.TrimEnd(","c) & ") "
            Else
                l_Query = l_Query & " AND D.IUSNID in (" & m_userSelection.Indicators.TrimEnd(","c) & ")"
            End If
        End If


        ' This IUS filter is combined with the Indicators filter by AND. When both are given, a
        ' row must satisfy both lists.
        If sIUSNIDs.Length <> 0 Then
            l_Query = l_Query & " AND D.IUSNID in (" & sIUSNIDs.TrimEnd(","c) & ")"
        End If

        ' Filters on the TimePeriod text, not on TimePeriod_NId. The list is inserted with only
        ' trailing commas removed, so each item must already be a literal the database accepts for
        ' that column.
        If sTimePeriods.Length <> 0 Then
            l_Query = l_Query & " AND T.Timeperiod in (" & sTimePeriods.TrimEnd(","c) & ")"
        End If
        If sAreaNid.Length > 0 Then
            l_Query = l_Query & " AND D.Area_NId in (" & sAreaNid.TrimEnd(","c) & ")"
        End If

        ' OrderbyIUS groups rows by indicator name and then time. Otherwise the newest time
        ' periods come first, followed by area, indicator, unit and subgroup.
        If OrderbyIUS = True Then
            l_Query = l_Query & " ORDER BY I.Indicator_Name,T.TimePeriod,A.Area_Name,ICIUS.RecommendedSource"
        Else
            l_Query = l_Query & " ORDER BY T.TimePeriod desc,A.Area_Name,I.Indicator_Name,U.Unit_Name,Subgroup_val,ICIUS.RecommendedSource"

        End If


        m_ActiveConnection.Dispose()
        m_ActiveConnection = Nothing

        m_ActiveConnection = New DataBase(m_userSelection.ServerType, m_userSelection.DbName, m_userSelection.Password, m_userSelection.DBSource, m_userSelection.UserName)

        Return m_ActiveConnection.ExtractDataView(l_Query)
    End Function

    ''' <summary>
    ''' Returns data values with indicator, time, area, source classification, subgroup and unit
    ''' names for the given IUS ids. sIUSNIDS is always placed inside IN (...), so callers must pass
    ''' at least one id. The other filters are added only when their arguments are non-empty.
    ''' </summary>
    Public Function DPP_GetData(ByVal sIUSNIDS As String, Optional ByVal sTimeperiodNids As String = "", Optional ByVal sAreaIds As String = "", Optional ByVal sTime1 As String = "", Optional ByVal sTime2 As String = "", Optional ByVal bOrderByTimePeriodDesc As Boolean = True) As DataView
        Dim l_Query As String
        l_Query = "SELECT  D.Data_Value,D.IUSNID,I.Indicator_Name,D.TimePeriod_NId,T.TimePeriod,D.Area_Nid,A.Area_Name,IC.IC_Name,S.Subgroup_val,U.Unit_Name,A.Area_Id " & _
                        " FROM " & m_userSelection.DataPrefix & "Data D," & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A, " & _
                        m_userSelection.DataPrefix & "TimePeriod T," & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC," & _
                        m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S, " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS, " & _
                        m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U " & _
                        " WHERE  D.Area_Nid=A.Area_Nid AND S.Subgroup_Val_NId = IUS.Subgroup_Val_NId AND IUS.IUSNId = D.IUSNID " & _
                        "And I.Indicator_NId = IUS.Indicator_NId  And U.Unit_NId = IUS.Unit_NId AND D.TimePeriod_Nid=T.TimePeriod_Nid AND D.Source_Nid=IC.IC_Nid AND " & _
                        " D.IUSNID IN (" & sIUSNIDS & ")"
        If sTimeperiodNids.Length > 0 Then
            l_Query = l_Query & " AND D.Timeperiod_NId in (" & sTimeperiodNids & ")"
        End If

        ' A range is applied only when both bounds are given. Single quotes are doubled so a quote
        ' stays inside the literal, for example O'X becomes 'O''X'. BETWEEN includes both ends and
        ' compares the stored TimePeriod values.
        If sTime1.Length > 0 And sTime2.Length > 0 Then
            l_Query = l_Query & " AND T.Timeperiod Between '" & sTime1.Replace("'", "''") & "' AND '" & sTime2.Replace("'", "''") & "'"
        End If


        ' Unlike the other filters, areas are matched on Area_Id rather than Area_Nid.
        If sAreaIds.Length > 0 Then
            l_Query = l_Query & " AND A.Area_Id in (" & sAreaIds & ")"
        End If

        ' By default, time periods run newest first within each indicator name.
        If bOrderByTimePeriodDesc Then
            l_Query = l_Query & " ORDER BY I.Indicator_Name,T.TimePeriod desc"
        Else
            l_Query = l_Query & " ORDER BY I.Indicator_Name,T.TimePeriod Asc"
        End If

        m_ActiveConnection.Dispose()
        m_ActiveConnection = Nothing

        m_ActiveConnection = New DataBase(m_userSelection.ServerType, m_userSelection.DbName, m_userSelection.Password, m_userSelection.DBSource, m_userSelection.UserName)

        Return m_ActiveConnection.ExtractDataView(l_Query)
    End Function

    ''' <summary>
    ''' Looks up the NId for each given time period text, returning both columns so callers can
    ''' match text to id. The list goes into IN (...) as given, so each item must be a literal
    ''' matching the TimePeriod column.
    ''' </summary>
    Public Function DPP_GetTimeNids(ByVal sTimePeriods As String) As DataView
        Dim l_Query As String
        l_Query = "SELECT  T.TimePeriod_Nid,T.TimePeriod" & _
                        " FROM " & m_userSelection.DataPrefix & "TimePeriod T" & _
                        " WHERE  T.TimePeriod IN (" & sTimePeriods & ")"

        m_ActiveConnection.Dispose()
        m_ActiveConnection = Nothing

        m_ActiveConnection = New DataBase(m_userSelection.ServerType, m_userSelection.DbName, m_userSelection.Password, m_userSelection.DBSource, m_userSelection.UserName)

        Return m_ActiveConnection.ExtractDataView(l_Query)
    End Function

#End Region

End Class
