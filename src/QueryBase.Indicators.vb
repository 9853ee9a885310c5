Imports DI5_DB

''' ------------------------------------------------------------------------------------------
''' <summary>
''' Querybase class is using in query files for executing Different metheds in 
''' Indicator,IC,Time,Area.
''' </summary>
''' <remarks>For changing the database connection</remarks>
'''----------------------------------------------------------------------------------	
Partial Public Class QueryBase


    Implements IDisposable


#Region "Member variables"
    ''' <summary>
    ''' Connection that Indicator_GetTreeView uses to open a forward-only reader directly. The other
    ''' queries here go through ExtractDataView instead.
    ''' </summary>
    Private m_ActiveConnection As DataBase

    ''' <summary>
    ''' Depth figure written by Indicator_GetTreeView after each call. It holds the largest number
    ''' of label segments found on any parent row, so a three-level tree such as A &gt; B &gt; C
    ''' stores 2, and a list with only roots stores 0. It is overwritten on every call, so read it
    ''' right after the tree view is built.
    ''' </summary>
    Protected m_TreeLevel As Int32


#End Region '/Member variables

#Region "Methods"

    ''' -------------------------------------------------------------------
    ''' <summary>
    ''' this function returns the selected indicator's data as IndicatorID, 
    ''' name of indicator, 
    ''' IUSNID and list of selected classifications.
    ''' </summary>
    ''' <param name="p_IndicatorNIds">comma separated values of 
    '''     selected indicators.</param>
    ''' <param name="p_Subgroup_NIds">comma separated values of 
    '''     selected subgroups.</param>
    ''' <param name="p_UnitNid">unit nid, used when greater than zero</param>
    ''' <returns>DataView</returns>
    ''' <remarks></remarks>
    Public Function Indicator_GetIUSSelections(ByVal p_IndicatorNIds As String, _
                                               ByVal p_Subgroup_NIds As String, _
                                               Optional ByVal p_UnitNid As Integer = -1) As DataView

        ' Both branches below join the Data table, so only indicator, unit and subgroup
        ' combinations that have at least one data row are returned. Joining the classification
        ' tables keeps only IUS rows linked to some classification. DISTINCT removes the repeats
        ' caused by many data rows or classifications.
        Dim strSQL As String

        ' With the default p_UnitNid of -1, or with 0, the second branch runs. Any positive unit
        ' switches to a subgroup-only result for that unit, and p_Subgroup_NIds is then not used
        ' at all.
        If p_UnitNid > 0 Then
            ' Returns just the three subgroup columns. p_IndicatorNIds is pasted into IN (...) as
            ' it stands, so callers must pass a non-empty comma-separated list of numbers, for
            ' example "4,7".
            strSQL = "SELECT DISTINCT S.Subgroup_Val_NId,S.Subgroup_Val,S.Subgroup_Val_Global " + _
                        "FROM " & m_userSelection.DataPrefix & "Subgroup_vals" & m_userSelection.DefaultLanguage & " S," & _
                        m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," & _
                        m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & _
                        m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS, " & _
                        m_userSelection.DataPrefix & "Indicator_Classifications_IUS CIUS," & _
                        m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC," & _
                        m_userSelection.DataPrefix & "Data D WHERE " + _
                        "D.IUSNid=IUS.IUSNID AND I.Indicator_NId = IUS.Indicator_NId And " & _
                        "IUS.IUSNId = CIUS.IUSNID AND  CIUS.IC_NId = IC.IC_NId AND " & _
                        "IUS.Unit_NID=U.UNit_NId AND IUS.Subgroup_Val_Nid=S.Subgroup_Val_Nid AND " & _
                        "IUS.Indicator_NId in (" & p_IndicatorNIds & ") AND U.Unit_NId=" & p_UnitNid


        Else
            ' Full IUS detail for the given indicators, limited to the subgroups passed in
            ' p_Subgroup_NIds. Both lists go into IN clauses unchanged and must be non-empty.
            strSQL = "SELECT DISTINCT I.Indicator_NId,I.Indicator_Name,I.Indicator_Global," + _
                        "IUS.IUSNId,U.Unit_NId,U.Unit_Name,U.Unit_Global,S.Subgroup_Val_NId,S.Subgroup_Val,S.Subgroup_Val_Global " + _
                        "FROM " & m_userSelection.DataPrefix & "Subgroup_vals" & m_userSelection.DefaultLanguage & " S," & _
                        m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," & _
                        m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & _
                        m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS, " & _
                        m_userSelection.DataPrefix & "Indicator_Classifications_IUS CIUS," & _
                        m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC ," & _
                        m_userSelection.DataPrefix & "Data D WHERE " + _
                        "D.IUSNid=IUS.IUSNID AND I.Indicator_NId = IUS.Indicator_NId And " & _
                        "IUS.IUSNId = CIUS.IUSNID AND  CIUS.IC_NId = IC.IC_NId AND " & _
                        "IUS.Unit_NID=U.UNit_NId AND IUS.Subgroup_Val_Nid=S.Subgroup_Val_Nid AND " & _
                        "IUS.Indicator_NId in (" & p_IndicatorNIds & ") AND S.Subgroup_Val_NId in (" & p_Subgroup_NIds & ")"
        End If

        ' The shared user selection narrows the result further. When ShowIUS is set, Indicators
        ' holds IUS NIds and is matched on D.IUSNID. Otherwise it holds indicator NIds and is
        ' matched on I.Indicator_NId.
        If m_userSelection.Indicators.Length > 0 Then
            If m_userSelection.ShowIUS Then
                strSQL &= " AND D.IUSNID IN (" & m_userSelection.Indicators & ")"
            Else
                strSQL &= " AND I.Indicator_NId IN (" & m_userSelection.Indicators & ")"
            End If
        End If

        ' Area and time filters apply only when those selections are non-empty. An empty selection
        ' means no restriction rather than no rows.
        If m_userSelection.Areas.Length > 0 Then
            strSQL &= " AND D.Area_Nid IN (" & m_userSelection.Areas & ")"
        End If

        If m_userSelection.Time.Length > 0 Then
            strSQL &= " AND D.TimePeriod_NID IN (" & m_userSelection.Time & ")"
        End If

        Return ExtractDataView(strSQL)

    End Function

    ''' ------------------------------------------------------------------------
    ''' <summary>
    '''     this function returns the selected indicator's data as IndicatorID, 
    '''         name of indicator, subgroup val nid and name. 
    ''' </summary>
    ''' <param name="ShowSubgroup"></param>
    ''' <returns>DataView</returns>
    ''' <remarks> 
    ''' Uses the Source_NId instead of the IC_Nid
    ''' </remarks>
    ''' -------------------------------------------------------------------------
    Public Function Indicator_Subgroup_Selected(Optional ByVal ShowSubgroup As Boolean = True) As DataView

        ' Rows come from the Data table joined to Area and TimePeriod, so a combination is listed
        ' only if its data row points at an existing area and time period. D.Source_NId is joined
        ' to IC.IC_NId, so only data whose source appears in the classification table counts.
        Dim Sql As String

        'To return the indicators even if subgroup is not present.
        If ShowSubgroup Then
            Sql = "SELECT DISTINCT I.Indicator_NId,I.Indicator_Name, I.Indicator_Global," + _
                "S.Subgroup_Val_NId,S.Subgroup_Val,S.Subgroup_Val_Global,IUS.IUSNId " + _
                "FROM " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC," & _
                m_userSelection.DataPrefix & "Data D," & _
                m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S," & _
                m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & _
                m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & _
                m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A," & _
                m_userSelection.DataPrefix & "TimePeriod T WHERE " + _
                " D.IUSNID = IUS.IUSNId" + _
                " AND D.Timeperiod_Nid=T.TimePeriod_Nid AND D.Area_Nid=A.Area_Nid " + _
                "AND D.Source_NId=IC.IC_NId AND IUS.Indicator_NId=I.Indicator_NId" + _
                " AND IUS.Subgroup_Val_NId=S.Subgroup_Val_NId"

            ' Deleted subgroups are excluded in one of two ways. With FilterBySubgroup set,
            ' SubgroupDeleted is turned into a plain NId list and matched on the subgroup alone.
            ' Otherwise each row builds a text key of indicator NId, underscore and subgroup NId,
            ' so indicator 12 with subgroup 3 gives "12_3", and that key is compared against a
            ' quoted list. SubgroupDeleted must use whichever form the current FilterBySubgroup
            ' setting expects.
            If m_userSelection.SubgroupDeleted.Length > 0 Then
                'If Filtering should be applied for deleted subgroups then 
                'Condition should come as "AND IUS.Subgroup_Val_NId NOT IN (" and not IUS.Subgroup_Val_NId + "_" + IUS.IndicatorNId NOT IN(". 
                'Hence as per current situation where both fashions are used for different functionalities, 
                'we need to see what is needed for Deleted items also and after this, 
                'this code must be verified on the basis that how the deleted items are compared in all queries.
                If m_userSelection.FilterBySubgroup Then
                    Sql += " AND IUS.Subgroup_Val_NId NOT IN (" & ToNIdList(m_userSelection.SubgroupDeleted) & ")"

                Else
                    ' TypeCastToString is given the server type so the numeric columns become text
                    ' before the '+' concatenation. Without that cast, '+' would try to add the
                    ' two numbers.
                    Sql += " AND " & DataBase.TypeCastToString("IUS.Indicator_NId", m_userSelection.ServerType) + " + '_' + " & DataBase.TypeCastToString("IUS.Subgroup_Val_NId", m_userSelection.ServerType) & " NOT IN (" & ToQuotedList(m_userSelection.SubgroupDeleted) & ")"

                End If
            End If
        Else
            ' Indicator-only variant with the same joins as above. The deleted-subgroup filter is
            ' not applied here.
            Sql = "SELECT DISTINCT I.Indicator_NId,I.Indicator_Name, I.Indicator_Global " & _
               "FROM " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC," & _
               m_userSelection.DataPrefix & "Data D," & _
               m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & _
               m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & _
               m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A," & _
               m_userSelection.DataPrefix & "TimePeriod T WHERE " + _
               " D.IUSNID = IUS.IUSNId" + _
               " AND D.Timeperiod_Nid=T.TimePeriod_Nid AND D.Area_Nid=A.Area_Nid " + _
               "AND D.Source_NId=IC.IC_NId AND IUS.Indicator_NId=I.Indicator_NId"
        End If

        ' The indicator, area and time filters are appended after either branch, so they hold
        ' whether or not subgroups are shown.
        If m_userSelection.Indicators.Length > 0 Then
            ' If showIUS is false then use IUS.Indicator_NId 
            ' instead of D.IUSNid to get more Subgroups associated with indicator

            If Not m_userSelection.ShowIUS Then
                Sql &= " AND IUS.Indicator_Nid in (" & m_userSelection.Indicators & ") "
            Else
                Sql &= " AND D.IUSNID in (" & m_userSelection.Indicators & ")"
            End If
        End If

        If m_userSelection.Areas.Length > 0 Then
            Sql &= " AND D.Area_NId in (" & m_userSelection.Areas & ")"
        End If

        If m_userSelection.Time.Length > 0 Then
            Sql &= " AND D.Timeperiod_NId in (" & m_userSelection.Time & ")"
        End If

        ' Sorting comes last so that every filter sits inside the WHERE clause before ORDER BY.
        Sql = Sql & " ORDER BY I.Indicator_Name"

        Return ExtractDataView(Sql)

    End Function

    ''' <summary>
    ''' Same query shape as IC_Selected, but the indicator NIds come from the argument instead of
    ''' the user selection, and ShowIUS is ignored.
    ''' </summary>
    <Obsolete()> _
    Public Function Distinct_IC(ByVal IndicatorNId As String, Optional ByVal iIC_Type As Int32 = 0) As DataView

        Dim strIC_Type As String, Sql As String
        ' strIC_Type starts as Nothing, and VB treats Nothing as an empty string when
        ' concatenating. A type that matches no case therefore leaves the filter as IC_Type=''.
        Select Case iIC_Type
            Case ClassificationType.Sector
                strIC_Type += "SC"
            Case ClassificationType.Goal
                strIC_Type += "GL"
            Case ClassificationType.CF
                strIC_Type += "CF"
            Case ClassificationType.Theme
                strIC_Type += "TH"
            Case ClassificationType.Source
                strIC_Type += "SR"
            Case ClassificationType.Institution
                strIC_Type += "IT"
            Case ClassificationType.Convention
                strIC_Type += "CN"

        End Select


        ' A classification is returned only when it is linked through
        ' Indicator_Classifications_IUS to an IUS of one of the given indicators. IndicatorNId
        ' must be a non-empty comma-separated list.
        Sql = "SELECT DISTINCT IC.IC_Name, IC.IC_NId, IC.IC_Parent_NId, IC_GId FROM " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup  IUS, " & _
                            m_userSelection.DataPrefix & "Indicator_Classifications_IUS IC_IUS, " & _
                            m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC WHERE " & _
                            "IUS.IUSNId = IC_IUS.IUSNId AND " & _
                            "IC_IUS.IC_NId = IC.IC_NId AND IC.IC_Type='" & strIC_Type & _
                            "' AND IUS.Indicator_NId IN (" & IndicatorNId & ")"

        Return ExtractDataView(Sql)

    End Function
    ''' -----------------------------------------------------------------------------------------------
    ''' <summary>
    '''     This function gets the data of selected indicators for given Unit,Subgroup & Time.
    ''' </summary>
    ''' <returns>[Dataview]</returns>
    ''' -----------------------------------------------------------------------------------------------
    Public Function Indicator_GetSelections(Optional ByVal p_Selections As String = "", Optional ByVal bApplySorting As Boolean = True) As DataView
        ' p_Selections, when non-empty, takes the place of the user's indicator selection. This
        ' lets callers query an explicit list without changing m_userSelection.
        Dim Sql As String
        Dim strSelectedIUSNids As String

        ' An empty p_Selections together with an empty user selection leaves nothing inside the IN
        ' clause, so callers should make sure one of them is set.
        If p_Selections.Length > 0 Then
            strSelectedIUSNids = p_Selections
        Else
            strSelectedIUSNids = m_userSelection.Indicators
        End If

        'This changes is done to filter the Indicator's data IUSNId wise
        If m_userSelection.ShowIUS Then
            ' In IUS mode the list is matched on IUS.IUSNId and the full indicator, unit and
            ' subgroup detail is returned. This query does not join the Data table, so IUS rows
            ' are returned whether or not they have data, as long as they are classified.
            Sql = "SELECT DISTINCT I.Indicator_NId,I.Indicator_Name,I.Indicator_Global,I.Indicator_Gid,IUS.IUSNId,U.Unit_NId,U.Unit_Name,U.Unit_Global,U.Unit_Gid,S.Subgroup_Val_NId,S.Subgroup_Val,S.Subgroup_Val_Global,S.Subgroup_Val_Gid  " + _
                    "FROM " & m_userSelection.DataPrefix & "Subgroup_vals" & m_userSelection.DefaultLanguage & " S," & _
                    m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," & _
                    m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & _
                    m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS, " & _
                    m_userSelection.DataPrefix & "Indicator_Classifications_IUS CIUS," & _
                    m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC WHERE " + _
                    "I.Indicator_NId = IUS.Indicator_NId And " & _
                    "IUS.IUSNId = CIUS.IUSNID AND  CIUS.IC_NId = IC.IC_NId AND " & _
                    "IUS.Unit_NID=U.UNit_NId AND IUS.Subgroup_Val_Nid=S.Subgroup_Val_Nid AND " & _
                    "IUS.IUSNId in (" & strSelectedIUSNids & ")"

        Else

            ' Without IUS mode the same list is matched on IUS.Indicator_NId, and only the
            ' indicator columns come back, one row per indicator thanks to DISTINCT.
            Sql = "SELECT DISTINCT I.Indicator_NId,I.Indicator_Name,I.Indicator_Global,I.Indicator_Gid FROM " & _
                m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & _
                m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS, " & _
                m_userSelection.DataPrefix & "Indicator_Classifications_IUS CIUS," & _
                m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC WHERE " + _
                "I.Indicator_NId = IUS.Indicator_NId And " & _
                "IUS.IUSNId = CIUS.IUSNID AND  CIUS.IC_NId = IC.IC_NId AND " & _
                "IUS.Indicator_NId in (" & strSelectedIUSNids & ")"
        End If
        ' Callers that impose their own order can pass bApplySorting = False and skip the ORDER
        ' BY.
        If bApplySorting Then
            Sql &= " ORDER BY I.Indicator_Name"
        End If
        Return ExtractDataView(Sql)

    End Function

    ''' --------------------------------------------------------------------------------------
    ''' <summary>
    ''' Gets the Children of each IC_NId
    ''' </summary>
    ''' <param name="p_Classification"> </param>
    ''' <param name="p_ParentNId"> </param>
    ''' <returns> </returns>
    ''' <remarks> 
    ''' </remarks>
    ''' ------------------------------------------------------------------------------------
    Public Function Indicator_GetTreeNodes(ByVal p_Classification As Int32, ByVal p_ParentNId As Int32) As DataView

        ' Returns the direct children of p_ParentNId within one classification type, sorted by
        ' name. A tree is expanded one level per call by passing each returned IC_NID back in as
        ' the next parent.
        Dim Sql As String

        ' Get the type...
        Sql = "SELECT A.IC_NID,A.IC_Name,A.IC_GLOBAL ,A.IC_GId FROM " & _
                m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " A WHERE A.IC_Parent_NID=" & p_ParentNId & "  AND A.IC_Type='"
        ' The two-letter type code is written between the quote opened in the query text above and
        ' the quote closed in the next statement. A classification value that matches no case
        ' leaves IC_Type='' in the query.
        Select Case p_Classification
            Case ClassificationType.Sector
                Sql += "SC"
            Case ClassificationType.CF
                Sql += "CF"
            Case ClassificationType.Convention
                Sql += "CN"
            Case ClassificationType.Goal
                Sql += "GL"
            Case ClassificationType.Institution
                Sql += "IT"
            Case ClassificationType.Source
                Sql += "SR"
            Case ClassificationType.Theme
                Sql += "TH"
        End Select

        Sql = Sql & "' ORDER BY A.IC_Name"
        Return ExtractDataView(Sql)

    End Function

    ''' --------------------------------------------------------------------------------------
    ''' <summary>
    '''     Creates a dataview of those indicatortypes that have indicators associated.
    ''' </summary>
    ''' <param name="p_ClassificationType"></param>
    ''' <returns>[dataview] as per the classification type passed</returns>
    ''' <remarks></remarks>
    ''' --------------------------------------------------------------------------------------
    Public Function Indicator_GetTreeView(ByVal p_ClassificationType As Int32) As DataView

        ' Builds the whole classification tree of one type as a flat table. Each row's LABEL holds
        ' its full path, with names joined by the "{[~-~]}" separator. LEVEL holds the IC_NId of
        ' the row's top-level ancestor.
        Dim strIC_Type As String
        Dim m_Datatable As DataTable

        Select Case p_ClassificationType
            Case ClassificationType.CF
                strIC_Type = "CF"
            Case ClassificationType.Convention
                strIC_Type = "CN"
            Case ClassificationType.Goal
                strIC_Type = "GL"
            Case ClassificationType.Institution
                strIC_Type = "IT"
            Case ClassificationType.Sector
                strIC_Type = "SC"
            Case ClassificationType.Source
                strIC_Type = "SR"
            Case ClassificationType.Theme
                strIC_Type = "TH"
        End Select


        ' ID is made the unique primary key, so a repeated IC_NId from the reader makes Rows.Add
        ' throw.
        m_Datatable = New DataTable()

        Dim p_lKey(0) As DataColumn
        Dim lTempArray() As String
        Dim iPos As Int32
        Dim m_NewNode As DataRow
        Dim m_DataRows() As DataRow
        With m_Datatable
            p_lKey(0) = .Columns.Add("ID", GetType(Int32))
            p_lKey(0).Unique = True
            .PrimaryKey = p_lKey
            .Columns.Add("LABEL", GetType(String))
            ' As we make the local data table programe for the tree view to work make an additional 
            ' column that store the proper buld col.
            .Columns.Add("LEVEL", GetType(Int32))
        End With

        ' The reader is late bound through Object, so Read, Item and Close are resolved at run
        ' time. Item(0) is IC_NId, Item(1) is IC_Parent_NID and Item(2) is IC_Name, in the order
        ' of the SELECT.
        Dim dataReader As Object
        iPos = 0

        ' The ORDER BY on IC_Parent_nid decides whether a parent row is already in the table when
        ' its children are read. A child is attached only if a row with its parent NId was added
        ' earlier in the loop.
        dataReader = m_ActiveConnection.ExecuteReader("SELECT IC_Nid,IC_Parent_NID,IC_Name From " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " WHERE Ic_Type='" & strIC_Type & "' ORDER BY IC_Parent_nid,IC_NAME", CommandBehavior.Default)
        'First we make the datatable
        While (dataReader.Read)
            m_NewNode = m_Datatable.NewRow
            ' Looks up the parent among the rows added so far. If nothing is found, the current
            ' row is treated as a root.
            m_DataRows = m_Datatable.Select("ID=" & dataReader.Item(1).ToString)
            m_NewNode.Item("ID") = dataReader.Item(0)
            ' Worked example: root 1 "Health" gets LABEL "Health" and LEVEL 1. Its child 5
            ' "Nutrition" finds parent 1, gets LABEL "Health{[~-~]}Nutrition" and copies LEVEL 1.
            ' iPos becomes 1, because the parent label had one segment.
            If m_DataRows.Length > 0 Then
                lTempArray = Split(m_DataRows(0)("LABEL").ToString(), "{[~-~]}")
                ' iPos keeps the largest segment count seen on any parent label. It becomes
                ' m_TreeLevel at the end.
                If iPos < lTempArray.Length Then
                    iPos = lTempArray.Length
                End If
                m_NewNode("LABEL") = m_DataRows(0)("LABEL").ToString() & "{[~-~]}" & dataReader.Item(2).ToString
                m_NewNode("LEVEL") = m_DataRows(0)("LEVEL")
            Else
                ' Root rows use their own NId as LEVEL, and every descendant copies it down. LEVEL
                ' therefore groups rows by their top-level ancestor rather than counting depth.
                m_NewNode.Item("LABEL") = dataReader.Item(2)
                m_NewNode.Item("LEVEL") = dataReader.Item(0)
            End If
            m_Datatable.Rows.Add(m_NewNode)
        End While

        ' AcceptChanges marks the freshly added rows as unchanged, so the returned view carries no
        ' pending-add state.
        m_Datatable.AcceptChanges()

        ' The reader is closed only after the loop completes. An exception thrown inside the loop
        ' skips this Close.
        dataReader.Close()
        lTempArray = Nothing
        dataReader = Nothing

        ' Sorting on the full path places each parent before its descendants, because a label is a
        ' prefix of its children's labels and a shorter prefix sorts first.
        m_Datatable.DefaultView.Sort = "LABEL"
        m_TreeLevel = iPos


        Return m_Datatable.DefaultView

    End Function

    '''' -------------
    '''' Storing the querries for the Caseflow manager
    '''' -------------
    Public Function Get_IC_CF() As DataView
        ' Returns the CF_FlowChart column of every row, with no filtering or ordering.
        Return ExtractDataView("SELECT CF_FlowChart FROM " & m_userSelection.DataPrefix & "CF_FlowChart")

    End Function

    ''' -------------------------------------------------------------------------
    ''' <summary>
    '''     this function returns the DISTINCT classifications like CF, SC, GL..
    '''     acronymns are same as in database.
    ''' </summary>
    ''' <param name="p_ClassificationType">classification type number</param>
    ''' <returns>dataview</returns>
    ''' <remarks> 
    ''' </remarks>
    ''' -------------------------------------------------------------------------
    Public Function IC_GetDistinct(ByVal p_ClassificationType As Int32) As DataView

        ' Unlike IC_Selected, this lists every classification of the type, including those with no
        ' linked indicators. It returns parent NIds so callers can build the hierarchy themselves.
        Dim strIC_Type As String, strSQL As String

        ' strIC_Type remains Nothing for an unmatched type, which concatenates as empty and gives
        ' IC_Type=''.
        Select Case p_ClassificationType
            Case ClassificationType.CF
                strIC_Type = "CF"
            Case ClassificationType.Convention
                strIC_Type = "CN"
            Case ClassificationType.Goal
                strIC_Type = "GL"
            Case ClassificationType.Institution
                strIC_Type = "IT"
            Case ClassificationType.Sector
                strIC_Type = "SC"
            Case ClassificationType.Source
                strIC_Type = "SR"
            Case ClassificationType.Theme
                strIC_Type = "TH"
        End Select

        strSQL = "SELECT IC_NId, IC_Parent_NID, IC_Name,IC_GId,IC_Global FROM " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " WHERE IC_Type='" & _
        strIC_Type & "' ORDER BY IC_NAME"
        Return ExtractDataView(strSQL)

    End Function
    '''' -------------
    '''' Shows trees that have an 
    '''' indicator associated with them.
    '''---------------
    Public Function IC_Selected(ByVal p_ClassificationType As Int32) As DataView

        ' Lists the classifications of one type that are linked to at least one IUS. When the user
        ' has selected indicators, the list is narrowed to classifications linked to those
        ' indicators or IUS.
        Dim Sql As String
        Dim l_TypeOfClassification As String = ""

        Select Case p_ClassificationType
            Case ClassificationType.Sector
                l_TypeOfClassification += "SC"
            Case ClassificationType.Goal
                l_TypeOfClassification += "GL"
            Case ClassificationType.CF
                l_TypeOfClassification += "CF"
            Case ClassificationType.Theme
                l_TypeOfClassification += "TH"
            Case ClassificationType.Source
                l_TypeOfClassification += "SR"
            Case ClassificationType.Institution
                l_TypeOfClassification += "IT"
            Case ClassificationType.Convention
                l_TypeOfClassification += "CN"

        End Select

        Sql = "SELECT DISTINCT IC.IC_Name, IC.IC_NId, IC.IC_Parent_NId, IC_GId FROM " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup  IUS, " & _
                            m_userSelection.DataPrefix & "Indicator_Classifications_IUS IC_IUS, " & _
                            m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC WHERE " & _
                            "IUS.IUSNId = IC_IUS.IUSNId AND " & _
                            "IC_IUS.IC_NId = IC.IC_NId AND IC.IC_Type='" & l_TypeOfClassification & "'"

        ' Without an indicator selection, every classification of the type that has any IUS link
        ' is returned.
        If m_userSelection.Indicators.Length > 0 Then
            If Not m_userSelection.ShowIUS Then
                Sql &= " AND  IUS.Indicator_NId IN (" & m_userSelection.Indicators & ") "
            Else
                Sql &= " AND  IUS.IUSNID in (" & m_userSelection.Indicators & ")"
            End If
        End If

        Return ExtractDataView(Sql)

    End Function
    '-------------
    'For getting Element on the bases of Name,GUID OR ID 
    '-------------
    Public Function GetElementDetails(ByVal sSearchValue As String, ByVal iSearchType As Int32, ByVal iSearchElement As Int32) As DataView
        'Parameters: sSearchValue    : search reultes for which element value
        '            iSearchType     : how to search like on gui or name
        '            iSearchElement  : what elemet to search like IUS,Area,Indicator...
        Dim Sql As String = ""
        ' Builds a lookup against one master table (indicators, subgroups or units), with the
        ' column chosen by iSearchType. Only those three element types produce a query, and the
        ' same holds in the overload below.
        Select Case iSearchElement
            Case SelectionType.Indicator
                'Indicators...   Added Global column
                Sql = "SELECT Indicator_NId, Indicator_Name, Indicator_GId, Indicator_Global FROM " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage

                ' Text values go through SqlText, which doubles single quotes, so a name such as
                ' O'Brien is sent as O''Brien. NId values go through SqlNumber, which throws for
                ' non-numeric input instead of returning an empty result.
                Select Case iSearchType
                    Case SearchType.GUID
                        'Search with GId
                        Sql = Sql & " WHERE Indicator_GId='" & SqlText(sSearchValue) & "'"
                    Case SearchType.NId
                        'Search with NId 
                        Sql = Sql & " WHERE Indicator_NId=" & SqlNumber(sSearchValue) & ""
                    Case SearchType.Name
                        'Seach with Indicator Name
                        Sql = Sql & " WHERE Indicator_Name='" & SqlText(sSearchValue) & "'"
                End Select

            Case SelectionType.Subgroup
                'Subgroups...
                Sql = "SELECT Subgroup_Val_NId, Subgroup_Val, Subgroup_Val_GId, Subgroup_Val_Global FROM " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage

                Select Case iSearchType
                    Case SearchType.GUID
                        'Search with GId
                        Sql = Sql & " WHERE Subgroup_Val_GId='" & SqlText(sSearchValue) & "'"
                    Case SearchType.NId
                        'Search with NId 
                        Sql = Sql & " WHERE Subgroup_Val_NId=" & SqlNumber(sSearchValue) & ""
                    Case SearchType.Name
                        'Seach with Subgroup Value
                        Sql = Sql & " WHERE Subgroup_Val='" & SqlText(sSearchValue) & "'"
                End Select

            Case SelectionType.Units
                'Units...
                Sql = "SELECT Unit_NId, Unit_Name, Unit_GId, Unit_Global FROM " & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage

                Select Case iSearchType
                    Case SearchType.GUID
                        'Search with GId
                        Sql = Sql & " WHERE Unit_GId='" & SqlText(sSearchValue) & "'"
                    Case SearchType.NId
                        'Search with NId 
                        Sql = Sql & " WHERE Unit_NId=" & SqlNumber(sSearchValue) & ""
                    Case SearchType.Name
                        'Seach with Unit Name
                        Sql = Sql & " WHERE Unit_Name='" & SqlText(sSearchValue) & "'"
                End Select


        End Select
        Return ExtractDataView(Sql)
    End Function
    '''' For Handling Comma Separated value for IN Clause
    '''' 
    Public Function GetElementDetails(ByVal p_SearchValue As String, _
                                    ByVal p_SearchType As SearchType, _
                                    ByVal p_SearchElement As SelectionType, _
                                    ByVal p_UseInClause As Boolean) As DataView

        'Parameters: p_SearchValue    : search reultes for which element value
        '            p_SearchType     : how to search like on gui or name
        '            p_SearchElement  : what elemet to search like IUS,Area,Indicator...
        Dim Sql As String = ""
        ' Same lookup as the overload above, but with p_UseInClause set the search value is pasted
        ' into IN (...) without SqlText or SqlNumber. The caller must supply a ready-made list,
        ' with GIds and names already quoted, for example "'a','b'", and NIds as "3,9".
        Select Case p_SearchElement
            Case SelectionType.Indicator
                'Indicators...   Added Global column
                Sql = "SELECT Indicator_NId, Indicator_Name, Indicator_GId, Indicator_Global FROM " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage

                ' With p_UseInClause False, each branch behaves exactly like the first
                ' GetElementDetails overload.
                Select Case p_SearchType
                    Case SearchType.GUID
                        'Search with GId
                        If p_UseInClause Then
                            Sql = Sql & " WHERE Indicator_GId in (" & p_SearchValue & ")"
                        Else
                            Sql = Sql & " WHERE Indicator_GId='" & SqlText(p_SearchValue) & "'"
                        End If

                    Case SearchType.NId
                        'Search with NId 
                        If p_UseInClause Then
                            Sql = Sql & " WHERE Indicator_NId in (" & p_SearchValue & ")"
                        Else
                            Sql = Sql & " WHERE Indicator_NId=" & SqlNumber(p_SearchValue) & ""
                        End If

                    Case SearchType.Name
                        'Seach with Indicator Name
                        If p_UseInClause Then
                            Sql = Sql & " WHERE Indicator_Name in (" & p_SearchValue & ")"
                        Else
                            Sql = Sql & " WHERE Indicator_Name='" & SqlText(p_SearchValue) & "'"
                        End If
                End Select

            Case SelectionType.Subgroup
                'Subgroups...
                Sql = "SELECT Subgroup_Val_NId, Subgroup_Val, Subgroup_Val_GId, Subgroup_Val_Global FROM " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage

                Select Case p_SearchType
                    Case SearchType.GUID
                        'Search with GId
                        If p_UseInClause Then
                            Sql = Sql & " WHERE Subgroup_Val_GId IN (" & p_SearchValue & ")"
                        Else
                            Sql = Sql & " WHERE Subgroup_Val_GId='" & SqlText(p_SearchValue) & "'"
                        End If

                    Case SearchType.NId
                        'Search with NId 

                        If p_UseInClause Then
                            Sql = Sql & " WHERE Subgroup_Val_NId in (" & p_SearchValue & ")"
                        Else
                            Sql = Sql & " WHERE Subgroup_Val_NId=" & SqlNumber(p_SearchValue) & ""
                        End If

                    Case SearchType.Name
                        'Seach with Subgroup Value
                        If p_UseInClause Then
                            Sql = Sql & " WHERE Subgroup_Val in (" & p_SearchValue & ")"
                        Else
                            Sql = Sql & " WHERE Subgroup_Val='" & SqlText(p_SearchValue) & "'"
                        End If
                End Select

            Case SelectionType.Units
                'Units...
                Sql = "SELECT Unit_NId, Unit_Name, Unit_GId, Unit_Global FROM " & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage

                Select Case p_SearchType
                    Case SearchType.GUID
                        'Search with GId
                        If p_UseInClause Then
                            Sql = Sql & " WHERE Unit_GId IN (" & p_SearchValue & ")"
                        Else
                            Sql = Sql & " WHERE Unit_GId='" & SqlText(p_SearchValue) & "'"
                        End If
                    Case SearchType.NId
                        'Search with NId 
                        If p_UseInClause Then
                            Sql = Sql & " WHERE Unit_NId IN (" & p_SearchValue & ")"
                        Else
                            Sql = Sql & " WHERE Unit_NId=" & SqlNumber(p_SearchValue) & ""
                        End If
                    Case SearchType.Name
                        'Seach with Unit Name
                        If p_UseInClause Then
                            Sql = Sql & " WHERE Unit_Name IN (" & p_SearchValue & ")"
                        Else
                            Sql = Sql & " WHERE Unit_Name='" & SqlText(p_SearchValue) & "'"
                        End If
                End Select

        End Select


        Return ExtractDataView(Sql)

    End Function

    ''' -------------------------------------------------------------------------
    ''' <summary>
    '''     this function gives the units along with UNIT_NID on the basis of passed
    '''     unit nids.
    ''' </summary>
    ''' <param name="p_Selections">comma separated list of Unit nids</param>
    ''' <returns>dataview</returns>
    ''' <remarks>passed comma separated</remarks>
    ''' -------------------------------------------------------------------------
    Public Function Unit_Get(Optional ByVal p_Selections As String = "") As DataView
        ' With no selections every unit is returned. Otherwise the comma-separated NIds are
        ' matched as given. The result is sorted by name either way.
        Dim Sql As String = "SELECT Unit_NID,Unit_Name,Unit_Global,Unit_GId FROM " & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage


        If p_Selections.Length > 0 Then
            Sql += " WHERE Unit_NID IN (" & p_Selections & ") "
        End If

        Sql &= " ORDER BY Unit_Name"
        Return ExtractDataView(Sql)


    End Function

    ' If p_Selections is empty then all the subgroup_vals will be returned

    ''' -----------------------------------------------------------------------------------------------
    ''' <summary>
    '''     this function gives the Subgroup_Val along with Subgroup_Val_NID on the 
    '''     basis of passed subgroup nid.
    ''' </summary>
    ''' <param name="p_Selections"></param>
    ''' <returns>dataview</returns>
    ''' <remarks>p_Selections contains comma separated Subgroup_val nids</remarks>
    ''' -----------------------------------------------------------------------------------------------
    Public Function SG_Get(Optional ByVal p_Selections As String = "") As DataView

        ' Mirrors Unit_Get for subgroup values: an empty p_Selections returns all rows, otherwise
        ' the rows are filtered by the NId list and sorted by Subgroup_Val.
        Dim Sql As String = "SELECT Subgroup_Val_NID, Subgroup_Val, Subgroup_Val_Global,Subgroup_Val_GId FROM " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage


        If p_Selections.Length > 0 Then
            Sql += " WHERE Subgroup_Val_NID IN (" & p_Selections & ") "
        End If

        Sql &= " ORDER BY Subgroup_Val"
        Return ExtractDataView(Sql)

    End Function

    ''-----------------------------------------------------------------------------------------------------------
    ''For Time selection
    '''' -------------------------------------
    '''' rewriting query to eliminate unnecessary
    '''' joins with other tables.
    '''' -------------------------------------
    Public Function Time_GetTimePeriods() As DataView

        ' A time selection takes priority. When time periods are already selected, only those rows
        ' are read from TimePeriod, and the indicator and area selections are ignored.
        Dim Sql As String

        If m_userSelection.Time.Length > 0 Then

            Sql = "SELECT DISTINCT T.TimePeriod_NId,T.TimePeriod FROM  " & _
                m_userSelection.DataPrefix & "TimePeriod T WHERE T.TimePeriod_Nid in (" & _
                m_userSelection.Time & ") "

        Else
            ' With no time selection, the periods are read from the Data table so that only
            ' periods holding data are listed.
            Sql = "SELECT DISTINCT T.TimePeriod_NId,T.TimePeriod FROM  " & _
                               m_userSelection.DataPrefix & "TimePeriod T ," & m_userSelection.DataPrefix & "Data D"


            ' The IUS table is added to FROM under exactly the same condition that later adds the
            ' IUS.IUSNID=D.IUSNID join. Changing one condition without the other would leave a
            ' cross join or refer to a missing alias.
            If m_userSelection.Indicators.Length > 0 Then
                If Not m_userSelection.ShowIUS Then
                    Sql = Sql & "," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS"
                End If
            End If

            Sql = Sql & " WHERE D.TimePeriod_Nid=T.TimePeriod_Nid"
            'Following codes are well optimized and thus these are 
            'required to tested seriously
            If m_userSelection.Indicators.Length > 0 Then
                ' In IUS mode the data rows are filtered on their own IUSNID. Otherwise they are
                ' filtered through IUS to reach Indicator_NId.
                If m_userSelection.ShowIUS Then
                    Sql = Sql & " AND D.IUSNID in (" & m_userSelection.Indicators & ")"
                Else
                    Sql = Sql & " AND IUS.IUSNID=D.IUSNID AND IUS.Indicator_NId in (" & m_userSelection.Indicators & ")"
                End If
            End If

            If m_userSelection.Areas.Length > 0 Then
                Sql = Sql & " AND D.Area_Nid in (" & m_userSelection.Areas & ")"
            End If

        End If


        ' The sort is on the TimePeriod column itself, so periods come out in that column's
        ' collation order rather than by NId.
        Sql = Sql & " ORDER BY T.TimePeriod ASC"


        Return ExtractDataView(Sql)


    End Function

    ''' <summary>
    ''' Periods are matched by their TimePeriod value, not their NId. p_TimePeriods goes into IN
    ''' (...) unchanged, so text values must arrive already quoted.
    ''' </summary>
    Public Function Time_GetByTimePeroidValue(ByVal p_TimePeriods As String) As DataView
        Return ExtractDataView("Select TimePeriod_NID,TimePeriod from " & m_userSelection.DataPrefix & "TimePeriod WHERE TimePeriod IN (" & p_TimePeriods & ")")

    End Function

    ''' <summary>
    ''' Makes a value fit inside single-quoted SQL text by doubling every apostrophe. Nothing
    ''' becomes an empty string.
    ''' </summary>
    Private Shared Function SqlText(ByVal p_Value As String) As String
        If p_Value Is Nothing Then Return String.Empty
        Return p_Value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Re-parses the value as a Long using the invariant culture. Surrounding spaces are trimmed
    ''' and only a leading sign is allowed, so " +007" becomes "7". Input such as "1,000" or "12.5"
    ''' throws FormatException, and values beyond the Long range throw OverflowException.
    ''' </summary>
    Private Shared Function SqlNumber(ByVal p_Value As String) As String
        If p_Value Is Nothing Then Return String.Empty
        Return Long.Parse(p_Value.Trim(), System.Globalization.NumberStyles.AllowLeadingSign, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function


#End Region

End Class
