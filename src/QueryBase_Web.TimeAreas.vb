#Region "Imports"
Imports DI5_DB
#End Region

Partial Public Class QueryBase_Web
    Implements IDisposable

#Region "Declarations"

    ''' <summary>
    ''' Returns a comma separated list of whole numbers for use in SQL numeric and IN clauses
    ''' </summary>
    Private Shared Function ToNumberList(ByVal p_Values As String) As String
        ' Splits on commas and parses each trimmed item as a Long with invariant culture, so any
        ' item that is not a whole number throws before any SQL is built. This covers an empty
        ' item as in "1,,2", a decimal such as "1.5", or a value beyond the Long range. A Nothing
        ' argument fails at Split.
        Dim sItems() As String = p_Values.Split(","c)
        For iIndex As Integer = 0 To sItems.Length - 1
            ' Writing back the parsed number rather than the original text means only digits and
            ' an optional minus sign reach the SQL; for example, " +05 " becomes "5".
            sItems(iIndex) = Long.Parse(sItems(iIndex).Trim(), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Next
        ' Items are rejoined with bare commas, so " 7, -3 " comes out as "7,-3", ready to sit
        ' inside an IN (...) list.
        Return String.Join(",", sItems)
    End Function

    ''' <summary>
    ''' Returns a comma separated list of quoted strings or whole numbers for use in SQL IN clauses
    ''' </summary>
    Private Shared Function ToLiteralList(ByVal p_Values As String) As String
        ' Accepts only a non-empty comma list whose items are either single-quoted strings, with
        ' any inner quote doubled, or optionally negative integers, with whitespace allowed around
        ' items. \z anchors at the true end, so a trailing newline fails. For example, "'2001',
        ' '2002'", "'O''Brien'" and "12,-4" pass, while "'a'b'", "abc" and "" throw
        ' ArgumentException.
        If p_Values Is Nothing OrElse Not System.Text.RegularExpressions.Regex.IsMatch(p_Values, "^\s*(?:'(?:[^']|'')*'|-?\d+)\s*(?:,\s*(?:'(?:[^']|'')*'|-?\d+)\s*)*\z") Then
            Throw New ArgumentException("Invalid value list.", "p_Values")
        End If
        ' The value is only validated, not changed, so callers must already supply the quotes
        ' around text items.
        Return p_Values
    End Function

#End Region

