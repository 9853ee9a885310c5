Partial Public Class QueryBase_Web
    Implements IDisposable

#Region "Datamembers"

    'UserSelection global dataref.
#End Region

    ''' <summary>
    ''' Runs a free-text search over area names, time periods, and indicator, unit and subgroup
    ''' names. It stores the matches as the user's selection and returns True only when Data holds
    ''' at least one row for that selection.
    ''' </summary>
    Public Function Data_TextSearch(ByVal p_SearchPattern As String) As Boolean
        Dim sAreaNIds As String
        Dim dsResult As DataSet
        Dim sIndicatorNIds() As String = Nothing
        Dim sIUSNIds As String
        Dim sSearchWords() As String
        Dim sSql As String
        Dim sSubgroupNIds() As String = Nothing
        Dim sTimeNIds As String
        Dim sUnitNIds() As String = Nothing
        Dim sWhere As String
        Dim bResult As Boolean
        Dim sTempWords(), sWords() As String
        Dim iWord, iPart, iIndex As Integer
        Dim drIndicator, drTime, drArea As IDataReader

        ' Quoted phrases are kept whole. Splitting on the double quote puts text outside quotes at
        ' even indexes and quoted text at odd ones, so a balanced pattern gives an odd piece
        ' count. When isEvenNumber reports the count as even, as with one stray quote, the pattern
        ' is split on spaces alone instead.
        sSearchWords = p_SearchPattern.Split(""""c)
        If isEvenNumber(sSearchWords.Length) Then
            sSearchWords = p_SearchPattern.Split(" "c)
        Else
            ' For example, rate "primary school" splits into "rate ", "primary school" and "".
            ' Piece 0 is split on spaces to give rate, piece 1 is taken whole, and piece 2 is
            ' blank and skipped. This leaves the words rate and primary school.
            For iWord = 0 To sSearchWords.Length - 1
                If sSearchWords(iWord).Trim.Length > 0 Then
                    If isEvenNumber(iWord) Then
                        sTempWords = sSearchWords(iWord).Split(" "c)
                        For iPart = 0 To sTempWords.Length - 1
                            If sTempWords(iPart).Trim.Length > 0 Then
                                If IsNothing(sWords) Then
                                    ' sWords grows by one slot per word through ReDim Preserve;
                                    ' the first word creates it.
                                    ReDim sWords(0)
                                Else
                                    ReDim Preserve sWords(sWords.Length)
                                End If
                                sWords(sWords.Length - 1) = sTempWords(iPart)
                            End If
                        Next
                    Else
                        If IsNothing(sWords) Then
                            ReDim sWords(0)
                        Else
                            ReDim Preserve sWords(sWords.Length)
                        End If
                        sWords(sWords.Length - 1) = sSearchWords(iWord)
                    End If
                End If
            Next
            ' A pattern holding only quotes and blanks leaves sWords empty, so the search returns
            ' False before any query runs.
            If IsNothing(sWords) Then Return False
            sSearchWords = Nothing
            ' Copies the collected words into sSearchWords so the code below reads one array for
            ' both parsing paths.
            ReDim sSearchWords(sWords.Length - 1)
            sWords.CopyTo(sSearchWords, 0)
            sTempWords = Nothing
            sWords = Nothing
        End If

        dsResult = New DataSet
        sWhere = ""
        For iIndex = 0 To sSearchWords.Length - 1
            If sWhere.Length > 0 Then
                sWhere &= " OR "
            End If
            ' Each word becomes one LIKE test containing the {REPLACE} placeholder, and the tests
            ' are joined by OR. For example, rate and primary school give "{REPLACE} LIKE '%rate%'
            ' OR {REPLACE} LIKE '%primary school%'". The placeholder is swapped for each table's
            ' text column below, so one clause serves all five lookups.
            sWhere = sWhere & "{REPLACE} LIKE '%" & RemoveQuotes(sSearchWords(iIndex)) & "%'"
        Next

        sIUSNIds = ""
        sAreaNIds = ""
        sTimeNIds = ""
        With m_ActiveConnection
            'Areas
            sAreaNIds = ""
            ' Matching area NIds are gathered into a comma-separated string such as "12,40"; time
            ' period NIds are gathered the same way below.
            sSql = "SELECT DISTINCT Area_NId FROM " & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " WHERE " & Replace(sWhere, "{REPLACE}", "Area_Name")
            Dim oAreaReader As Object = .ExecuteReader(sSql, CommandBehavior.Default)
            While oAreaReader.read
                If sAreaNIds.Length > 0 Then
                    sAreaNIds &= ","
                End If
                sAreaNIds = sAreaNIds & oAreaReader.item(0).ToString
            End While
            oAreaReader.close()
            oAreaReader = Nothing

            'Time periods
            sSql = "SELECT DISTINCT Timeperiod_NId FROM " & m_userSelection.DataPrefix & "Timeperiod WHERE " & Replace(sWhere, "{REPLACE}", "Timeperiod")
            Dim oTimeReader As Object = .ExecuteReader(sSql, CommandBehavior.Default)
            While oTimeReader.read
                If sTimeNIds.Length > 0 Then
                    sTimeNIds &= ","
                End If
                sTimeNIds = sTimeNIds & oTimeReader.item(0).ToString
            End While
            oTimeReader.close()
            oTimeReader = Nothing

            'Indicators
            sSql = "SELECT DISTINCT Indicator_Nid FROM " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " WHERE " & Replace(sWhere, "{REPLACE}", "Indicator_Name")
            ' Indicator, unit and subgroup NIds go into arrays instead. Any value already present
            ' is skipped via Array.IndexOf, so each array can be joined below without repeats.
            Dim oIndicatorReader As Object = .ExecuteReader(sSql, CommandBehavior.Default)
            While oIndicatorReader.read
                If IsNothing(sIndicatorNIds) Then
                    ReDim sIndicatorNIds(0)
                    sIndicatorNIds(0) = oIndicatorReader.item(0).ToString
                Else
                    If Array.IndexOf(sIndicatorNIds, oIndicatorReader.item(0).ToString) = -1 Then
                        ReDim Preserve sIndicatorNIds(sIndicatorNIds.Length)
                        sIndicatorNIds(sIndicatorNIds.Length - 1) = oIndicatorReader.item(0).ToString
                    End If
                End If
            End While
            oIndicatorReader.close()
            oIndicatorReader = Nothing

            'Units
            sSql = "SELECT DISTINCT Unit_Nid FROM " & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " WHERE " & Replace(sWhere, "{REPLACE}", "Unit_Name")
            Dim oUnitReader As Object = .ExecuteReader(sSql, CommandBehavior.Default)
            While oUnitReader.read
                If IsNothing(sUnitNIds) Then
                    ReDim sUnitNIds(0)
                    sUnitNIds(0) = oUnitReader.item(0).ToString
                Else
                    If Array.IndexOf(sUnitNIds, oUnitReader.item(0).ToString) = -1 Then
                        ReDim Preserve sUnitNIds(sUnitNIds.Length)
                        sUnitNIds(sUnitNIds.Length - 1) = oUnitReader.item(0).ToString
                    End If
                End If
            End While
            oUnitReader.close()
            oUnitReader = Nothing

            'Subgroups
            sSql = "SELECT DISTINCT Subgroup_Val_Nid FROM " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " WHERE " & Replace(sWhere, "{REPLACE}", "Subgroup_Val")
            Dim oSubgroupReader As Object = .ExecuteReader(sSql, CommandBehavior.Default)
            While oSubgroupReader.read
                If IsNothing(sSubgroupNIds) Then
                    ReDim sSubgroupNIds(0)
                    sSubgroupNIds(0) = oSubgroupReader.item(0).ToString
                Else
                    If Array.IndexOf(sSubgroupNIds, oSubgroupReader.item(0).ToString) = -1 Then
                        ReDim Preserve sSubgroupNIds(sSubgroupNIds.Length)
                        sSubgroupNIds(sSubgroupNIds.Length - 1) = oSubgroupReader.item(0).ToString
                    End If
                End If
            End While
            oSubgroupReader.close()
            oSubgroupReader = Nothing

            'Indicator - Unit - Subgroup combinations
            sSql = ""
            ' An IUS row qualifies when its indicator, unit or subgroup matched, because the three
            ' IN lists are joined with OR. If none of the three matched, no query runs and
            ' sIUSNIds stays empty.
            If Not IsNothing(sIndicatorNIds) Then
                sSql = sSql & "Indicator_Nid IN(" & String.Join(",", sIndicatorNIds) & ")"
            End If
            If Not IsNothing(sUnitNIds) Then
                If sSql.Length > 0 Then
                    sSql &= " OR "
                End If
                sSql = sSql & "Unit_Nid IN (" & String.Join(",", sUnitNIds) & ")"
            End If
            If Not IsNothing(sSubgroupNIds) Then
                If sSql.Length > 0 Then
                    sSql &= " OR "
                End If
                sSql = sSql & "Subgroup_Val_Nid IN(" & String.Join(",", sSubgroupNIds) & ")"
            End If
            If sSql.Length > 0 Then
                sSql = "SELECT DISTINCT IUSNId FROM " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup WHERE " & sSql
                Dim oIUSReader As Object = .ExecuteReader(sSql, CommandBehavior.Default)
                While oIUSReader.read
                    If sIUSNIds.Length > 0 Then
                        sIUSNIds &= ","
                    End If
                    sIUSNIds = sIUSNIds & oIUSReader.item(0).ToString
                End While
                oIUSReader.close()
                oIUSReader = Nothing
            Else
                sIUSNIds = ""
            End If
        End With

        ' Proceeds when any of IUS, time or area matched. ShowIUS True tells the report methods
        ' that Indicators holds IUSNIds, not indicator NIds.
        If sIUSNIds.Length > 0 OrElse sTimeNIds.Length > 0 OrElse sAreaNIds.Length > 0 Then
            m_userSelection.ShowIUS = True
            m_userSelection.Indicators = sIUSNIds
            m_userSelection.Time = sTimeNIds
            m_userSelection.Areas = sAreaNIds

            ' A dimension with no match is filled from the matching auto-select reader, so the
            ' search narrows only the dimensions it hit. For example, a word matching only an area
            ' keeps that area and takes its IUSNIds and time periods from Indicator_GetAutoSelect
            ' and Time_GetAutoSelect.
            If sIUSNIds.Length <= 0 Then
                drIndicator = Indicator_GetAutoSelect(-1, True, True, "")
                With drIndicator
                    While .Read
                        If sIUSNIds.Length > 0 Then
                            sIUSNIds &= ","
                        End If
                        sIUSNIds &= .Item("IUSNId").ToString
                    End While
                    .Close()
                End With
            End If
            ' Indicators, Time and Areas are written again after each fill, so the saved selection
            ' holds the completed lists.
            m_userSelection.Indicators = sIUSNIds

            If sTimeNIds.Length <= 0 Then
                drTime = Time_GetAutoSelect(True, True)
                With drTime
                    While .Read
                        If sTimeNIds.Length > 0 Then
                            sTimeNIds &= ","
                        End If
                        sTimeNIds &= .Item("Timeperiod_NId").ToString
                    End While
                    .Close()
                End With
            End If
            m_userSelection.Time = sTimeNIds

            If sAreaNIds.Length <= 0 Then
                drArea = Area_GetAutoSelect(-1, 1, 0, True, False, True, True, "")
                With drArea
                    While .Read
                        If sAreaNIds.Length > 0 Then
                            sAreaNIds &= ","
                        End If
                        sAreaNIds &= .Item("Area_NId").ToString
                    End While
                    .Close()
                End With
            End If
            m_userSelection.Areas = sAreaNIds
            ' Save runs before the data check, so the selection is kept whatever the count below
            ' returns.
            m_userSelection.Save()

            'Check that data exists for the selection
            sSql = "SELECT COUNT(*) FROM " & m_userSelection.DataPrefix & "Data"
            ' Counts Data rows whose IUSNId, time period and area all fall in the chosen lists,
            ' joining whichever lists are present with AND.
            sWhere = ""
            If sIUSNIds.Length > 0 Then
                sWhere = sWhere & " IUSNID in (" & sIUSNIds & " ) "
            End If
            If sTimeNIds.Length > 0 Then
                If sWhere.Length > 0 Then
                    sWhere &= " AND "
                End If
                sWhere = sWhere & " Timeperiod_Nid in (" & sTimeNIds & ") "
            End If
            If sAreaNIds.Length > 0 Then
                If sWhere.Length > 0 Then
                    sWhere &= " AND "
                End If
                sWhere = sWhere & " Area_NId in (" & sAreaNIds & ") "
            End If
            If sWhere.Length > 0 Then
                sSql = sSql & " WHERE " & sWhere
            End If
            ' Any positive count returns True at once.
            If CInt(m_ActiveConnection.ExecuteScalar(sSql)) > 0 Then
                Return True
            End If
        End If
        ' bResult keeps its default of False, which is the result when nothing matched or the
        ' count is zero.
        Return bResult
    End Function

    ''' <summary>
    ''' Returns True when NOTES_DATA holds any row, since CBool turns a non-zero count into True.
    ''' Any exception is caught and the function returns its default, False.
    ''' </summary>
    Public Function isDFIDNotesAvailable() As Boolean
        With m_ActiveConnection
            Try
                isDFIDNotesAvailable = CBool(.ExecuteScalar("SELECT COUNT(*) FROM " & m_userSelection.DataPrefix & "NOTES_DATA"))
                Exit Function
            Catch ex As Exception
            End Try
        End With
    End Function

    ''' <summary>
    ''' Returns the ExecuteReader result over the approved notes (Notes_Approved &lt;&gt; 0)
    ''' attached to one data row, with profile and classification names. The joins leave out notes
    ''' without a matching profile or classification row. Created_Notes_Sort, Type_Notes_Sort,
    ''' Notes_Sort and Data_Notes run this same statement, and none of them adds an ORDER BY.
    ''' </summary>
    Public Function Author_Notes_Sort(ByVal p_DataId As Integer) As Object
        Dim sSql As String = ""
        sSql = "SELECT N.Notes_NId, N.Notes, N.Notes_DateTime,NP.Profile_Name,NC.Classification_Name FROM " & m_userSelection.DataPrefix & "Notes_Profile AS NP," & m_userSelection.DataPrefix & "Notes_Classification" & m_userSelection.DefaultLanguage & " AS NC," & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage & " AS N," & m_userSelection.DataPrefix & "Notes_Data AS ND WHERE NC.Classification_NId = N.Classification_NId AND NP.Profile_NId = N.Profile_NId AND N.Notes_NId=ND.Notes_NId AND N.Notes_Approved <> 0 AND ND.Data_NId =" & p_DataId
        Return m_ActiveConnection.ExecuteReader(sSql, CommandBehavior.Default)
    End Function

    ''' <summary>
    ''' Runs the same statement as Author_Notes_Sort for one data NId.
    ''' </summary>
    Public Function Created_Notes_Sort(ByVal p_DataId As Integer) As Object
        Dim sSql As String = ""
        sSql = "SELECT N.Notes_NId, N.Notes, N.Notes_DateTime,NP.Profile_Name,NC.Classification_Name FROM " & m_userSelection.DataPrefix & "Notes_Profile AS NP," & m_userSelection.DataPrefix & "Notes_Classification" & m_userSelection.DefaultLanguage & " AS NC," & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage & " AS N," & m_userSelection.DataPrefix & "Notes_Data AS ND WHERE NC.Classification_NId = N.Classification_NId AND NP.Profile_NId = N.Profile_NId AND N.Notes_NId=ND.Notes_NId AND N.Notes_Approved <> 0 AND ND.Data_NId =" & p_DataId
        Return m_ActiveConnection.ExecuteReader(sSql, CommandBehavior.Default)
    End Function

    ''' <summary>
    ''' Runs the same statement as Author_Notes_Sort for one data NId.
    ''' </summary>
    Public Function Type_Notes_Sort(ByVal p_DataId As Integer) As Object
        Dim sSql As String = ""
        sSql = "SELECT N.Notes_NId, N.Notes, N.Notes_DateTime,NP.Profile_Name,NC.Classification_Name FROM " & m_userSelection.DataPrefix & "Notes_Profile AS NP," & m_userSelection.DataPrefix & "Notes_Classification" & m_userSelection.DefaultLanguage & " AS NC," & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage & " AS N," & m_userSelection.DataPrefix & "Notes_Data AS ND WHERE NC.Classification_NId = N.Classification_NId AND NP.Profile_NId = N.Profile_NId AND N.Notes_NId=ND.Notes_NId AND N.Notes_Approved <> 0 AND ND.Data_NId =" & p_DataId
        Return m_ActiveConnection.ExecuteReader(sSql, CommandBehavior.Default)
    End Function

    ''' <summary>
    ''' Runs the same statement as Author_Notes_Sort for one data NId.
    ''' </summary>
    Public Function Notes_Sort(ByVal p_DataId As Integer) As Object
        Dim sSql As String = ""
        sSql = "SELECT N.Notes_NId, N.Notes, N.Notes_DateTime,NP.Profile_Name,NC.Classification_Name FROM " & m_userSelection.DataPrefix & "Notes_Profile AS NP," & m_userSelection.DataPrefix & "Notes_Classification" & m_userSelection.DefaultLanguage & " AS NC," & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage & " AS N," & m_userSelection.DataPrefix & "Notes_Data AS ND WHERE NC.Classification_NId = N.Classification_NId AND NP.Profile_NId = N.Profile_NId AND N.Notes_NId=ND.Notes_NId AND N.Notes_Approved <> 0 AND ND.Data_NId =" & p_DataId
        Return m_ActiveConnection.ExecuteReader(sSql, CommandBehavior.Default)
    End Function

    ''' <summary>
    ''' Runs the same statement as Author_Notes_Sort; p_DataId is an Integer, so it is concatenated
    ''' as a plain number.
    ''' </summary>
    Public Function Data_Notes(ByVal p_DataId As Integer) As Object
        With m_ActiveConnection
            Return .ExecuteReader("SELECT N.Notes_NId, N.Notes, N.Notes_DateTime,NP.Profile_Name,NC.Classification_Name FROM " & m_userSelection.DataPrefix & "Notes_Profile AS NP," & m_userSelection.DataPrefix & "Notes_Classification" & m_userSelection.DefaultLanguage & " AS NC," & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage & " AS N," & m_userSelection.DataPrefix & "Notes_Data AS ND WHERE NC.Classification_NId = N.Classification_NId AND NP.Profile_NId = N.Profile_NId AND N.Notes_NId=ND.Notes_NId AND N.Notes_Approved <> 0 AND ND.Data_NId =" & p_DataId, CommandBehavior.Default)
        End With
    End Function

    ''' <summary>
    ''' Lists Data_Nid, note NId and note text for each link between the given data rows and notes.
    ''' p_DataIds passes through ToNIdList before the IN list. Unlike the reader methods above, this
    ''' adds no Notes_Approved filter, so unapproved notes are included.
    ''' </summary>
    Public Function Data_Notes_DV(ByVal p_DataIds As String) As DataView
        Return ExtractDataView("SELECT ND.Data_Nid,N.Notes_NId,N.Notes FROM " & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage & " AS N," & m_userSelection.DataPrefix & "Notes_Data AS ND WHERE N.Notes_NId=ND.Notes_NId AND ND.Data_NId IN (" & ToNIdList(p_DataIds) & ")")
    End Function

    ''' <summary>
    ''' With GetUniqueNotes True, Data_Nid is dropped and DISTINCT returns each note once, even when
    ''' it is linked to several of the data rows. False gives the same rows as the one-argument
    ''' overload.
    ''' </summary>
    Public Function Data_Notes_DV(ByVal p_Dataids As String, ByVal GetUniqueNotes As Boolean) As DataView
        If GetUniqueNotes Then
            Return ExtractDataView("SELECT DISTINCT N.Notes_Nid,N.Notes FROM " & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage & " AS N," & m_userSelection.DataPrefix & "Notes_Data AS ND WHERE N.Notes_NId=ND.Notes_NId AND ND.Data_NId IN (" & ToNIdList(p_Dataids) & ")")
        End If
        Return ExtractDataView("SELECT ND.Data_Nid,N.Notes_Nid,N.Notes FROM " & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage & " AS N," & m_userSelection.DataPrefix & "Notes_Data AS ND WHERE N.Notes_NId=ND.Notes_NId AND ND.Data_NId IN (" & ToNIdList(p_Dataids) & ")")
    End Function

    ''' <summary>
    ''' Any exception from ExecuteReader is caught and Nothing is returned, so callers must test for
    ''' Nothing before reading.
    ''' </summary>
    Public Function Data_Notes_Classifications() As IDataReader
        Dim drClassifications As IDataReader = Nothing
        Try
            With m_ActiveConnection
                drClassifications = .ExecuteReader("SELECT DISTINCT * FROM " & m_userSelection.DataPrefix & "Notes_Classification" & m_userSelection.DefaultLanguage & " ORDER BY Classification_Name", CommandBehavior.Default)
            End With
        Catch ex As Exception
        End Try
        Return drClassifications
    End Function

    ''' <summary>
    ''' Returns profiles sorted by name; there is no exception handling here, so failures reach the
    ''' caller.
    ''' </summary>
    Public Function Data_Notes_Profiles() As IDataReader
        Return m_ActiveConnection.ExecuteReader("SELECT DISTINCT Profile_NId,Profile_Name FROM " & m_userSelection.DataPrefix & "Notes_Profile ORDER BY Profile_Name", CommandBehavior.Default)
    End Function

End Class
