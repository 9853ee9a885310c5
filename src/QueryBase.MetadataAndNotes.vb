Imports System.Text
Imports DI5_DB

Partial Public Class QueryBase
    Implements IDisposable



    ''' <summary>
    ''' Returns Data rows whose IUS, time period and area combination has more than one Data row, so
    ''' data reported by several sources can be compared. Each row carries its source classification
    ''' and the RecommendedSource flag from Indicator_Classifications_IUS. Each filter argument is a
    ''' comma-separated list that goes into an IN clause after one trailing comma is trimmed, so
    ''' "4,9," becomes "IN (4,9)". An empty list adds no filter. Table names are DataPrefix plus the
    ''' base name, with DefaultLanguage appended for language-specific tables.
    ''' </summary>
    Public Function Data_GetIUSTimePeriodAreaWithMultipleSources(Optional ByVal sIndNids As String = "", Optional ByVal sIUSNIds As String = "", Optional ByVal sTimeperiods As String = "", _
                                                         Optional ByVal sAreaNids As String = "", Optional ByVal bOrderbyTimeperiod As Boolean = False) As DataView
        Dim sSql As New StringBuilder
        ' The select list covers the names and GIds of area, indicator, unit and subgroup, the
        ' time period text, the source name, and the Data keys and value. Callers read these
        ' columns from the returned view.
        sSql.Append(String.Format("SELECT {0}Area{1}.Area_Name,{0}Area{1}.Area_GId,{0}Indicator{1}.Indicator_Name,{0}Indicator{1}.Indicator_GID, {0}Unit{1}.Unit_Name, {0}Unit{1}.Unit_GID,", m_userSelection.DataPrefix, m_userSelection.DefaultLanguage))
        sSql.Append(String.Format("{0}Subgroup_Vals{1}.Subgroup_Val,{0}Subgroup_Vals{1}.Subgroup_Val_GID, {0}TimePeriod.TimePeriod, {0}Indicator_Classifications{1}.IC_Name, ", m_userSelection.DataPrefix, m_userSelection.DefaultLanguage))
        sSql.Append(String.Format(" {0}Data.Data_Nid,{0}Data.Data_Value, {0}Data.IUSNId, {0}Data.TimePeriod_NId,{0}Data.Area_NId, {0}Indicator_Classifications_IUS.RecommendedSource", m_userSelection.DataPrefix, m_userSelection.DefaultLanguage))
        ' t2 groups Data by IUSNId, TimePeriod_NId and Area_NId and keeps only groups with
        ' Count(*) > 1. t1 wraps t2 so the WHERE at the end can match each joined Data row to one
        ' such combination. For example, two Data rows for IUS 7, time 3 and area 12 give one t1
        ' row, and both Data rows appear in the result.
        sSql.Append(String.Format(" FROM (SELECT IUSNId, TimePeriod_NId,  Area_NId "))
        sSql.Append(String.Format(" FROM (SELECT {0}Data.IUSNId, {0}Data.TimePeriod_NId, {0}Data.Area_NId, Count(*) AS Expr1", m_userSelection.DataPrefix, m_userSelection.DefaultLanguage))
        sSql.Append(String.Format(" FROM {0}Data", m_userSelection.DataPrefix, m_userSelection.DefaultLanguage))

        sSql.Append(String.Format(" GROUP BY {0}Data.IUSNId, {0}Data.TimePeriod_NId, {0}Data.Area_NId", m_userSelection.DataPrefix, m_userSelection.DefaultLanguage))
        sSql.Append(String.Format(" HAVING (((Count(*))>1)))t2 )  t1, ({0}Subgroup_Vals{1}", m_userSelection.DataPrefix, m_userSelection.DefaultLanguage))
        ' Each join after the first is wrapped in brackets, as Access/Jet syntax requires. Data
        ' links to area, IUS, indicator, unit, time period and its source classification, and
        ' subgroup joins through IUS.
        sSql.Append(String.Format(" INNER JOIN (((((({0}Data INNER JOIN {0}Area{1} ON {0}Data.Area_NId = {0}Area{1}.Area_NId)", m_userSelection.DataPrefix, m_userSelection.DefaultLanguage))
        sSql.Append(String.Format(" INNER JOIN {0}Indicator_Unit_Subgroup ON {0}Data.IUSNId = {0}Indicator_Unit_Subgroup.IUSNId)", m_userSelection.DataPrefix, m_userSelection.DefaultLanguage))
        sSql.Append(String.Format(" INNER JOIN {0}Indicator{1} ON {0}Indicator_Unit_Subgroup.Indicator_NId = {0}Indicator{1}.Indicator_NId)", m_userSelection.DataPrefix, m_userSelection.DefaultLanguage))
        sSql.Append(String.Format(" INNER JOIN {0}Unit{1} ON {0}Indicator_Unit_Subgroup.Unit_NId = {0}Unit{1}.Unit_NId)", m_userSelection.DataPrefix, m_userSelection.DefaultLanguage))
        sSql.Append(String.Format(" INNER JOIN {0}TimePeriod ON {0}Data.TimePeriod_NId = {0}TimePeriod.TimePeriod_NId)", m_userSelection.DataPrefix, m_userSelection.DefaultLanguage))
        sSql.Append(String.Format(" INNER JOIN {0}Indicator_Classifications{1} ON {0}Data.Source_NId = {0}Indicator_Classifications{1}.IC_NId) ON {0}Subgroup_Vals{1}.Subgroup_Val_NId = {0}Indicator_Unit_Subgroup.Subgroup_Val_NId)", m_userSelection.DataPrefix, m_userSelection.DefaultLanguage))
        ' Joining Indicator_Classifications_IUS on both IUSNId and IC_NId picks the IUS-source
        ' link row for each Data row, which supplies RecommendedSource. A Data row whose
        ' IUS-source pair has no link row drops out.
        sSql.Append(String.Format(" INNER JOIN {0}Indicator_Classifications_IUS ON ({0}Indicator_Unit_Subgroup.IUSNId = {0}Indicator_Classifications_IUS.IUSNId) AND ({0}Indicator_Classifications{1}.IC_NId = {0}Indicator_Classifications_IUS.IC_NId)", m_userSelection.DataPrefix, m_userSelection.DefaultLanguage))
        sSql.Append(String.Format(" WHERE ((({0}Data.IUSNId)=[t1].[IUSNid]) AND (({0}Data.TimePeriod_NId)=[t1].[TimePeriod_NId]) AND (({0}Data.Area_NId)=[t1].[Area_Nid]))", m_userSelection.DataPrefix, m_userSelection.DefaultLanguage))
        ' IC_Type 'SR' limits the classification reached through Data.Source_NId to source
        ' entries.
        sSql.Append(String.Format(" AND (({0}Indicator_Classifications{1}.IC_Type='SR'))", m_userSelection.DataPrefix, m_userSelection.DefaultLanguage))


        If sIUSNIds.Length > 0 Then
            sSql.Append(String.Format(" AND (({0}Data.IUSNId) IN ({1}))", m_userSelection.DataPrefix, sIUSNIds.TrimEnd(","c)))
        End If

        If sIndNids.Length > 0 Then
            sSql.Append(String.Format(" AND (({0}Indicator_Unit_Subgroup.Indicator_NId) IN ({1}))", m_userSelection.DataPrefix, sIndNids.TrimEnd(","c)))
        End If
        If sTimeperiods.Length > 0 Then
            ' Time periods are matched against the TimePeriod text column, not TimePeriod_NId, so
            ' the list must hold values in the form that column stores.
            sSql.Append(String.Format(" AND (({0}TimePeriod.Timeperiod) IN ({1}))", m_userSelection.DataPrefix, sTimeperiods.TrimEnd(","c)))
        End If
        If sAreaNids.Length > 0 Then
            sSql.Append(String.Format(" AND (({0}Area{1}.Area_Nid) IN ({2}))", m_userSelection.DataPrefix, m_userSelection.DefaultLanguage, sAreaNids.TrimEnd(","c)))
        End If
        ' With bOrderbyTimeperiod the newest period comes first, followed by names. Otherwise rows
        ' are grouped by indicator, unit, subgroup and area, with periods oldest first.
        If bOrderbyTimeperiod Then
            sSql.Append(String.Format(" ORDER BY {0}TimePeriod.TimePeriod Desc ,{0}Indicator{1}.Indicator_Name,{0}Unit{1}.Unit_Name,{0}Subgroup_Vals{1}.Subgroup_Val,{0}Area{1}.Area_Name", m_userSelection.DataPrefix, m_userSelection.DefaultLanguage))
        Else
            sSql.Append(String.Format(" ORDER BY {0}Indicator{1}.Indicator_Name,{0}Unit{1}.Unit_Name,{0}Subgroup_Vals{1}.Subgroup_Val,{0}Area{1}.Area_Name,{0}TimePeriod.TimePeriod asc", m_userSelection.DataPrefix, m_userSelection.DefaultLanguage))
        End If

        Return ExtractDataView(sSql.ToString)

    End Function


    ''' <summary>
    ''' Returns metadata text for one element, and ElementType picks the source table. "I" gives
    ''' indicator info, "A" gives map layer metadata, "S" gives source classification info, and "IC"
    ''' gives any classification's info with its name. ElementNId passes through ToNIdList before it
    ''' is placed after "=".
    ''' </summary>
    Public Function GetMetadataInfo(ByVal ElementType As String, ByVal ElementNId As String) As DataView

        Dim SQL As String
        Select Case ElementType
            Case "I"

                'If ias specified in userselection display metadata at IUS level 
                'othervise display metadat at indicator level

                If m_userSelection.ShowIUS = True Then

                    SQL = "SELECT I.Indicator_Info "
                    SQL &= " FROM " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I, "
                    SQL &= m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS "
                    SQL &= " WHERE  I.Indicator_NId = IUS.Indicator_NId AND IUS.IUSNId=" & ToNIdList(ElementNId)
                Else

                    SQL = "SELECT I.Indicator_Info "
                    SQL &= " FROM " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I "
                    SQL &= " WHERE  I.Indicator_NId=" & ToNIdList(ElementNId)
                End If

            ' Area metadata is stored per map layer, so the area's Area_Map rows supply the
            ' Layer_NId whose Area_Map_Metadata text is returned. An area on several layers yields
            ' several rows.
            Case "A"
                SQL = "SELECT AMM.Metadata_Text "
                SQL &= " FROM " & m_userSelection.DataPrefix & "Area_Map_Metadata" & m_userSelection.DefaultLanguage & " AMM, "
                SQL &= m_userSelection.DataPrefix & "Area_Map AM "
                SQL &= " WHERE AMM.Layer_NId = AM.Layer_NId AND AM.Area_NId = " & ToNIdList(ElementNId)
            ' "S" differs from "IC" only in that it restricts IC_TYPE to 'SR' and returns IC_Info
            ' alone.
            Case "S"
                SQL = "SELECT IC.IC_Info "
                SQL &= " FROM " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC "
                SQL &= " WHERE IC.IC_TYPE='SR' AND IC.IC_NId=" & ToNIdList(ElementNId)
            Case "IC"
                SQL = "SELECT IC.IC_Info,IC.IC_Name "
                SQL &= " FROM " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC "
                SQL &= " WHERE IC.IC_NId=" & ToNIdList(ElementNId)
        End Select

        Return ExtractDataView(SQL)

    End Function
    ''' <summary>
    ''' Returns the XSLT rows (id, text and file) linked to an element through Element_XSLT,
    ''' filtered by Element_Type with any single quotes doubled. When the IUSNId flag is set,
    ''' ElementNId is an IUS id and the lookup goes from IUS to indicator, so Element_NId is matched
    ''' against that indicator's Indicator_NId. Otherwise ElementNId is matched directly.
    ''' </summary>
    Public Function GetXSLT(ByVal ElementType As String, ByVal ElementNId As String, Optional ByVal IUSNId As Boolean = False) As DataView

        Dim SQL As String
        If IUSNId Then
            SQL = "SELECT X.XSLT_NId, X.XSLT_Text, X.XSLT_File  "
            SQL &= "FROM " & m_userSelection.DataPrefix & "Element_XSLT EX, " & m_userSelection.DataPrefix & "XSLT X, "
            SQL &= m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS, "
            SQL &= m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I "
            SQL &= " WHERE EX.XSLT_NId = X.XSLT_NId AND  EX.Element_NId = I.Indicator_NId AND I.Indicator_NId = IUS.Indicator_NId AND IUS.IUSNId = " & ToNIdList(ElementNId) & " AND EX.Element_Type='" & Replace(ElementType, "'", "''") & "'"
        Else
            SQL = "SELECT X.XSLT_NId, X.XSLT_Text, X.XSLT_File  "
            SQL &= "FROM " & m_userSelection.DataPrefix & "Element_XSLT EX, " & m_userSelection.DataPrefix & "XSLT X"
            SQL &= " WHERE EX.XSLT_NId = X.XSLT_NId AND  EX.Element_NId=" & ToNIdList(ElementNId) & " AND EX.Element_Type='" & Replace(ElementType, "'", "''") & "'"

        End If

        Return ExtractDataView(SQL)

    End Function

    ''' <summary>
    ''' Builds the notes data view for a comma-separated list of Data_NIds, one page at a time
    ''' unless p_SupressPaging is set. MainQuery in NID-only mode orders the ids and the current
    ''' page's slice is taken. MainQuery in full mode then fetches the rows for that slice, and
    ''' subgroup dimension names are attached as computed columns. m_Records, m_Pages,
    ''' m_PagingRequired and the selection's PageNumber are updated along the way.
    ''' </summary>
    Public Function Data_GetNotesDataView_Fast(ByVal sDNIds As String, Optional ByVal p_SupressPaging As Boolean = False) As DataView
        Dim ds2 As DataSet
        Dim i, mRecordsTotal As Integer
        Dim dv As DataView
        Dim StartNo, EndNo As Integer

        If p_SupressPaging = False Then
            ' Counts the comma-separated entries in sDNIds, so "11,12,13" gives 3.
            mRecordsTotal = sDNIds.Split(","c).Length

            If mRecordsTotal = 0 Then
                m_Records = 0
                m_PagingRequired = False
                m_Pages = 0
                Return Nothing
            Else
                m_Records = mRecordsTotal
                m_PagingRequired = True
            End If
        End If

        ' The page count rounds up: 25 records with PageSize 10 gives Ceiling(2.5) = 3. When
        ' paging is suppressed, mRecordsTotal is still 0 here, so m_Pages is 0 until it is reset
        ' at the end.
        m_Pages = CInt(Math.Ceiling(mRecordsTotal / m_userSelection.PageSize))

        ' PageNumber -99 asks for the last page. A page number past the end is clamped to the last
        ' page.
        If m_userSelection.PageNumber = -99 Then m_userSelection.PageNumber = m_Pages

        If m_userSelection.PageNumber > m_Pages Then m_userSelection.PageNumber = m_Pages

        ' StartNo and EndNo are zero-based row indexes into the ordered id list. For page 3 of
        ' size 10 they are 20 and 29, and with 25 records EndNo is clamped to 24.
        StartNo = (m_userSelection.PageNumber - 1) * (m_userSelection.PageSize)
        EndNo = (m_userSelection.PageNumber * m_userSelection.PageSize) - 1
        If EndNo >= mRecordsTotal Then EndNo = mRecordsTotal - 1

        Dim PageData As String = ""
        If mRecordsTotal > 0 AndAlso p_SupressPaging = False Then
            ' The NID-only query returns Data_NIds in the selection's sort order, so the page
            ' slice follows that order, not the order of sDNIds. Column 0 of each row in the slice
            ' is appended to PageData.
            Dim dvTmp As DataView = m_ActiveConnection.ExtractDataView(MainQuery(sDNIds, True, ""))
            For i = StartNo To EndNo
                If PageData.Length > 0 Then PageData &= ","
                PageData &= dvTmp.Item(i).Item(0)
            Next
        End If

        ' When paging is suppressed or no ids were picked, the whole input list is queried.
        If PageData.Length = 0 Then
            PageData = sDNIds
        End If

        With m_ActiveConnection
            ' The result is copied so the original DataSet can be disposed at once. When paging is
            ' suppressed, the total comes from the returned row count instead.
            Dim OriginalDS As System.Data.DataSet = .ExecuteDataset(MainQuery(PageData, False, ""))
            ds2 = OriginalDS.Copy()
            If p_SupressPaging Then mRecordsTotal = OriginalDS.Tables.Item(0).Rows.Count
            ds2.Tables(0).TableName = "Parent"
            OriginalDS.Dispose()
            ' Eight text columns are added for the subgroup names and global flags of age, sex,
            ' location and others. They get expressions below only if the subgroup table has rows.
            With ds2.Tables("Parent").Columns
                .Add("Subgroup_Age")
                .Add("Subgroup_Age_Global")
                .Add("Subgroup_Sex")
                .Add("Subgroup_Sex_Global")
                .Add("Subgroup_Location")
                .Add("Subgroup_Location_Global")
                .Add("Subgroup_Others")
                .Add("Subgroup_Others_Global")
            End With
            OriginalDS = Nothing

            ' Every subgroup's id, name and global flag is loaded as a lookup table for the four
            ' subgroup dimension columns of each data row.
            Dim dsSubgroup As DataSet = .ExecuteDataset("SELECT DISTINCT Subgroup_Nid,Subgroup_Name,Subgroup_Global FROM " & m_userSelection.DataPrefix & "Subgroup" & m_userSelection.DefaultLanguage)


            If dsSubgroup.Tables(0).Rows.Count > 0 Then

                ds2.Tables.Add(dsSubgroup.Tables(0).Copy)

                With ds2

                    .Tables(1).TableName = "Child"
                    ' Subgroup_Nid becomes the lookup table's primary key, so subgroup ids must be
                    ' unique there. A repeated id makes setting the key throw.
                    Dim col1(0) As DataColumn
                    col1(0) = .Tables("Child").Columns("Subgroup_Nid")
                    .Tables("Child").PrimaryKey = col1
                    .AcceptChanges()

                    With .Relations
                        ' Each relation runs from the subgroup table to one of the Parent table's
                        ' Subgroup_Val_Age, Sex, Location or Others columns. Passing False creates
                        ' no constraints, so data rows whose subgroup id has no match are still
                        ' allowed.
                        .Add("RelAge", ds2.Tables("Child").Columns("Subgroup_Nid"), ds2.Tables("Parent").Columns("Subgroup_Val_Age"), False)
                        .Add("RelSex", ds2.Tables("Child").Columns("Subgroup_Nid"), ds2.Tables("Parent").Columns("Subgroup_val_Sex"), False)
                        .Add("RelLoc", ds2.Tables("Child").Columns("Subgroup_Nid"), ds2.Tables("Parent").Columns("Subgroup_Val_Location"), False)
                        .Add("RelOther", ds2.Tables("Child").Columns("Subgroup_Nid"), ds2.Tables("Parent").Columns("Subgroup_Val_Others"), False)
                    End With
                    With .Tables("Parent").Columns
                        ' In these expressions, "parent(RelX)" names the relation's parent side,
                        ' which is the subgroup table. Each data row therefore shows the
                        ' Subgroup_Name and Subgroup_Global of its matching subgroup, or null when
                        ' there is no match.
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
            dsSubgroup.Dispose()
            dsSubgroup = Nothing
        End With


        ds2.AcceptChanges()
        dv = ds2.Tables("Parent").DefaultView

        ' Paging is marked as required only when the record count exceeds PageAfter. Otherwise, or
        ' when paging was suppressed, the view is treated as page 1 of 1.
        m_Records = mRecordsTotal
        m_PagingRequired = (m_Records > m_userSelection.PageAfter)
        If (m_Records > m_userSelection.PageAfter) AndAlso (p_SupressPaging = False) Then
        Else
            m_Pages = 1
            m_userSelection.PageNumber = 1
        End If

        Return dv
    End Function

    ''' <summary>
    ''' A value of -1 in TypeNID or ProfileNID means that filter is unset. When both are set, a note
    ''' must match both. Condition 1 also returns Notes_NId next to Data_NId.
    ''' </summary>
    Public Function Data_GetNotesFilteredDataView(ByVal IsAll As Boolean, ByVal TypeNID As Integer, ByVal NoteNID As Integer, ByVal ProfileNID As Integer, ByVal Condition As Integer, ByVal sDataNIds As String, ByVal bApprovedOnly As Boolean) As DataView
        Try

            Dim sSql As String = ""

            'condition is passed from the function 
            'if condition is 0 means to select only Datanids from Notes_Data
            'if condition is 1 means the TypeNId or ProfileNID or Both TypeNId and ProfileNId , depending on values of two variables selects the Datanids
            'if condinion is 2 means the particuler noteNId thar passed as parameter ,its DataNids needs to find
            Select Case Condition
                Case 0
                    sSql = "SELECT DISTINCT ND.Data_NId FROM " & m_userSelection.DataPrefix & "Notes_Data AS ND, " & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage & " AS N WHERE N.Notes_NId =ND.Notes_NId "

                Case 1
                    If Not TypeNID = -1 And Not ProfileNID = -1 Then
                        sSql = "SELECT DISTINCT ND.Data_NId,ND.Notes_NId FROM " & m_userSelection.DataPrefix & "Notes_Data AS ND, " & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage & " AS N WHERE N.Notes_NId =ND.Notes_NId AND N.Classification_NId=" & CStr(TypeNID) & " AND N.Profile_NId=" & CStr(ProfileNID)
                    Else
                        If Not ProfileNID = -1 Then
                            sSql = "SELECT DISTINCT ND.Data_NId,ND.Notes_NId FROM " & m_userSelection.DataPrefix & "Notes_Data AS ND, " & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage & " AS N WHERE N.Notes_NId =ND.Notes_NId AND N.Profile_NId=" & CStr(ProfileNID)
                        ElseIf Not TypeNID = -1 Then
                            sSql = "SELECT DISTINCT ND.Data_NId,ND.Notes_NId FROM " & m_userSelection.DataPrefix & "Notes_Data AS ND, " & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage & " AS N WHERE N.Notes_NId =ND.Notes_NId AND N.Classification_NId=" & CStr(TypeNID)
                        End If
                    End If

                Case 2
                    sSql = "SELECT DISTINCT ND.Data_NId from " & m_userSelection.DataPrefix & "Notes_Data AS ND WHERE Notes_NId = " & CStr(NoteNID)

            End Select

            'if IsAll  variable is true appends sDataNids (passed as a parameter) to the sSql string
            If (IsAll = True And Not (Condition = 2)) Then
                ' One trailing comma is removed before the list goes into the IN clause, so "3,8,"
                ' becomes "3,8".
                If sDataNIds.EndsWith(",") = True Then
                    sDataNIds = sDataNIds.Substring(0, sDataNIds.Length - 1)
                End If
                sSql &= " AND ND.Data_NId IN (" & sDataNIds & ")"
            End If

            ' The approved-only filter refers to alias N, which only the Condition 0 and 1 queries
            ' join.
            If Not (Condition = 2) Then
                If bApprovedOnly Then
                    sSql &= " AND N.Notes_Approved<>0"
                End If
            End If

            ' Each call opens a new DataBase from the selection's settings and replaces
            ' m_ActiveConnection, which later calls on this instance then use.
            m_ActiveConnection = New DataBase(m_userSelection.ServerType, m_userSelection.DbName, m_userSelection.Password, m_userSelection.DBSource, m_userSelection.UserName)
            Return m_ActiveConnection.ExtractDataView(sSql)

        Catch ex As Exception
            Throw
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Returns the distinct values of field from DataPrefix+table where column sfrom is in the
    ''' comma-separated list sDataNIDs. For example, field "Notes_NId", table "Notes_Data", sfrom
    ''' "Data_NId" and list "4,9" give "select distinct Notes_NId from &lt;prefix&gt;Notes_Data
    ''' where Data_NId in (4,9)". All parts are inserted as given.
    ''' </summary>
    Public Function GetDistinctNIDs(ByVal field As String, ByVal table As String, ByVal sfrom As String, ByVal sDataNIDs As String) As DataView
        'gets the listofvalues to display  in the display tab in the notes tab
        ' take the multiple notes into one note and send for display
        Dim sSql As String
        Try
            sSql = ""
            sSql = "select distinct " & field & " from " & m_userSelection.DataPrefix & table & " where " & sfrom & " in (" & sDataNIDs & ")"
            m_ActiveConnection = New DataBase(m_userSelection.ServerType, m_userSelection.DbName, m_userSelection.Password, m_userSelection.DBSource, m_userSelection.UserName)

            Return m_ActiveConnection.ExtractDataView(sSql)
        Catch ex As Exception
            Throw
        End Try

    End Function
    'Note Added Start
    Public Function GetNotesString(ByVal NotesNId As String) As DataView
        'gets the listofvalues to display  in the display tab in the notes tab
        ' take the multiple notes into one note and send for display
        Dim dists As New DataView
        Dim sSql As String = ""
        ' NotesNId is a comma-separated list of note ids for the IN clause.
        sSql = "SELECT Notes FROM " & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage & " where Notes_NId in (" & NotesNId & ")"

        Try
            If m_ActiveConnection Is Nothing Then
                m_ActiveConnection = New DataBase(m_userSelection.ServerType, m_userSelection.DbName, m_userSelection.Password, m_userSelection.DBSource, m_userSelection.UserName)
            End If

            dists = m_ActiveConnection.ExtractDataView(sSql)
            Dim i As Integer
            Dim sNote As String = ""
            Dim _newLine As String
            _newLine = Environment.NewLine
            ' A single row keeps its text unchanged. Several rows are joined with a newline after
            ' each, so "A" and "B" become "A", newline, "B", newline.
            If dists.Table.Rows.Count = 1 Then
                sNote = dists.Table.Rows(0).Item(0).ToString
            Else
                For i = 0 To dists.Table.Rows.Count - 1
                    sNote &= dists.Table.Rows(i).Item(0).ToString & _newLine

                Next
            End If
            ' The combined text overwrites the first row's first column, so callers read the
            ' result from row 0; any other rows stay in the view. With no rows, a one-column
            ' "Note" table holding an empty string is returned instead.
            If dists.Table.Rows.Count > 0 Then
                dists.Table.Rows(0).Item(0) = sNote
            Else
                Dim dtNotes As New DataTable
                dtNotes.Columns.Add("Note")
                Dim dRow As DataRow
                dRow = dtNotes.NewRow
                dRow.Item(0) = sNote
                dtNotes.Rows.Add(dRow)

                dists = dtNotes.Copy.DefaultView
                dtNotes.Dispose()
            End If

        Catch ex As Exception
            ' Errors are shown in a message box, and the view is returned as it stands, which may
            ' be the empty view created at the start.
            MsgBox(ex.ToString)
        End Try

        Return dists

    End Function
    'Note Added End
    Public Function GetNotes(ByVal DataNId As String) As DataView
        Dim sNotes As String
        Dim NotesNId As New DataView
        Dim sSql As String = ""
        sNotes = ""
        Dim dtNotes As New DataTable
        sSql = "SELECT DISTINCT N.Notes_NId FROM " & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage & " AS N, " & m_userSelection.DataPrefix & "Notes_Data AS ND WHERE N.Notes_NId=ND.Notes_NId AND N.Notes_Approved<>0 AND ND.Data_NId =" & DataNId
        Try
            If m_ActiveConnection Is Nothing Then
                m_ActiveConnection = New DataBase(m_userSelection.ServerType, m_userSelection.DbName, m_userSelection.Password, m_userSelection.DBSource, m_userSelection.UserName)
            End If
            NotesNId = ExtractDataView(sSql)
            Dim Enter As String
            Enter = Environment.NewLine
            Dim i As Integer
            For i = 0 To NotesNId.Table.Rows.Count - 1
                sNotes &= NotesNId.Table.Rows(i).Item(0).ToString & ","
            Next
            dtNotes.Columns.Add("Note")
            Dim dRow As DataRow
            dRow = dtNotes.NewRow
            dRow.Item(0) = sNotes
            dtNotes.Rows.Add(dRow)

            NotesNId.Dispose()
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try

        ' A copy of the table is returned even after a failure. If the query failed, that copy may
        ' have no column or row.
        Return dtNotes.Copy.DefaultView

    End Function
    ''' <summary>
    ''' Returns AvlDB_Prefix for each database flagged as default in DB_Available_Databases, meaning
    ''' any nonzero AvlDB_Default. This table name takes no data prefix.
    ''' </summary>
    Public Function Import_Prefix() As DataView
        Dim SQL As String
        SQL = "SELECT DB_Available_Databases.AvlDB_Prefix  " & _
              " FROM DB_Available_Databases Where DB_Available_Databases.AvlDB_Default<>0 "
        Return m_ActiveConnection.ExtractDataView(SQL)
    End Function

    ''' <summary>
    ''' Returns True for even values. An odd value reaches End Function and returns the Boolean
    ''' default, False.
    ''' </summary>
    Private Function isEvenNumber(ByVal p_IntegralValue As Integer) As Boolean
        If p_IntegralValue Mod 2 = 0 Then Return True
    End Function


End Class
