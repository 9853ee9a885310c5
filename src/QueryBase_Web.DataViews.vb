#Region "Imports"
Imports System.Data
Imports system.threading
Imports DI5_DB
#End Region

Partial Public Class QueryBase_Web
    Implements IDisposable


#Region "Declarations"

    ''' <summary>
    ''' Comma-separated Data_NIds of the current page. Only Data_GetDataView_Web with p_DFIDCall
    ''' sets it, and any other call to that method clears it.
    ''' </summary>
    Private m_DFIDDataNids As String

#End Region

    ''' <summary>
    ''' Returns an open reader over the chosen areas, and the caller owns and closes it. A
    ''' non-blank p_Selections is used in place of the user's stored Areas.
    ''' </summary>
    Public Function Area_GetSelections(Optional ByVal p_Selections As String = "")
        Dim strsql As String = ""
        ' Language-specific tables are named DataPrefix & base name & DefaultLanguage, and
        ' those two values are concatenated as they stand. Every NId list passes through
        ' ToNumericList.
        strsql = "SELECT Area_NId, Area_Name, Area_Id, Area_Global, Area_Level FROM " & m_userSelection.DataPrefix & "Area" _
        & m_userSelection.DefaultLanguage & " WHERE Area_NId IN ("

        If p_Selections.Length > 0 Then
            strsql = strsql & ToNumericList(p_Selections)
        Else
            ' A blank Areas selection becomes IN (0) so the statement still has a list. IIf
            ' evaluates both branches, so ToNumericList also runs on the blank string and
            ' simply returns "".
            strsql = strsql & CStr(IIf(m_userSelection.Areas.Trim.Length > 0, ToNumericList(m_userSelection.Areas), "0"))
        End If

        strsql = strsql & ")"

        If m_userSelection.SortByAreaID Then
            strsql = strsql & " ORDER BY Area_ID"
        Else
            strsql = strsql & " ORDER BY Area_Name"
        End If

        Area_GetSelections = m_ActiveConnection.ExecuteReader(strsql)

    End Function

    ''' <summary>
    ''' Looks up the area and parent area information
    ''' </summary>
    '''
    ''' <returns>The a dataview with the results</returns>
    Public Function Area_GetParentData(ByVal p_Parent_Nid As Integer) As DataView
        ' p_Parent_Nid is an Integer, so only a number reaches the WHERE clause. The view has
        ' one row, or none for an unknown NId.
        Return Me.ExtractDataView("SELECT Area_NId,Area_Name,Area_Global,Area_Block FROM " & m_userSelection.DataPrefix & "Area" _
                                                        & m_userSelection.DefaultLanguage & " WHERE Area_NId=" & p_Parent_Nid)
    End Function

    ''' <summary>
    ''' Looks up the area names and ids based on the areagids passed 
    ''' </summary>
    '''
    ''' <returns>The a dataview...</returns>
    Public Function Area_GetByAreaGId(ByVal p_AreaGId As String) As DataView
        Dim strsql As String
        ' ToQuotedList quotes and escapes each GId, so callers may pass them bare or already
        ' in single quotes.
        strsql = "SELECT Area_Nid, Area_Name, Area_ID,Area_GID, Area_Global, Area_Level FROM " & m_userSelection.DataPrefix & "Area" _
                 & m_userSelection.DefaultLanguage & " WHERE Area_GID IN (" & ToQuotedList(p_AreaGId) & ")"
        Return Me.ExtractDataView(strsql)

    End Function

    Public Function Area_GetByAreaId(ByVal p_AreaId As String) As DataView

        Dim strsql As String
        ' Doubling single quotes keeps the id a single literal: O'X becomes 'O''X'.
        strsql = "SELECT Area_Nid, Area_Name, Area_ID, Area_Global, Area_Level,Area_Gid  FROM " & m_userSelection.DataPrefix & "Area" _
        & m_userSelection.DefaultLanguage & " WHERE Area_ID='" & Replace(p_AreaId, "'", "''") & "'"
        Return Me.ExtractDataView(strsql)

    End Function

    ''' <summary>
    ''' Returns an open reader over the direct children of p_Parent_Nid, in the same order rule
    ''' as Area_GetSelections.
    ''' </summary>
    Public Function Area_GetTreeNodes(ByVal p_Parent_Nid As Integer)
        Dim strsql As String = ""
        strsql = "SELECT A.Area_NId, A.Area_Name, A.Area_Global, A.Area_Block FROM " & m_userSelection.DataPrefix & "Area" _
        & m_userSelection.DefaultLanguage & " as A Where Area_Parent_NId =" & p_Parent_Nid

        If m_userSelection.SortByAreaID Then
            strsql = strsql & " ORDER BY Area_ID"
        Else
            strsql = strsql & " ORDER BY Area_Name"
        End If

        Area_GetTreeNodes = m_ActiveConnection.ExecuteReader(strsql)
    End Function

    ''' <summary>
    ''' A blank p_NIDs returns every area. This list is always sorted by name, whatever
    ''' SortByAreaID says.
    ''' </summary>
    Public Function Area_GetDistinct(Optional ByVal p_NIDs As String = "")
        Dim strsql As String = "SELECT DISTINCT A.Area_NId, A.Area_Name, A.Area_Global, A.Area_Level, A.Area_ID  FROM " & m_userSelection.DataPrefix & "Area" _
      & m_userSelection.DefaultLanguage & " A "

        If p_NIDs.Length > 0 Then
            strsql += " WHERE A.Area_NId in (" & ToNumericList(p_NIDs) & ")"
        End If

        '  Sort by area name
        strsql += " ORDER BY A.Area_Name"
        Return m_ActiveConnection.ExecuteReader(strsql)
    End Function

    ''Added to detect the applied filter and return corresponding dataview according to web
    Public Function AvailableDataView_Web(ByVal p_SupressPaging As Boolean)
        ' Returns an open IDataReader, or Nothing when there is no data. Any FilterType other
        ' than MRD and Normal falls through and also returns Nothing.
        Select Case m_userSelection.FilterType
            Case CurrentFilterType.MRD
                Return Data_GetMostRecent_Web(p_SupressPaging)
            Case CurrentFilterType.Normal
                Return Data_GetDataView_Web(p_SupressPaging, False)
        End Select
    End Function

    ''Added to detect the applied filter and return corresponding dataview (fast)
    Public Function AvailableDataView_Fast(ByVal p_SupressPaging As Boolean) As DataView
        ' Same dispatch as AvailableDataView_Web but returns DataViews. An unmatched
        ' FilterType gives Nothing.
        Select Case m_userSelection.FilterType
            Case CurrentFilterType.MRD
                Return Data_GetMostRecent(p_SupressPaging)
            Case CurrentFilterType.Normal
                Return Data_GetDataView_Fast(p_SupressPaging)
        End Select
    End Function

    'Purpose : Function to Perform Database Statistics calculation
    Public Function Data_GetStatistics()
        'Creating Sql according to process type 
        Dim sqlStatistics As String
        Dim dvNId As DataView
        ' Both branches fetch every matching row, not one page. MRD passes True to suppress
        ' paging, and Normal uses the unpaged query. Only the Data_NId column of that result
        ' is used.
        Select Case m_userSelection.FilterType
            Case CurrentFilterType.MRD
                dvNId = Me.Data_GetMostRecent(True)
            Case CurrentFilterType.Normal
                dvNId = Me.ExtractDataView( _
              Me.MainQuery("", True, ""))
        End Select
        ' No most-recent rows (or another filter type) give no ids, and so no statistics
        If dvNId Is Nothing Then dvNId = New DataView(New DataTable)
        'taking out DN_NIDs in variable
        Dim drvDNIds As DataRowView
        Dim strDNIDs As String = ""
        For Each drvDNIds In dvNId
            ' Builds ",5,9", and Mid(..., 2) below drops the leading comma to give "5,9".
            strDNIDs = strDNIDs & "," & drvDNIds("Data_NId").ToString
        Next
        'Formation of the final Sql statement; without ids Data_NId 0 gives the empty statistics
        If strDNIDs.Length = 0 Then strDNIDs = ",0"
        If strDNIDs.Length > 0 Then
            strDNIDs = Mid(strDNIDs, 2)
            ' GetNumericValues keeps only rows whose Data_Value is numeric, so text values
            ' never enter COUNT, MIN, MAX, AVG or the standard deviation. The Global flags are
            ' not in GROUP BY, so MAX reduces each to one value per indicator, unit and
            ' subgroup.
            sqlStatistics = "SELECT I.Indicator_Name,U.Unit_Name,S.Subgroup_val, Count(" & DataBase.MakeNumericData(m_userSelection.ServerType, "D.Data_Value") & ") as DV_COUNTS, MIN(" & DataBase.MakeNumericData(m_userSelection.ServerType, "D.Data_Value") & ") as MINIMUM, MAX(" & DataBase.MakeNumericData(m_userSelection.ServerType, "D.Data_Value") & ") as MAXIMUM, Avg(" & DataBase.MakeNumericData(m_userSelection.ServerType, "D.Data_Value") & ") as AVERAGE, " & DataBase.GetStdDevFunction(m_userSelection.ServerType) & "(" & DataBase.MakeNumericData(m_userSelection.ServerType, "D.Data_Value") & ") as STANDARD_DEV, MAX(" & DataBase.MakeNumericData(m_userSelection.ServerType, "I.Indicator_Global") & ") as IG, MAX(" & DataBase.MakeNumericData(m_userSelection.ServerType, "U.Unit_Global") & ") as UG, MAX(" & DataBase.MakeNumericData(m_userSelection.ServerType, "S.Subgroup_Val_Global") & ") as SG FROM " & m_userSelection.DataPrefix & "DATA D," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & m_userSelection.DataPrefix & "Indicator" _
                & m_userSelection.DefaultLanguage & " I," & m_userSelection.DataPrefix & "Unit" _
                & m_userSelection.DefaultLanguage & " U," & m_userSelection.DataPrefix & "Subgroup_vals" _
        & m_userSelection.DefaultLanguage & " S " _
        & " WHERE D.IUSNID = IUS.IUSNID AND IUS.Indicator_Nid=I.Indicator_nid " _
        & " AND IUS.Unit_Nid=U.Unit_nid AND IUS.Subgroup_Val_Nid=S.Subgroup_Val_nid " _
        & " AND D.Data_NId in (" & strDNIDs & ") " _
        & " AND " & DataBase.GetNumericValues("D.Data_Value", m_userSelection.ServerType) & " Group BY I.Indicator_Name, U.Unit_Name, S.Subgroup_val"
        End If
        Data_GetStatistics = m_ActiveConnection.ExecuteReader(sqlStatistics)
        dvNId = Nothing
    End Function


    ''' <summary>
    ''' Gets the number of data table records which will make up our result set
    ''' </summary>
    ''' <param name="p_SupressPaging">If true return all records to be returned based on user selections.
    ''' Otherwise, return the page size records.</param>
    ''' <returns>Returns the number of data table records which will make up our result set.</returns>
    ''' <remarks></remarks>
    Public Function Data_GetDataViewCount(Optional ByVal p_SupressPaging As Boolean = False) As Integer
        ' The result is the row count of one page, capped at PageSize and independent of
        ' PageNumber. With PageSize 50, 230 matches give 50 and 30 matches give 30.
        Dim intCount As Integer = CInt(m_ActiveConnection.ExecuteScalar(Me.MainQuery("", True, "count(D.Data_Nid)")))
        If p_SupressPaging Then
            Return intCount
        End If
        If intCount < m_userSelection.PageSize Then
            Return intCount
        End If
        Return m_userSelection.PageSize
    End Function


    ''' <summary>
    ''' DataView containing the Data_Nids that match the various user selected
    ''' filters.  This is often used to render a grid for the data.
    ''' </summary>
    ''' <param name="p_SupressPaging">If true return all records to be returned based on user selections.
    ''' Otherwise, return the page size records.</param>
    ''' <param name="p_DFIDCall">Whether to process for normal datareader or dfid datareader.
    ''' If true, just builds the list of DataNids which will be on the current page.
    ''' </param>
    ''' <returns>The dataview specifying the data_nids</returns>
    ''' <remarks></remarks>
    Public Function Data_GetDataView_Web(Optional ByVal p_SupressPaging As Boolean = False, _
                                         Optional ByVal p_DFIDCall As Boolean = False)

        Dim intCount As Integer

        ' The count and the id list read below both come from MainQuery with the same
        ' selection arguments, so page bounds computed from the count index into that
        ' list.
        intCount = CInt(m_ActiveConnection.ExecuteScalar(Me.MainQuery("", True, "count(D.Data_Nid)")))
        If Not p_SupressPaging Then
            If intCount = 0 Then
                m_Records = 0
                m_PagingRequired = False
                m_Pages = 0
                Return Nothing
            End If
            m_Records = intCount
            m_PagingRequired = True
        Else
            m_Records = intCount
        End If

        ' "/" is floating division, so a partial page rounds up: 230 records at PageSize 50 is
        ' 4.6, hence 5 pages.
        m_Pages = Math.Ceiling(intCount / m_userSelection.PageSize)

        ' If Page Number set to -99 then change to last page number. A suppressed call on a
        ' selection without rows has no pages and leaves the page asked for as it is.
        If m_userSelection.PageNumber = -99 AndAlso m_Pages > 0 Then
            m_userSelection.PageNumber = m_Pages
        End If

        ' If Page Number greater than number of pages set this to number of pages.
        ' This deals with the situation where the page reduction has happened via
        ' changes to selections rather than just pressing prev or next
        If m_userSelection.PageNumber > m_Pages AndAlso m_Pages > 0 Then
            m_userSelection.PageNumber = m_Pages
        End If

        ' Zero-based row bounds of the page: page 3 at PageSize 50 covers rows 100 to 149.
        Dim intFromRecord As Integer = (m_userSelection.PageNumber - 1) * m_userSelection.PageSize
        Dim intToRecord As Integer = (m_userSelection.PageNumber * m_userSelection.PageSize) - 1

        ' On the last page the upper bound is clipped to the final row: page 5 of 230 records
        ' becomes rows 200 to 229.
        If (intToRecord) >= intCount Then
            intToRecord = intCount - 1
        End If

        Dim strReturn As String = ""
        If intCount > 0 AndAlso Not p_SupressPaging Then

            ' Paging happens here, not in SQL. Rows before intFromRecord are read and skipped,
            ' reading stops after intToRecord, and column 0 of each row is taken as the
            ' Data_NId.
            Dim myReader As IDataReader = m_ActiveConnection.ExecuteReader(MainQuery("", True, ""))
            ' i starts at 0, matching the zero-based intFromRecord.
            Dim i As Integer

            Do While myReader.read

                If i >= intFromRecord Then
                    If strReturn.Length > 0 Then
                        strReturn = strReturn & ","
                    End If

                    strReturn = strReturn & myReader.Item(0).ToString
                    If i = intToRecord Then
                        Exit Do
                    End If
                End If
                i = i + 1
            Loop
            myReader.Close()
            myReader = Nothing

        End If

        ' With p_DFIDCall the method stores only the page's id list and returns Nothing.
        ' Otherwise it clears the list and returns an open reader over those rows for the
        ' caller to close.
        If p_DFIDCall Then
            m_DFIDDataNids = strReturn
        Else
            m_DFIDDataNids = ""
            Return m_ActiveConnection.ExecuteReader( _
              MainQuery(strReturn, False, "") _
            )
        End If

    End Function

    ''' <summary>
    ''' DataView containing the Data_Nids that match the various user selected
    ''' filters.  This is often used to render a grid for the data.
    ''' </summary>
    ''' <param name="p_SupressPaging">If true return all records to be returned based on user selections.
    ''' Otherwise, return the page size records.</param>
    ''' <returns>The dataview specifying the data_nids</returns>
    ''' <remarks>
    ''' This now uses a dataview with the select criteria rather than using a datareader
    ''' to build the select statements.  Also, the select query selects the data_nids not
    ''' data_values, rather the values and other data are selected performing a join from
    ''' the data_nid field.
    ''' </remarks>
    Public Function Data_GetDataView_Fast(Optional ByVal p_SupressPaging As Boolean = False) As DataView
        Dim myDataView As DataView
        Dim intCount As Integer
        Dim strSelection As String = ""
        Dim intFromRecord As Integer
        Dim intToRecord As Integer
        Dim intRow As Integer
        Dim dsData As DataSet
        Dim dvData As DataView
        Dim objError As Exception
        If Not p_SupressPaging Then
            ' The whole unpaged id set is loaded once and used both for the count and for
            ' slicing out the page, so a large selection is held in memory.
            myDataView = m_ActiveConnection.ExtractDataView(Me.MainQuery("", True, ""))
            intCount = myDataView.Count
            If intCount = 0 Then
                m_Records = 0
                m_PagingRequired = False
                m_Pages = 0
                Return Nothing
            End If
            m_Records = intCount
            m_PagingRequired = True
        End If
        m_Pages = Math.Ceiling(intCount / m_userSelection.PageSize)

        ' If Page Number set to -99 then change to last page number
        If m_userSelection.PageNumber = -99 Then
            m_userSelection.PageNumber = m_Pages
        End If

        ' If Page Number greater than number of pages set this to number of pages.
        ' This deals with the situation where the page reduction has happened via
        ' changes to selections rather than just pressing prev or next
        If m_userSelection.PageNumber > m_Pages Then
            m_userSelection.PageNumber = m_Pages
        End If

        intFromRecord = (m_userSelection.PageNumber - 1) * m_userSelection.PageSize
        intToRecord = (m_userSelection.PageNumber * m_userSelection.PageSize) - 1

        If (intToRecord) >= intCount Then
            intToRecord = intCount - 1
        End If
        If intCount > 0 AndAlso Not p_SupressPaging Then
            ' Column 0 of each view row is the Data_NId, and only rows intFromRecord to
            ' intToRecord are joined into the selection.
            For intRow = intFromRecord To intToRecord
                If strSelection.Length > 0 Then
                    strSelection += ","
                End If
                strSelection &= myDataView.Item(intRow)(0)
            Next
        End If
        dsData = m_ActiveConnection.ExecuteDataset( _
          Me.MainQuery(strSelection, False, ""))
        Try
            ' DefaultView holds its own reference to Tables(0), so the view is still returned
            ' after the DataSet is disposed. If there is no table, dvData stays Nothing and so
            ' does the return value.
            dvData = dsData.Tables(0).DefaultView
            If p_SupressPaging Then intCount = dvData.Count
            dsData.Dispose()
        Catch ex As Exception
            objError = ex
        End Try
        dsData = Nothing

        m_Records = intCount
        ' Here paging depends on PageAfter, not PageSize. With paging suppressed, or with at
        ' most PageAfter records, the result is reported as one page and PageNumber is reset
        ' to 1. Otherwise the page values computed above stand.
        m_PagingRequired = (m_Records > m_userSelection.PageAfter)
        If m_Records > m_userSelection.PageAfter AndAlso Not p_SupressPaging Then
        Else
            m_Pages = 1
            m_userSelection.PageNumber = 1
        End If
        Return dvData

    End Function


    ''' <summary>
    ''' DataView containing the Data_Nids that match the various user selected
    ''' filters and are the most recent data.  This is often used to render 
    ''' a grid for the data.
    ''' </summary>
    ''' <param name="p_SupressPaging">If true return all records to be returned based on user selections.
    ''' Otherwise, return the page size records.</param>
    ''' <returns>The dataview specifying the data_nids</returns>
    Public Function Data_GetMostRecent(Optional ByVal p_SupressPaging As Boolean = False) As DataView
        Dim strMRDQuery As String = GetMostRecentQuery(p_SupressPaging)
        ' Return dataset the datview of the results of the most recent data
        If strMRDQuery.Length > 0 Then
            Return m_ActiveConnection.ExecuteDataset(strMRDQuery).Tables(0).DefaultView
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Find the most recent data query based on existing selections.
    ''' </summary>
    ''' <param name="p_SupressPaging">Whether to only return enough for one page or all.</param>
    ''' <returns>The query string to be used to find the most recent data.</returns>
    ''' <remarks></remarks>
    Private Function GetMostRecentQuery(Optional ByVal p_SupressPaging As Boolean = False) As String
        Dim intFromRecord As Integer
        Dim intToRecord As Integer
        Dim intCount As Integer
        Dim strMRDQuery As String
        Dim arrIds() As String = Nothing
        Dim dvIds As DataView
        Dim strSelection As String = ""
        Dim arrRequired() As String
        Dim strMRDIds As String

        ' Get the dv of all possibly data_nids
        dvIds = m_ActiveConnection.ExecuteDataset( _
          Me.MainQuery("", False, "") _
        ).Tables(0).DefaultView

        ' Strip out all but the most recent ones
        ' Get query and convert to comma separated list to use as Data_Nid input to further queries
        strMRDQuery = MRDQuery_New(dvIds)
        ' Back to the rows' own order, the selection's sort, so that a page holds its rows
        If strMRDQuery.Length > 0 Then
            Dim setMRDIds As New System.Collections.Generic.HashSet(Of String)(strMRDQuery.Split(","c))
            Dim lstMRDIds As New System.Collections.Generic.List(Of String)
            For Each drId As DataRow In dvIds.Table.Rows
                If setMRDIds.Contains(drId("Data_NId").ToString) Then lstMRDIds.Add(drId("Data_NId").ToString)
            Next
            strMRDQuery = String.Join(",", lstMRDIds)
        End If
        dvIds.Dispose()
        ' MRDQuery_New's result is treated as a comma-separated Data_NId list. An empty string
        ' means none, and "4,7,9" counts as 3 records.
        If strMRDQuery.Length > 0 Then
            arrIds = strMRDQuery.Split(",")
            intCount = arrIds.Length
        Else
            intCount = 0
        End If

        If intCount = 0 Then
            m_Records = 0
            m_PagingRequired = False
            m_Pages = 0
            Return ""
        End If


        m_Records = intCount
        m_PagingRequired = True

        ' Same paging rules as Data_GetDataView_Web: -99 selects the last page, and a
        ' PageNumber past the end is pulled back to it. These adjustments happen even when
        ' paging is suppressed.
        m_Pages = Math.Ceiling(intCount / m_userSelection.PageSize)

        If m_userSelection.PageNumber = -99 Then
            m_userSelection.PageNumber = m_Pages
        End If

        If m_userSelection.PageNumber > m_Pages Then
            m_userSelection.PageNumber = m_Pages
        End If

        ' Work out which records to include in dataview
        intFromRecord = (m_userSelection.PageNumber - 1) * m_userSelection.PageSize
        intToRecord = (m_userSelection.PageNumber * m_userSelection.PageSize) - 1

        ' Correct for last page if less than max number of records
        If (intToRecord) >= intCount Then
            intToRecord = intCount - 1
        End If

        ' Build up dataids selection if required
        If Not p_SupressPaging Then
            ' ReDim takes an upper bound, so the array holds to - from + 1 ids. For 120
            ' records at PageSize 50, page 2 copies ids 50 to 99 (50 in all) and page 3 copies
            ' ids 100 to 119 (20 in all).
            ReDim arrRequired(intToRecord - intFromRecord)
            Try
                Array.Copy(arrIds, intFromRecord, arrRequired, 0, intToRecord - intFromRecord + 1)
            Catch ex As Exception
                ' Problem with the selection getting the last few entries
                ' for the last page!
            End Try
            strMRDIds = String.Join(",", arrRequired)
        Else
            ' Suppressed paging passes every most-recent id to the final query.
            strMRDIds = String.Join(",", arrIds)
        End If

        ' Get the final query
        Return Me.MainQuery(strMRDIds, False, "")

    End Function

    ''' <summary>
    ''' DataView containing the Data_Nids that match the various user selected
    ''' filters and are the most recent data.  This is often used to render 
    ''' a grid for the data.
    ''' </summary>
    ''' <param name="p_SupressPaging">If true return all records to be returned based on user selections.
    ''' Otherwise, return the page size records.</param>
    ''' <returns>The dataview specifying the data_nids</returns>
    Public Function Data_GetMostRecent_Web(Optional ByVal p_SupressPaging As Boolean = False)

        Dim strMRDQuery As String = GetMostRecentQuery(p_SupressPaging)

        ' Return default datareader
        If strMRDQuery.Length > 0 Then
            ' The caller owns the reader and closes it. The method returns Nothing when no
            ' record qualifies.
            Return m_ActiveConnection.ExecuteReader(strMRDQuery)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' p_selectedType 1 is source, 2 is unit and 3 is subgroup, as in Data_GetUniqueList.
    ''' Returns an open reader, or Nothing when the type is unknown or its Deleted list is
    ''' blank.
    ''' </summary>
    Public Function Data_ChangeFilter(ByVal p_selectedType As Integer)
        Dim strsql As String = ""
        Dim objDataReader As Object
        Dim blnDeleteExisting As Boolean
        Select Case p_selectedType
            Case SelectionType.Source
                ' The meaning of SourceDeleted flips with FilterBySource. When the filter is
                ' off, the list holds Source_NIds and the query returns IUSNID_SourceNId keys
                ' with indicator, unit and subgroup names. When it is on, the list holds such
                ' keys (IUSNID 12 with source 3 is "12_3") and the query returns the distinct
                ' Source_NIds.
                blnDeleteExisting = Not (m_userSelection.FilterBySource)
                If m_userSelection.SourceDeleted.Length > 0 Then
                    strsql = "SELECT DISTINCT "

                    If blnDeleteExisting Then
                        strsql = strsql & DataBase.TypeCastToString("D.IUSNID", m_userSelection.ServerType) & " + '_' + " & DataBase.TypeCastToString("D.Source_NId", m_userSelection.ServerType) & " AS IUSS, I.Indicator_Name,I.indicator_Global,I.Indicator_Nid,U.Unit_Name," & _
                         " S.Subgroup_Val,U.Unit_Global,S.Subgroup_Val_Global "
                    Else
                        strsql = strsql & "D.Source_NId"
                    End If
                    ' Source names come from Indicator_Classifications, joined on IC_NId =
                    ' Source_NId.
                    strsql = strsql & ",IC.IC_Name,IC.IC_Global"

                    strsql = strsql & " FROM " & m_userSelection.DataPrefix & "Indicator_Classifications" _
          & m_userSelection.DefaultLanguage & " IC," & m_userSelection.DataPrefix & "Data D," & m_userSelection.DataPrefix & "Subgroup_Vals" _
          & m_userSelection.DefaultLanguage & " S," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & m_userSelection.DataPrefix & "Unit" _
          & m_userSelection.DefaultLanguage & " U," & m_userSelection.DataPrefix & "Indicator" _
                    & m_userSelection.DefaultLanguage & " I," & m_userSelection.DataPrefix & "Area" _
     & m_userSelection.DefaultLanguage & " A," & m_userSelection.DataPrefix & "TimePeriod T" _
                    & " WHERE S.Subgroup_Val_NId = IUS.Subgroup_Val_NId And IUS.Unit_NId = U.Unit_NId And IUS.Indicator_NId = I.Indicator_NId" _
                   & " AND D.IUSNID = IUS.IUSNId AND IC.IC_NId = D.Source_NId" _
          & " AND D.Timeperiod_Nid=T.TimePeriod_Nid AND D.Area_Nid=A.Area_Nid"

                    If m_userSelection.Indicators.Length > 0 Then
                        ' With ShowIUS the Indicators list holds IUSNIDs, so it filters
                        ' D.IUSNID instead of the indicator NId.
                        If Not m_userSelection.ShowIUS Then
                            strsql = strsql & " AND IUS.Indicator_Nid in (" & ToNumericList(m_userSelection.Indicators) & ") "
                        Else
                            strsql = strsql & " AND D.IUSNID in (" & ToNumericList(m_userSelection.Indicators) & ")"
                        End If
                    End If

                    ' Area and time filters apply only when their selection is non-empty, so a
                    ' blank selection does not restrict.
                    If m_userSelection.Areas.Length > 0 Then
                        strsql = strsql & " AND D.Area_NId in (" & ToNumericList(m_userSelection.Areas) & ")"
                    End If

                    If m_userSelection.Time.Length > 0 Then
                        strsql = strsql & " AND D.Timeperiod_NId in (" & ToNumericList(m_userSelection.Time) & ")"
                    End If

                    If blnDeleteExisting Then
                        strsql = strsql & " AND D.Source_NId IN (" & ToNumericList(m_userSelection.SourceDeleted) & ")"
                    Else
                        ' The keys are strings, so they go through ToQuotedList, and the SQL
                        ' side builds the same IUSNID_SourceNId form to compare against.
                        strsql = strsql & " AND " & DataBase.TypeCastToString("D.IUSNID", m_userSelection.ServerType) & " + '_' + " & DataBase.TypeCastToString("D.Source_NId", m_userSelection.ServerType) & " IN (" & ToQuotedList(m_userSelection.SourceDeleted) & ")"
                    End If
                End If
            Case SelectionType.Subgroup
                ' Same flip as for sources, keyed on Indicator_NId_Subgroup_Val_NId. With the
                ' filter on, the query returns distinct Subgroup_Val_NIds.
                blnDeleteExisting = Not (m_userSelection.FilterBySubGroup)
                If m_userSelection.SubgroupDeleted.Length > 0 Then
                    strsql = "SELECT DISTINCT "
                    If blnDeleteExisting Then
                        strsql = strsql & DataBase.TypeCastToString("I.Indicator_NId", m_userSelection.ServerType) & " + '_' + " & DataBase.TypeCastToString("S.Subgroup_Val_NId", m_userSelection.ServerType) & " AS ISG,I.Indicator_Name,I.indicator_Global,I.Indicator_Nid,"
                    Else
                        strsql = strsql & "S.Subgroup_Val_NId,"
                    End If
                    strsql = strsql & "S.Subgroup_Val,S.Subgroup_Val_Global "
                    strsql = strsql & " FROM " & m_userSelection.DataPrefix & "Indicator_Classifications" _
          & m_userSelection.DefaultLanguage & " IC," & m_userSelection.DataPrefix & "Data D," & m_userSelection.DataPrefix & "Subgroup_Vals" _
                          & m_userSelection.DefaultLanguage & " S," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & m_userSelection.DataPrefix & "Unit" _
          & m_userSelection.DefaultLanguage & " U," & m_userSelection.DataPrefix & "Indicator" _
                          & m_userSelection.DefaultLanguage & " I," & m_userSelection.DataPrefix & "Area" _
                           & m_userSelection.DefaultLanguage & " A," & m_userSelection.DataPrefix & "TimePeriod T" _
                          & " WHERE S.Subgroup_Val_NId = IUS.Subgroup_Val_NId AND IUS.Unit_NId = U.Unit_NId And IUS.Indicator_NId = I.Indicator_NId" _
                           & " AND D.IUSNID = IUS.IUSNId AND IC.IC_NId = D.Source_NId" _
          & " AND D.Timeperiod_Nid=T.TimePEriod_Nid AND D.Area_Nid=A.Area_Nid"

                    If m_userSelection.Indicators.Length > 0 Then
                        If Not m_userSelection.ShowIUS Then
                            strsql = strsql & " AND IUS.Indicator_Nid in (" & ToNumericList(m_userSelection.Indicators) & ") "
                        Else
                            strsql = strsql & " AND D.IUSNID in (" & ToNumericList(m_userSelection.Indicators) & ")"
                        End If
                    End If

                    If m_userSelection.Areas.Length > 0 Then
                        strsql = strsql & " AND D.Area_NId in (" & ToNumericList(m_userSelection.Areas) & ")"
                    End If

                    If m_userSelection.Time.Length > 0 Then
                        strsql = strsql & " AND D.Timeperiod_NId in (" & ToNumericList(m_userSelection.Time) & ")"
                    End If

                    If blnDeleteExisting Then
                        strsql = strsql & " AND S.Subgroup_Val_NId IN (" & ToNumericList(m_userSelection.SubgroupDeleted) & ")"
                    Else
                        strsql = strsql & " AND " & DataBase.TypeCastToString("I.Indicator_NId", m_userSelection.ServerType) & "+ '_' + " & DataBase.TypeCastToString("S.Subgroup_Val_NId", m_userSelection.ServerType) & " IN (" & ToQuotedList(m_userSelection.SubgroupDeleted) & ")"
                    End If

                End If
            Case SelectionType.Units
                ' Same flip as for sources, keyed on Indicator_NId_Unit_NId. With the filter
                ' on, the query returns distinct Unit_NIds.
                blnDeleteExisting = Not (m_userSelection.FilterByUnit)
                If m_userSelection.UnitDeleted.Length > 0 Then
                    strsql = "SELECT DISTINCT "
                    If blnDeleteExisting Then
                        strsql = strsql & DataBase.TypeCastToString("I.Indicator_NId", m_userSelection.ServerType) & "+ '_' + " & DataBase.TypeCastToString("U.Unit_NId", m_userSelection.ServerType) & " AS IU, I.Indicator_Name,I.indicator_Global,I.Indicator_Nid"
                    Else
                        strsql = strsql & "U.Unit_Nid"
                    End If
                    strsql = strsql & ",U.Unit_Name, U.Unit_Global"
                    strsql = strsql & " FROM " & m_userSelection.DataPrefix & "Indicator_Classifications" _
          & m_userSelection.DefaultLanguage & " IC," & m_userSelection.DataPrefix & "Data D," & m_userSelection.DataPrefix & "Subgroup_Vals" _
                          & m_userSelection.DefaultLanguage & " S," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & m_userSelection.DataPrefix & "Unit" _
          & m_userSelection.DefaultLanguage & " U," & m_userSelection.DataPrefix & "Indicator" _
                          & m_userSelection.DefaultLanguage & " I," & m_userSelection.DataPrefix & "Area" _
          & m_userSelection.DefaultLanguage & " A," & m_userSelection.DataPrefix & "TimePeriod T" _
                          & " WHERE S.Subgroup_Val_NId = IUS.Subgroup_Val_NId AND IUS.Unit_NId = U.Unit_NId And IUS.Indicator_NId = I.Indicator_NId" _
                          & " AND D.IUSNID = IUS.IUSNId AND IC.IC_NId = D.Source_NId" _
          & " AND D.Timeperiod_Nid=T.TimePEriod_Nid AND D.Area_Nid=A.Area_Nid"

                    If m_userSelection.Indicators.Length > 0 Then
                        If Not m_userSelection.ShowIUS Then
                            strsql = strsql & " AND IUS.Indicator_Nid in (" & ToNumericList(m_userSelection.Indicators) & ") "
                        Else
                            strsql = strsql & " AND D.IUSNID in (" & ToNumericList(m_userSelection.Indicators) & ")"
                        End If
                    End If

                    If m_userSelection.Areas.Length > 0 Then
                        strsql = strsql & " AND D.Area_NId in (" & ToNumericList(m_userSelection.Areas) & ")"
                    End If

                    If m_userSelection.Time.Length > 0 Then
                        strsql = strsql & " AND D.Timeperiod_NId in (" & ToNumericList(m_userSelection.Time) & ")"
                    End If

                    If blnDeleteExisting Then
                        strsql = strsql & " AND U.Unit_NId IN (" & ToNumericList(m_userSelection.UnitDeleted) & ")"
                    Else
                        strsql = strsql & " AND " & DataBase.TypeCastToString("I.Indicator_NId", m_userSelection.ServerType) & "+ '_' + " & DataBase.TypeCastToString("U.Unit_NId", m_userSelection.ServerType) & " IN (" & ToQuotedList(m_userSelection.UnitDeleted) & ")"
                    End If
                End If
        End Select

        ' objDataReader stays Nothing when no branch built a statement.
        If strsql.Length > 0 Then
            objDataReader = m_ActiveConnection.ExecuteReader(strsql)
        End If

        Return objDataReader

    End Function

    ''' <summary>
    ''' The Type codes 1 to 3 match p_selectedType in Data_ChangeFilter.
    ''' </summary>
    Public Function Data_GetUniqueList(ByVal [Type] As Integer) As Object

        Dim sql As String = ""

        Select Case [Type]

            Case 0  'All List (will be obsolete )
            Case SelectionType.Source  'Source List
                sql = SourceQuery
            Case SelectionType.Subgroup  'Subgroup List
                sql = SubgroupQuery
            Case SelectionType.Units  'Unit List
                sql = UnitQuery
            Case SelectionType.Indicator  'Indicator List
                sql = IndicatorQuery

        End Select

        Data_GetUniqueList = m_ActiveConnection.ExecuteReader(sql)

    End Function

    ''' <summary>
    ''' Keeps only items that parse as a Long under the invariant culture and rewrites them in
    ''' canonical form, so only digits, commas and minus signs reach the SQL. " 12, x, 007, -3"
    ''' gives "12,7,-3", and a blank or all-invalid list gives "".
    ''' </summary>
    Private Shared Function ToNumericList(ByVal p_List As String) As String
        Dim lstValues As New System.Collections.Generic.List(Of String)
        Dim lngValue As Long
        For Each strItem As String In p_List.Split(","c)
            If Long.TryParse(strItem.Trim(), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, lngValue) Then
                lstValues.Add(lngValue.ToString(System.Globalization.CultureInfo.InvariantCulture))
            End If
        Next
        Return String.Join(",", lstValues.ToArray())
    End Function

End Class