#Region "Indicator & Subgroup queries"
    ''' <summary>
    ''' Gets the indicator classifications
    ''' </summary>
    Public Function Indicator_GetTreeNodes(ByVal p_Classification As Integer, ByVal p_ParentNId As Integer)
        ' The function has no As clause, so it returns Object; the parent NId is an Integer and is
        ' concatenated straight into the WHERE text.
        Dim sSql As String
        ' The table name is the data prefix, then the base name, then the default-language suffix.
        ' Every query in this class builds its table names this way.
        sSql = "SELECT A.IC_NID,A.IC_Name,A.IC_GLOBAL ,A.IC_GId FROM " + m_userSelection.DataPrefix + "Indicator_Classifications" & m_userSelection.DefaultLanguage _
            & " A WHERE A.IC_Parent_NID=" & p_ParentNId & "  AND A.IC_Type='"

        ' Maps the classification enum to the two-letter IC_Type code written between the quotes
        ' opened above. An enum value not listed here appends no code.
        Select Case p_Classification
            Case ClassificationType.Sector  'SC - Subject Classification
                sSql += "SC"
            Case ClassificationType.CF  'CF - Custom Classification
                sSql += "CF"
            Case ClassificationType.Convention  'CN - Constants
                sSql += "CN"
            Case ClassificationType.Goal  'GL - Global Classification
                sSql += "GL"
            Case ClassificationType.Institution  'IT - International Treaties
                sSql += "IT"
            Case ClassificationType.Source  'SR - Source
                sSql += "SR"
            Case ClassificationType.Theme  'TH - Themes
                sSql += "TH"
        End Select
        ' Closes the IC_Type literal opened in the first statement; results are sorted by
        ' classification name.
        sSql += "' ORDER BY A.IC_Name"
        ' Returns the reader from the active connection as Object, so callers must cast it to use
        ' it.
        Return m_ActiveConnection.ExecuteReader(sSql, CommandBehavior.Default)
    End Function

    ''' <summary>
    ''' Integer-typed overload: iSearchElement picks the table (Indicator, Subgroup_Vals or Unit)
    ''' and iSearchType picks the column (GId, NId or name). Both are compared against the
    ''' SelectionType and SearchType enum values.
    ''' </summary>
    Public Function GetElementDetails(ByVal sSearchValue As String, ByVal iSearchType As Integer, ByVal iSearchElement As Integer) As DataView
        Dim sSqlString As String = ""

        '********************************************************************
        'Parameters
        '   iSearchElement  1   Country
        '                   2   Unit
        '                   3   Subgroup
        '                   4   Indicator
        Select Case iSearchElement
            'Indicator
            Case SelectionType.Indicator
                ' Indicator rows are read from the language-specific indicator table, using the
                ' same prefix-plus-language naming as the other queries.
                sSqlString = "SELECT Indicator_NId, Indicator_Name, Indicator_GId, Indicator_Global FROM " + m_userSelection.DataPrefix + "Indicator" & m_userSelection.DefaultLanguage
                Select Case iSearchType
                    ' The text matches for GId and Name double any single quote, so O'Brien is
                    ' sent as 'O''Brien'.
                    Case SearchType.GUID
                        'GID
                        sSqlString += " WHERE Indicator_GId='" & Replace(sSearchValue, "'", "''") & "'"
                    ' The NId value goes through ToNumberList, so a non-numeric value throws
                    ' before the query runs.
                    Case SearchType.NId
                        'NID
                        sSqlString += " WHERE Indicator_NId=" & ToNumberList(sSearchValue) & ""
                    Case SearchType.Name
                        'Name
                        sSqlString += " WHERE Indicator_Name='" & Replace(sSearchValue, "'", "''") & "'"
                End Select

                'Subgroup
            Case SelectionType.Subgroup
                ' Same pattern as the indicator branch, against the Subgroup_Vals table, whose
                ' name column is Subgroup_Val.
                sSqlString = "SELECT Subgroup_Val_NId, Subgroup_Val, Subgroup_Val_GId, Subgroup_Val_Global FROM " + m_userSelection.DataPrefix + "Subgroup_Vals" & m_userSelection.DefaultLanguage
                Select Case iSearchType
                    Case SearchType.GUID
                        'GID
                        sSqlString += " WHERE Subgroup_Val_GId='" & Replace(sSearchValue, "'", "''") & "'"
                    Case SearchType.NId
                        'NID
                        sSqlString += " WHERE Subgroup_Val_NId=" & ToNumberList(sSearchValue) & ""
                    Case SearchType.Name
                        'Name
                        sSqlString += " WHERE Subgroup_Val='" & Replace(sSearchValue, "'", "''") & "'"
                End Select

                'Unit
            Case SelectionType.Units
                ' Same pattern again, against the Unit table.
                sSqlString = "SELECT Unit_NId, Unit_Name, Unit_GId, Unit_Global FROM " + m_userSelection.DataPrefix + "Unit" & m_userSelection.DefaultLanguage
                Select Case iSearchType
                    Case SearchType.GUID
                        'GId
                        sSqlString += " WHERE Unit_GId='" & Replace(sSearchValue, "'", "''") & "'"
                    Case SearchType.NId
                        'NId
                        sSqlString += " WHERE Unit_NId=" & ToNumberList(sSearchValue) & ""
                    Case SearchType.Name
                        'Unit_Name
                        sSqlString += " WHERE Unit_Name='" & Replace(sSearchValue, "'", "''") & "'"
                End Select

        End Select

        ' The finished SQL is handed to ExtractDataView, which this class uses whenever it returns
        ' a DataView rather than a reader.
        Return ExtractDataView(sSqlString)

    End Function


    ''' <summary>
    '''  Function to return the element details based on the search type
    '''  search value, search type and search selection criteria
    ''' </summary>
    ''' <param name="p_SearchValue">Contains indicator/subgroups/unit values like 'GId'. 'Nid' or 'name'</param>
    ''' <param name="p_SearchType">Enumeration type GID = 0, NID = 1, Name = 2</param>
    ''' <param name="p_SearchElement">Enumeration type that indicates Indicator = 4, Subgroup =3, Unit = 2</param>
    ''' <param name="p_UseInClause">For a string type p_SearchValue, when set true, the search values will be strung together within the ' quotes and comma seperated for use in SQL IN clause </param>
    ''' <returns>A dataview containing either the indicator or subgroups or unit information</returns>
    ''' <remarks>The p_SearchValue can be a single element or multiple element in a comma seperated string</remarks>
    Public Function GetElementDetails(ByVal p_SearchValue As String, ByVal p_SearchType As SearchType, ByVal p_SearchElement As SelectionType, ByVal p_UseInClause As Boolean) As DataView

        ' Typed overload that adds p_UseInClause. With it set, GId and Name values go to
        ' ToLiteralList, so the caller must pass an already quoted list such as "'G1','G2'". A
        ' bare abc throws ArgumentException. With it clear, a single raw value is quoted and
        ' escaped here instead.
        Dim sSqlString As String = ""

        '********************************************************************
        'Parameters
        '   iSearchElement  1   Country
        '                   2   Unit
        '                   3   Subgroup
        '                   4   Indicator

        Select Case p_SearchElement
            'Indicator
            Case SelectionType.Indicator
                sSqlString = "SELECT Indicator_NId, Indicator_Name, Indicator_GId, Indicator_Global FROM " + m_userSelection.DataPrefix + "Indicator" & m_userSelection.DefaultLanguage
                ' The search type picks the column; each case then picks either an IN list or a
                ' single equality.
                Select Case p_SearchType
                    Case SearchType.GUID
                        ' IN mode: the text list is checked but not re-quoted, so items keep the
                        ' exact quoting the caller gave them.
                        If (p_UseInClause) Then
                            sSqlString += " WHERE Indicator_GId in (" & ToLiteralList(p_SearchValue) & ")"
                        Else
                            sSqlString += " WHERE Indicator_GId='" & Replace(p_SearchValue, "'", "''") & "'"
                        End If
                    ' Both NId forms go through ToNumberList. For example, "3, 4" becomes IN
                    ' (3,4).
                    Case SearchType.NId
                        'NID
                        If (p_UseInClause) Then
                            sSqlString += " WHERE Indicator_NId in (" & ToNumberList(p_SearchValue) & ")"
                        Else
                            sSqlString += " WHERE Indicator_NId=" & ToNumberList(p_SearchValue) & ""
                        End If
                    ' The Name search follows the same two paths as GId: a validated quoted list,
                    ' or one escaped literal.
                    Case SearchType.Name
                        'Name
                        If (p_UseInClause) Then
                            sSqlString += " WHERE Indicator_Name in (" & ToLiteralList(p_SearchValue) & ")"
                        Else
                            sSqlString += " WHERE Indicator_Name='" & Replace(p_SearchValue, "'", "''") & "'"
                        End If
                End Select

                'Subgroup
            Case SelectionType.Subgroup
                ' The subgroup branch mirrors the indicator branch column for column, using the
                ' Subgroup_Val* columns.
                sSqlString = "SELECT Subgroup_Val_NId, Subgroup_Val, Subgroup_Val_GId, Subgroup_Val_Global FROM " + m_userSelection.DataPrefix + "Subgroup_Vals" & m_userSelection.DefaultLanguage
                Select Case p_SearchType
                    Case SearchType.GUID
                        If (p_UseInClause) Then
                            sSqlString += " WHERE Subgroup_Val_GId IN (" & ToLiteralList(p_SearchValue) & ")"
                        Else
                            sSqlString += " WHERE Subgroup_Val_GId='" & Replace(p_SearchValue, "'", "''") & "'"
                        End If
                    Case SearchType.NId
                        'NID
                        If (p_UseInClause) Then
                            sSqlString += " WHERE Subgroup_Val_NId in (" & ToNumberList(p_SearchValue) & ")"
                        Else
                            sSqlString += " WHERE Subgroup_Val_NId=" & ToNumberList(p_SearchValue) & ""
                        End If
                    Case SearchType.Name
                        'Name
                        If (p_UseInClause) Then
                            sSqlString += " WHERE Subgroup_Val in (" & ToLiteralList(p_SearchValue) & ")"
                        Else
                            sSqlString += " WHERE Subgroup_Val='" & Replace(p_SearchValue, "'", "''") & "'"
                        End If
                End Select

                'Unit
            Case SelectionType.Units
                ' The unit branch mirrors it again with the Unit_* columns. Any change to one
                ' branch usually needs the same change in all three.
                sSqlString = "SELECT Unit_NId, Unit_Name, Unit_GId, Unit_Global FROM " + m_userSelection.DataPrefix + "Unit" & m_userSelection.DefaultLanguage
                Select Case p_SearchType
                    Case SearchType.GUID
                        If (p_UseInClause) Then
                            sSqlString += " WHERE Unit_GId IN (" & ToLiteralList(p_SearchValue) & ")"
                        Else
                            sSqlString += " WHERE Unit_GId='" & Replace(p_SearchValue, "'", "''") & "'"
                        End If
                    Case SearchType.NId
                        'NId
                        If (p_UseInClause) Then
                            sSqlString += " WHERE Unit_NId IN (" & ToNumberList(p_SearchValue) & ")"
                        Else
                            sSqlString += " WHERE Unit_NId=" & ToNumberList(p_SearchValue) & ""
                        End If
                    Case SearchType.Name
                        'Unit_Name
                        If (p_UseInClause) Then
                            sSqlString += " WHERE Unit_Name IN (" & ToLiteralList(p_SearchValue) & ")"
                        Else
                            sSqlString += " WHERE Unit_Name='" & Replace(p_SearchValue, "'", "''") & "'"
                        End If
                End Select
        End Select
        ' An element or search type outside the handled cases adds no WHERE clause to the string
        ' passed on here.
        Return ExtractDataView(sSqlString)

    End Function

    ''' <summary>
    ''' Gets the indicator classifications IC_Selected
    ''' </summary>
    Public Function IC_Selected(ByVal p_ClassificationType As Integer)

        ' Builds the two-letter type code first, so the main SQL below can embed it in one piece.
        Dim sType As String = ""
        Dim sSql As String
        Select Case p_ClassificationType
            Case ClassificationType.Sector  'SC - Subject Classification
                sType += "SC"
            Case ClassificationType.Goal  'GL - Global Classification
                sType += "GL"
            Case ClassificationType.CF  'CF - Custom Classification
                sType += "CF"
            Case ClassificationType.Theme  'TH - Themes
                sType += "TH"
            Case ClassificationType.Source  'SR - Source
                sType += "SR"
            Case ClassificationType.Institution  'IT - International Treaties
                sType += "IT"
            Case ClassificationType.Convention  'CN - Constants
                sType += "CN"
        End Select
        ' Joins IUS rows to their classification links and then to the classifications. DISTINCT
        ' collapses a classification that links to many IUS rows into a single row.
        sSql = "SELECT DISTINCT IC.IC_Name, IC.IC_NId, IC.IC_Parent_NId, IC_GId FROM " + m_userSelection.DataPrefix + "Indicator_Unit_Subgroup  IUS, " + m_userSelection.DataPrefix + "Indicator_Classifications_IUS IC_IUS, " + m_userSelection.DataPrefix + "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC " & _
                "WHERE IUS.IUSNId = IC_IUS.IUSNId AND IC_IUS.IC_NId = IC.IC_NId AND IC.IC_Type='" & sType & "'"
        ' With no indicator selection there is no extra filter, so every classification of this
        ' type that has any IUS link is returned.
        If m_userSelection.Indicators.Length > 0 Then
            ' The meaning of the Indicators string depends on ShowIUS: indicator NIds when it is
            ' off, IUS NIds when it is on. It is placed into IN (...) as is, so it must already be
            ' a comma list of numbers.
            If Not m_userSelection.ShowIUS Then
                sSql += " AND IUS.Indicator_NId IN (" & m_userSelection.Indicators & ") "
            Else
                sSql += " AND IUS.IUSNID in (" & m_userSelection.Indicators & ")"
            End If
        End If

        'SLNO- 144903

        Return m_ActiveConnection.ExecuteReader(sSql, CommandBehavior.Default)


    End Function

#End Region

#Region "Time Functions"
    ''' <summary>
    ''' TimePeriod is matched as text, so the argument must be a quoted list such as
    ''' "'2005','2006'", checked by ToLiteralList.
    ''' </summary>
    Public Function Time_GetByTimePeroidValue(ByVal p_TimePeriods As String)
        Return m_ActiveConnection.ExecuteReader("Select TimePeriod_NID,TimePeriod from " + m_userSelection.DataPrefix + "TimePeriod WHERE TimePeriod IN (" & ToLiteralList(p_TimePeriods) & ")", CommandBehavior.Default)
    End Function

    ' This mehtod retuen the time which is avaialbe in the database with the selected indicatr and selected area
    Public Function Time_GetAutoSelect(Optional ByVal bUseIndicators As Boolean = True, Optional ByVal bUseAreas As Boolean = True)


        ' FROM and WHERE are built in two passes that test the same conditions, each selection
        ' being non-empty with its flag set. A table added in one pass must be joined in the
        ' other, so both passes must be changed together.
        Dim sSql As String

        ' Data is always joined to TimePeriod, so only periods that have at least one data row can
        ' come back.
        sSql = "SELECT DISTINCT T.TimePeriod_NId, T.TimePeriod FROM " + m_userSelection.DataPrefix + "Data D," & m_userSelection.DataPrefix & "TimePeriod T "
        If m_userSelection.Areas.Length > 0 Then
            If bUseAreas Then
                ' For example, Areas "1,2" with bUseAreas True adds Area A here and, in the WHERE
                ' pass, the clause A.Area_Nid in (1,2).
                sSql += ", " + m_userSelection.DataPrefix + "Area" & m_userSelection.DefaultLanguage & " A "
            End If
        End If
        If m_userSelection.Indicators.Length > 0 Then
            If bUseIndicators Then
                sSql += ", " + m_userSelection.DataPrefix + "Indicator_Unit_Subgroup IUS "
                ' The Indicator table is joined only in indicator mode. In IUS mode the selection
                ' already holds IUS NIds and is matched on IUS directly.
                If Not m_userSelection.ShowIUS Then
                    sSql += ", " + m_userSelection.DataPrefix + "Indicator" & m_userSelection.DefaultLanguage & " I "
                End If
            End If
        End If
        ' This join condition is always present, so every later clause can start with AND.
        sSql += " WHERE T.Timeperiod_NId=D.Timeperiod_NId "
        If m_userSelection.Areas.Length > 0 Then
            If bUseAreas Then
                sSql += " AND A.Area_Nid=D.Area_Nid AND A.Area_Nid in (" & m_userSelection.Areas & ") "
            End If
        End If
        If m_userSelection.Indicators.Length > 0 Then
            If bUseIndicators Then
                sSql += " AND IUS.IUSNid=D.IUSNId "
                If m_userSelection.ShowIUS Then
                    sSql += " AND IUS.IUSNID in (" & m_userSelection.Indicators & ") "
                Else
                    ' This clause has no leading space; it relies on the trailing space left by
                    ' the IUS join clause just added.
                    sSql += "AND I.Indicator_Nid=IUS.Indicator_NId AND I.Indicator_NID in (" & m_userSelection.Indicators & ") "
                End If
            End If
        End If
        ' Sorted descending by TimePeriod, the same order used by Time_GetAvailable and
        ' Time_GetSelections.
        sSql += " order by T.TimePeriod DESC"
        Return m_ActiveConnection.ExecuteReader(sSql, CommandBehavior.Default)
    End Function

    ''' <summary>
    ''' Lists every period in the table with no filter.
    ''' </summary>
    Public Function Time_GetAvailable()
        Return m_ActiveConnection.ExecuteReader("Select TimePeriod_NID,TimePeriod from " + m_userSelection.DataPrefix + "TimePeriod order by TimePeriod DESC", CommandBehavior.Default)
    End Function

    ''' <summary>
    ''' A blank argument falls back to the stored time selection, and if that is also blank, to "0",
    ''' so the IN list always has at least one item. A Nothing argument fails at Trim.
    ''' </summary>
    Public Function Time_GetSelections(Optional ByVal p_Selections As String = "")
        Dim sTemp As String = p_Selections
        If sTemp.Trim.Length = 0 Then
            ' IIf evaluates both branches and returns Object, which is converted back to String
            ' here.
            sTemp = IIf(m_userSelection.Time.Trim.Length > 0, m_userSelection.Time, "0")
        End If
        ' Both an explicit list and the stored selection pass through ToNumberList here, so a
        ' malformed saved selection throws too.
        Return m_ActiveConnection.ExecuteReader("Select TimePeriod_NID,TimePeriod from " + m_userSelection.DataPrefix + "TimePeriod WHERE TimePeriod_NID in (" & ToNumberList(sTemp) & ") ORDER BY TimePeriod DESC", CommandBehavior.Default)
    End Function

    ''' <summary>
    ''' Matches TimePeriod text against a caller-quoted list validated by ToLiteralList, exactly
    ''' like Time_GetByTimePeroidValue.
    ''' </summary>
    Public Function Time_GetByPeriods(ByVal sTimePeriods As String)
        Return m_ActiveConnection.ExecuteReader("Select TimePeriod_NID,TimePeriod from " + m_userSelection.DataPrefix + "TimePeriod WHERE TimePeriod IN (" & ToLiteralList(sTimePeriods) & ")", CommandBehavior.Default)
    End Function

    ''' <summary>
    ''' Single-period lookup: the value is wrapped in quotes here with inner quotes doubled, so it
    ''' must be passed unquoted.
    ''' </summary>
    Public Function Time_GetByPeriod(ByVal sPeriod As String) As DataView
        Return ExtractDataView("Select TimePeriod_NID,TimePeriod from " + m_userSelection.DataPrefix + "TimePeriod WHERE TimePeriod = '" & Replace(sPeriod, "'", "''") & "'")
    End Function

    ''' <summary>
    ''' Uses the same blank-to-stored-to-"0" fallback as Time_GetSelections, but returns only the
    ''' count of matching period NIds.
    ''' </summary>
    Public Function Time_GetSelectionsCount(Optional ByVal p_Selections As String = "") As Integer
        Dim sTemp As String = p_Selections
        If sTemp.Trim.Length = 0 Then
            sTemp = IIf(m_userSelection.Time.Trim.Length > 0, m_userSelection.Time, "0")
        End If
        ' CInt converts the scalar the provider returns. If the fallback "0" matches no period,
        ' the count is simply zero.
        Return CInt(m_ActiveConnection.ExecuteScalar("Select COUNT(TimePeriod_NID) from " + m_userSelection.DataPrefix + "TimePeriod WHERE TimePeriod_NID in (" & ToNumberList(sTemp) & ")"))
    End Function
#End Region

#Region "Area Queries"
    ''' <summary>
    ''' Area_ID is matched as text, so callers pass a quoted list such as "'IND','NPL'", checked by
    ''' ToLiteralList.
    ''' </summary>
    Public Function Area_GetByAreaIds(ByVal p_AreaIds As String)

        Dim sSql As String

        sSql = "SELECT Area_NId, Area_ID FROM " + m_userSelection.DataPrefix + "Area" & m_userSelection.DefaultLanguage & " WHERE Area_ID IN (" & ToLiteralList(p_AreaIds) & ")"

        Return m_ActiveConnection.ExecuteReader(sSql, CommandBehavior.Default)
    End Function


    ''' <remarks>
    ''' In table hierarchy view the level of query takes too long time for result and it is invoked from datatable from
    ''' Area_Level procedure for query perform good.
    ''' </remarks>
    Public Function Area_GetAvailableLevels(ByVal p_Level As Integer)

        Dim sSql As String = ""

        ' A level above zero filters on Area_Level; zero or a negative level returns areas of
        ' every level.
        sSql = "SELECT DISTINCT Area_NID,Area_NAme,Area_ID,Area_Level,Area_Parent_NId,Area_GId FROM " + m_userSelection.DataPrefix + "Area" & m_userSelection.DefaultLanguage & IIf(p_Level > 0, " WHERE Area_Level =" & p_Level, " ")

        ' The SortByAreaID user setting chooses the order here, as it does in the other area
        ' listings.
        If m_userSelection.SortByAreaID Then
            sSql += " ORDER BY Area_ID"
        Else
            sSql += " ORDER BY Area_Name"
        End If

        Return m_ActiveConnection.ExecuteReader(sSql, CommandBehavior.Default)
    End Function

    ''' Function to return a datatable containing the current level information along with its parent_nid
    Public Function Area_GetLevels(ByVal p_MaxLevelSelected As Integer) As DataTable
        ' Groups areas by parent and name, so same-named areas under one parent become a single
        ' row carrying the maximum NId, ID and level. Only levels up to p_MaxLevelSelected are
        ' included.
        Dim objDs As DataSet
        Dim dtAreaInfo As DataTable
        ' The grouped result is wrapped as derived table [R] so the outer ORDER BY can sort on the
        ' aggregated aliases: by level, then parent, then name, then NId.
        Dim sSql As String = "SELECT * FROM (SELECT A.AREA_Parent_NId,A.Area_Name,Max(A.AREA_NID) AS Area_NId,MAX(A.Area_ID) AS Area_ID,Max(AL.AREA_LEVEL) AS Area_Level,Max(AL.Area_Level_Name) AS Area_Level_Name FROM " + m_userSelection.DataPrefix + "Area" & m_userSelection.DefaultLanguage & " A," & _
        m_userSelection.DataPrefix & "Area_Level" & m_userSelection.DefaultLanguage & " AL  WHERE A.Area_Level = AL.Area_Level And AL.Area_Level <= " & p_MaxLevelSelected & " GROUP BY Area_Parent_NId,Area_Name) AS [R] ORDER BY [R].Area_Level,[R].Area_Parent_NId,[R].Area_Name,[R].Area_Nid"
        objDs = m_ActiveConnection.ExecuteDataset(sSql)
        ' The table is copied so the DataSet can be disposed while the returned table stays
        ' usable.
        dtAreaInfo = objDs.Tables(0).Copy
        objDs.Dispose()
        objDs = Nothing
        sSql = Nothing
        Return dtAreaInfo
    End Function


    ''' <summary>
    ''' Chooses among three level queries: all levels, levels of the selected areas, or levels that
    ''' have data matching the indicator and time selections.
    ''' </summary>
    Public Function Area_GetLevels(ByVal p_ShowAll As Boolean)
        Dim sSql As String
        If p_ShowAll Then
            sSql = "SELECT DISTINCT AL.Area_Level_Name,AL.Area_Level FROM " + m_userSelection.DataPrefix + "Area_Level" & m_userSelection.DefaultLanguage & " AL"
        Else
            'To show available level based on selected area
            If m_userSelection.Areas.Length > 0 Then
                ' With a stored area selection, only the levels those areas sit on are listed;
                ' indicator and time are ignored.
                sSql = "SELECT DISTINCT AL.Area_Level_Name, AL.Area_Level FROM " + m_userSelection.DataPrefix + "Area_Level" & m_userSelection.DefaultLanguage & " AL,  " + m_userSelection.DataPrefix + "Area" & m_userSelection.DefaultLanguage _
                    & " A  WHERE AL.Area_Level=A.Area_Level AND A.Area_Nid in (" & m_userSelection.Areas & ") "
            Else
                ' With no area selection, only levels holding areas that have data rows are
                ' listed.
                sSql = "SELECT DISTINCT AL.Area_Level_Name, AL.Area_Level FROM " + m_userSelection.DataPrefix + "Area_Level" & m_userSelection.DefaultLanguage & " AL,  " + m_userSelection.DataPrefix + "Area" & m_userSelection.DefaultLanguage _
                    & " A, " + m_userSelection.DataPrefix + "Data D"
                If m_userSelection.Indicators.Length > 0 Then
                    If Not m_userSelection.ShowIUS Then
                        ' IUS is joined only in indicator mode, where the selection must be mapped
                        ' from indicator NIds through IUS. In IUS mode D.IUSNID is filtered
                        ' directly.
                        sSql += "," + m_userSelection.DataPrefix + "Indicator_Unit_Subgroup IUS"
                    End If
                End If
                sSql += " WHERE AL.Area_Level=A.Area_Level AND D.Area_Nid=A.Area_Nid"
                If m_userSelection.Indicators.Length > 0 Then
                    If m_userSelection.ShowIUS Then
                        sSql += " AND D.IUSNID in (" & m_userSelection.Indicators & ")"
                    Else
                        sSql += " AND IUS.IUSNID=D.IUSNID AND IUS.Indicator_NId in (" & m_userSelection.Indicators & ")"
                    End If
                End If
                ' The stored time NIds are placed into the IN list unchanged.
                If m_userSelection.Time.Length > 0 Then
                    sSql += " AND D.TimePeriod_Nid in (" & m_userSelection.Time & ")"
                End If
            End If
        End If
        ' Appended after whichever branch ran, so every variant is sorted by level.
        sSql += " ORDER BY AL.Area_Level"

        Return m_ActiveConnection.ExecuteReader(sSql, CommandBehavior.Default)
    End Function

    Public Function Area_GetMaxLevel() As DataView
        ' Returns one row per area sorted by level descending, so the first row holds the deepest
        ' level. The view is empty if the area table is empty.
        Return ExtractDataView("Select Area_Level FROM " + m_userSelection.DataPrefix + "Area" & m_userSelection.DefaultLanguage & " ORDER BY Area_Level desc")
    End Function

    ''' <summary>
    ''' Builds a chain of self-joins A0..An so areas several levels below the parent can be reached.
    ''' The depth is |required| - |current|, floored at 0 and then lowered by one when positive. For
    ''' example, current 1 and required 3 give 1: A0 are the parent's children and A1, the
    ''' grandchildren, are returned. Current 2 and required 3 give 0, so A0 itself is returned.
    ''' </summary>
    Public Function Area_GetAutoSelect(ByVal p_Parent_Nid As Integer, ByVal p_CurrentLevel As Integer, ByVal p_RequiredLevel As Integer, Optional ByVal p_AutoSelect As Boolean = True, Optional ByVal p_SupressInclusion As Boolean = False, Optional ByVal p_UseIndicators As Boolean = True, Optional ByVal p_UseTime As Boolean = True, Optional ByVal p_sAreaLike As String = "")
        Dim iLoop As Integer
        Dim sSql As String
        Dim sWhere As String = ""

        ' This block is to handle situation when p_Parent_Nid = -1
        ' Only then -1 should be used to get max area level
        If p_Parent_Nid = -1 Then
            p_CurrentLevel = 0
        End If

        Dim iMinimum As Integer = Math.Abs(p_RequiredLevel) - Math.Abs(p_CurrentLevel)
        If iMinimum < 0 Then
            iMinimum = 0
        End If
        If iMinimum > 0 Then
            iMinimum -= 1
        End If

        ' Columns come from the deepest alias A{depth}, while A0 always anchors the FROM list.
        sSql = "SELECT DISTINCT A" & iMinimum & ".Area_Nid, A" & iMinimum & ".Area_Name,A" & iMinimum & ".Area_ID,A" & iMinimum & ".Area_Global,A" & iMinimum & ".Area_Level FROM " + m_userSelection.DataPrefix + "Area" & m_userSelection.DefaultLanguage & " A0 "

        ' In auto-select mode, Data is joined so only areas with data rows survive.
        If p_AutoSelect Then
            sSql += "," + m_userSelection.DataPrefix + "Data D "
        End If
        If iMinimum > 0 Then
            For iLoop = 1 To iMinimum
                sSql += "," + m_userSelection.DataPrefix + "Area" & m_userSelection.DefaultLanguage & " A" & iLoop
            Next iLoop
            ' Links each alias to the one above it, so A{n} is always a child of A{n-1}.
            For iLoop = 1 To iMinimum
                If sWhere.Length > 0 Then
                    sWhere += " AND "
                End If
                sWhere += " A" & iLoop & ".Area_Parent_Nid=A" & iLoop - 1 & ".Area_NId"
            Next iLoop
        End If
        If p_AutoSelect Then
            ' Suppressing inclusion keeps the area-to-data join but drops the indicator and time
            ' filters.
            If Not p_SupressInclusion Then
                ' The indicator tables enter FROM under exactly the conditions that add their join
                ' in WHERE below, so both places must change together.
                If Not m_userSelection.ShowIUS Then
                    If m_userSelection.Indicators.Length > 0 Then
                        If p_UseIndicators Then
                            sSql += ", " + m_userSelection.DataPrefix + "Indicator_Unit_Subgroup IUS, " + m_userSelection.DataPrefix + "Indicator" & m_userSelection.DefaultLanguage & " I "
                        End If
                    End If
                End If
            End If
            If sWhere.Length > 0 Then
                sWhere += " AND "
            End If
            ' The deepest alias must appear in Data; this is the requirement that "has data"
            ' means.
            sWhere += "A" & iMinimum & ".Area_NId=D.Area_NId"
            If Not p_SupressInclusion Then
                If m_userSelection.Indicators.Length > 0 Then
                    If p_UseIndicators Then
                        If m_userSelection.ShowIUS Then
                            If sWhere.Length > 0 Then
                                sWhere += " AND "
                            End If
                            sWhere += " D.IUSNID in (" & m_userSelection.Indicators & ") "
                        Else
                            If sWhere.Length > 0 Then
                                sWhere += " AND "
                            End If
                            sWhere += " IUS.IUSNid=D.IUSNId AND IUS.Indicator_Nid=I.Indicator_NId AND I.Indicator_NID in (" & m_userSelection.Indicators & ") "
                        End If
                    End If
                End If
                If m_userSelection.Time.Length > 0 Then
                    ' The time filter also needs p_UseTime, so callers can ignore the time
                    ' selection on its own.
                    If p_UseTime Then
                        If sWhere.Length > 0 Then
                            sWhere += " AND "
                        End If
                        sWhere += " D.TimePeriod_NId in (" & m_userSelection.Time & ") "
                    End If
                End If
            End If
        End If
        ' With no name pattern, the parent decides the filter; with a pattern, only the name LIKE
        ' applies and the parent is not constrained.
        If p_sAreaLike.Length = 0 Then
            Dim dvParent As DataView = Area_GetParentData(p_Parent_Nid)
            ' If block is present then fill the block information in the parent
            ' and change the where clause
            If Not IsNothing(dvParent) AndAlso dvParent.Count <> 0 AndAlso Not IsDBNull(dvParent.Item(0).Item("Area_Block")) AndAlso Not dvParent.Item(0).Item("Area_Block").ToString.Trim = "" Then
                If sWhere.Length > 0 Then
                    sWhere += " AND "
                End If
                sWhere += " A" & iMinimum & ".Area_NId IN (" & dvParent.Item(0).Item("Area_Block").ToString & ")"
            ElseIf p_AutoSelect Then
                ' In auto-select, the parent condition is added when both levels are -1 or the
                ' required level is positive. With the parent at -1 the current level has already
                ' been reset to 0, so the first test cannot hold then.
                If p_CurrentLevel = -1 AndAlso p_RequiredLevel = -1 Then
                    If sWhere.Length > 0 Then
                        sWhere += " AND "
                    End If
                    sWhere += " A0.Area_Parent_NId=" & p_Parent_Nid
                ElseIf p_RequiredLevel > 0 Then
                    If sWhere.Length > 0 Then
                        sWhere += " AND "
                    End If
                    sWhere += " A0.Area_Parent_NId=" & p_Parent_Nid
                End If
            Else
                ' Without auto-select, only a positive required level restricts the result to the
                ' parent's subtree; otherwise every area is listed.
                If p_RequiredLevel > 0 Then
                    If sWhere.Length > 0 Then
                        sWhere += " AND "
                    End If
                    sWhere += " A0.Area_Parent_NId=" & p_Parent_Nid
                End If
            End If
        Else
            If sWhere.Length > 0 Then
                sWhere += " AND "
            End If
            ' Quotes in the pattern are doubled, but % and _ are not escaped, so they still act as
            ' wildcards inside the LIKE.
            sWhere += " A" & iMinimum & ".Area_Name LIKE '%" & Replace(p_sAreaLike, "'", "''") & "%'"
        End If

        ' WHERE is written only when some condition was collected; for example, no auto-select,
        ' required level 0 and no block.
        If sWhere.Length > 0 Then
            sSql += " WHERE " & sWhere
        End If

        ' The sort uses the deepest alias, the same one the columns come from.
        If m_userSelection.SortByAreaID Then
            sSql += " Order by A" & iMinimum & ".Area_ID"
        Else
            sSql += " Order by A" & iMinimum & ".Area_Name"
        End If
        Return m_ActiveConnection.ExecuteReader(sSql, CommandBehavior.Default)  'SLNO- 144903
    End Function

    ''' <summary>
    ''' This query is to get the area under the parent area, if its a childless parent it
    ''' will return it
    ''' </summary>
    ''' <param name="p_Parent_Nid"></param>
    ''' <returns></returns>
    Public Function Area_GetAvailable(ByVal p_Parent_Nid As Integer)
        ' The parent is looked up only for NIds above -1; otherwise dvParent stays Nothing and the
        ' block check is skipped.
        Dim dvParent As DataView
        Dim sSql As String
        ' Get the information of the parent area for Area_Block field
        If p_Parent_Nid > -1 Then
            dvParent = Area_GetParentData(p_Parent_Nid)
        End If
        If Not IsNothing(dvParent) AndAlso dvParent.Count <> 0 Then
            If Not IsDBNull(dvParent.Item(0).Item("Area_Block")) Then
                If Not dvParent.Item(0).Item("Area_Block").ToString.Trim = "" Then
                    ' A non-blank Area_Block on the parent replaces the child listing with the
                    ' areas named in that block, through Area_GetSelections.
                    Return Area_GetSelections(dvParent.Item(0).Item("Area_Block").ToString)
                End If
            End If
        End If

        ' Otherwise the direct children are listed; for -1 this returns the rows whose
        ' Area_Parent_Nid is -1.
        sSql = "SELECT Area_Nid, Area_Name, Area_ID, Area_Global, Area_Level FROM " + m_userSelection.DataPrefix + "Area" & m_userSelection.DefaultLanguage & " WHERE Area_Parent_Nid=" & p_Parent_Nid
        If m_userSelection.SortByAreaID Then
            sSql += " ORDER BY Area_ID"
        Else
            sSql += " ORDER BY Area_Name"
        End If

        Return m_ActiveConnection.ExecuteReader(sSql, CommandBehavior.Default)
    End Function

    Public Function Area_GetKeySearch(ByVal p_Keyword As String)
        Dim sSql As String = ""
        ' The keyword is cleaned with DI5_DB.DataBase.RemoveQuotes rather than the quote doubling
        ' used elsewhere, and is matched as a substring of Area_Name.
        sSql = "SELECT Area_Nid, Area_Name, Area_ID, Area_Global, Area_Level FROM " + m_userSelection.DataPrefix + "Area" & m_userSelection.DefaultLanguage & " WHERE Area_Name like '%" & DI5_DB.DataBase.RemoveQuotes(p_Keyword) & "%'"
        If m_userSelection.SortByAreaID Then
            sSql += " ORDER BY Area_ID"
        Else
            sSql += " ORDER BY Area_Name"
        End If

        Return m_ActiveConnection.ExecuteReader(sSql, CommandBehavior.Default)
    End Function

    ''' <summary>
    ''' Gets the number of Areas for the passed data
    ''' </summary>
    ''' <param name="p_Selections"></param>
    ''' <returns></returns>
    Public Function Area_GetSelectionsCount(Optional ByVal p_Selections As String = "") As Integer
        ' Counts areas in an NId list. Only a zero-length argument triggers the fallback;
        ' whitespace goes to ToNumberList, which throws on it.
        Dim sSql As String = ""
        sSql = "SELECT COUNT(Area_NId) FROM " + m_userSelection.DataPrefix + "Area" & m_userSelection.DefaultLanguage & " WHERE Area_NId IN ("
        If p_Selections.Length > 0 Then
            sSql += ToNumberList(p_Selections)
        Else
            ' The stored area selection, or "0" when it is blank, is placed into the IN list
            ' without passing through ToNumberList.
            sSql &= IIf(m_userSelection.Areas.Trim.Length > 0, m_userSelection.Areas, "0")
        End If
        sSql += ")"

        ' CInt converts the provider's scalar count. A list that matches nothing, such as the
        ' fallback 0, gives zero.
        Return CInt(m_ActiveConnection.ExecuteScalar(sSql))

    End Function

#End Region

End Class
