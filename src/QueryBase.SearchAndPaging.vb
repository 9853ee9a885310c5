Imports DI5_DB

Partial Public Class QueryBase
    Implements IDisposable

#Region "Query: Data Text Filter"

    ''' <summary>
    ''' Splits the pattern into terms, then matches each term against area, time period, indicator,
    ''' unit and subgroup names. Text inside a pair of double quotes is kept as one term and the
    ''' rest is split on spaces. For example, water "safe drinking" 2000 splits on the quote into
    ''' three pieces and yields the terms water, safe drinking and 2000. The result is a one-row
    ''' view of comma-separated IUSNId, time period and area ID lists, or Nothing when nothing
    ''' matched.
    ''' </summary>
    Public Function Data_TextSearch(ByVal p_SearchPattern As String) As DataView
        Dim searchTerms As String() = p_SearchPattern.Split(Chr(34))
        ' An even number of pieces means the quotes are unbalanced, for example a"b has one quote
        ' and two pieces. The phrase handling is dropped and the whole pattern is split on spaces
        ' only.
        If IsEvenNumber(searchTerms.Length) Then
            searchTerms = p_SearchPattern.Split(Chr(32))
        Else
            Dim temp As String()
            Dim termsString As String()
            For i As Integer = 0 To searchTerms.Length - 1
                If searchTerms(i).Trim.Length > 0 Then
                    ' With balanced quotes, the pieces at even indexes lie outside quotes and the
                    ' pieces at odd indexes are the quoted phrases.
                    If IsEvenNumber(i) Then
                        temp = searchTerms(i).Split(Chr(32))
                        For t As Integer = 0 To temp.Length - 1
                            If temp(t).Trim.Length > 0 Then
                                ' termsString grows by one slot per accepted word, so it stays
                                ' Nothing until the first non-blank word.
                                If IsNothing(termsString) Then
                                    ReDim termsString(0)
                                Else
                                    ReDim Preserve termsString(termsString.Length)
                                End If
                                termsString(termsString.Length - 1) = temp(t)
                            End If
                        Next
                    Else
                        If IsNothing(termsString) Then
                            ReDim termsString(0)
                        Else
                            ReDim Preserve termsString(termsString.Length)
                        End If
                        termsString(termsString.Length - 1) = searchTerms(i)
                    End If
                End If
            Next
            ' Every piece was blank, as with an input made only of spaces or quotes, so there is
            ' nothing to search for.
            If IsNothing(termsString) Then Return Nothing
            searchTerms = Nothing
            ReDim searchTerms(termsString.Length - 1)
            termsString.CopyTo(searchTerms, 0)

            temp = Nothing
            termsString = Nothing
        End If

        Dim dsResult As DataSet = New DataSet
        Dim indicators As String()
        Dim iusNid As String()
        Dim areasNid As String()
        Dim timeNId As String()
        Dim units As String()
        Dim subGroupNId As String()
        Dim sqlString As String
        Dim whereCriteria As String = ""
        ' Builds an OR chain with a {REPLACE} placeholder, so the same criteria can be reused
        ' below against each table's name column. Apostrophes are doubled and * and % are
        ' bracketed in each term. For example, 5% becomes {REPLACE} LIKE '%5[%]%'.
        For i As Integer = 0 To searchTerms.Length - 1
            If whereCriteria.Length > 0 Then
                whereCriteria = whereCriteria & " OR "
            End If
            whereCriteria = whereCriteria & "{REPLACE}" & " LIKE '%" & RemoveWildcardChar(RemoveQuotes(searchTerms(i))) & "%'"
        Next
        With m_ActiveConnection
            ' Each lookup query below collects distinct IDs into its own array. An array stays
            ' Nothing when no row matches, and the later steps test for Nothing.
            sqlString = "SELECT DISTINCT Area_NId FROM " & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " WHERE " & Replace(whereCriteria, "{REPLACE}", "Area_Name")
            With .ExecuteReader(sqlString, CommandBehavior.Default)
                ' Array.IndexOf keeps each ID only once as the array grows one slot at a time.
                Do While .read
                    If IsNothing(areasNid) Then
                        ReDim areasNid(0)
                        areasNid(0) = .Item("Area_Nid").ToString
                    Else
                        If Array.IndexOf(areasNid, .Item("Area_Nid").ToString) = -1 Then
                            ReDim Preserve areasNid(areasNid.Length)
                            areasNid(areasNid.Length - 1) = .Item("Area_Nid").ToString
                        End If
                    End If
                Loop
                .close()
            End With
            ' Time periods are matched on the Timeperiod column, and this table name takes no
            ' language suffix, unlike the others.
            sqlString = "SELECT DISTINCT Timeperiod_NId FROM " & m_userSelection.DataPrefix & "Timeperiod WHERE " & Replace(whereCriteria, "{REPLACE}", "Timeperiod")
            With .ExecuteReader(sqlString, CommandBehavior.Default)
                Do While .read
                    If IsNothing(timeNId) Then
                        ReDim timeNId(0)
                        timeNId(0) = .Item("TimePeriod_Nid").ToString
                    Else
                        If Array.IndexOf(timeNId, .Item("TimePeriod_Nid").ToString) = -1 Then
                            ReDim Preserve timeNId(timeNId.Length)
                            timeNId(timeNId.Length - 1) = .Item("TimePeriod_Nid").ToString
                        End If
                    End If
                Loop
                .close()
            End With
            ' The indicator, unit and subgroup IDs are read by ordinal 0, not by column name. They
            ' are only used to find IUS combinations and are not returned directly.
            sqlString = "SELECT DISTINCT Indicator_Nid FROM " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " WHERE " & Replace(whereCriteria, "{REPLACE}", "Indicator_Name")
            With .ExecuteReader(sqlString, CommandBehavior.Default)
                Do While .read
                    If IsNothing(indicators) Then
                        ReDim indicators(0)
                        indicators(0) = .Item(0).ToString
                    Else
                        If Array.IndexOf(indicators, .Item(0).ToString) = -1 Then
                            ReDim Preserve indicators(indicators.Length)
                            indicators(indicators.Length - 1) = .Item(0).ToString
                        End If
                    End If
                Loop
                .close()
            End With
            sqlString = "SELECT DISTINCT Unit_Nid FROM " & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " WHERE " & Replace(whereCriteria, "{REPLACE}", "Unit_Name")
            With .ExecuteReader(sqlString, CommandBehavior.Default)
                Do While .read
                    If IsNothing(units) Then
                        ReDim units(0)
                        units(0) = .Item(0).ToString
                    Else
                        If Array.IndexOf(units, .Item(0).ToString) = -1 Then
                            ReDim Preserve units(units.Length)
                            units(units.Length - 1) = .Item(0).ToString
                        End If
                    End If
                Loop
                .close()
            End With
            sqlString = "SELECT DISTINCT Subgroup_Val_Nid FROM " & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " WHERE " & Replace(whereCriteria, "{REPLACE}", "Subgroup_Val")
            With .ExecuteReader(sqlString, CommandBehavior.Default)
                Do While .read
                    If IsNothing(subGroupNId) Then
                        ReDim subGroupNId(0)
                        subGroupNId(0) = .Item(0).ToString
                    Else
                        If Array.IndexOf(subGroupNId, .Item(0).ToString) = -1 Then
                            ReDim Preserve subGroupNId(subGroupNId.Length)
                            subGroupNId(subGroupNId.Length - 1) = .Item(0).ToString
                        End If
                    End If
                Loop
                .close()
            End With

            ' sqlString is reused here to build an OR of IN lists, so an IUS row qualifies if its
            ' indicator, unit or subgroup matched any term.
            sqlString = ""
            If Not IsNothing(indicators) Then
                sqlString = sqlString & "Indicator_Nid IN(" & String.Join(",", indicators) & ")"
            End If
            If Not IsNothing(units) Then
                If sqlString.Length > 0 Then
                    sqlString = sqlString & " OR "
                End If
                sqlString = sqlString & "Unit_Nid IN (" & String.Join(",", units) & ")"
            End If
            If Not IsNothing(subGroupNId) Then
                If sqlString.Length > 0 Then
                    sqlString = sqlString & " OR "
                End If
                sqlString = sqlString & "Subgroup_Val_Nid IN(" & String.Join(",", subGroupNId) & ")"
            End If

            'search IUSnId
            If (sqlString.Length > 0) Then
                ' This runs only when at least one of the three lists is non-empty. Otherwise
                ' iusNid stays Nothing.
                sqlString = "SELECT DISTINCT IUSNId FROM " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup WHERE " & sqlString
                With .ExecuteReader(sqlString, CommandBehavior.Default)
                    Do While .read
                        If IsNothing(iusNid) Then
                            ReDim iusNid(0)
                            iusNid(0) = .Item("IUSNid").ToString
                        Else
                            If Array.IndexOf(iusNid, .Item("IUSNid").ToString) = -1 Then
                                ReDim Preserve iusNid(iusNid.Length)
                                iusNid(iusNid.Length - 1) = .Item("IUSNid").ToString
                            End If
                        End If
                    Loop
                    .close()
                End With
            End If
        End With

        ' Returns Nothing only when no indicator, time period or area matched at all.
        If IsNothing(iusNid) AndAlso IsNothing(timeNId) AndAlso IsNothing(areasNid) Then
            Return Nothing
        End If
        ' A category with no match gets a single empty string, so String.Join gives "" for that
        ' column instead of failing on Nothing.
        If IsNothing(iusNid) Then
            ReDim iusNid(0)
            iusNid(0) = ""
        End If
        If IsNothing(timeNId) Then
            ReDim timeNId(0)
            timeNId(0) = ""
        End If
        If IsNothing(areasNid) Then
            ReDim areasNid(0)
            areasNid(0) = ""
        End If
        ' The view always has exactly one row. For example, IUS IDs 4 and 9, no time match and
        ' area 12 give the row ("4,9", "", "12").
        Dim dt As DataTable = New DataTable
        With dt
            .Columns.Add("Indicators")
            .Columns.Add("Time")
            .Columns.Add("Areas")
            .Rows.Add(String.Join(",", iusNid), String.Join(",", timeNId), String.Join(",", areasNid))
        End With
        Return dt.DefaultView
    End Function

#End Region

#Region "Query: Internal Code"

    ''' <summary>
    ''' Doubles each apostrophe so a term can sit inside a single-quoted SQL literal. For example,
    ''' it's becomes it''s.
    ''' </summary>
    Private Function RemoveQuotes(ByVal sStr As String) As String
        Return Replace(sStr, "'", "''")
    End Function

    ''' <summary>
    ''' Normalises a comma-separated ID list by parsing each piece as a Long with the invariant
    ''' culture and writing it back. For example, "3, 07" becomes "3,7". An empty, non-numeric or
    ''' out-of-range piece makes Long.Parse throw, so the whole call fails rather than passing the
    ''' text on. A leading sign is accepted, so "-1" parses.
    ''' </summary>
    Private Function ToNIdList(ByVal p_NIds As String) As String
        Dim parts As String() = p_NIds.Split(","c)
        For i As Integer = 0 To parts.Length - 1
            parts(i) = Long.Parse(parts(i).Trim(), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
        Next
        Return String.Join(",", parts)
    End Function

    ''' <summary>
    ''' Wraps each * and % in brackets so the LIKE pattern treats them as literal characters. For
    ''' example, 50% becomes 50[%]. It is Shared because it reads no instance state.
    ''' </summary>
    Shared Function RemoveWildcardChar(ByVal sString As String) As String
        sString = Replace(sString, "*", "[*]")
        sString = Replace(sString, "%", "[%]")
        Return sString
    End Function

#End Region

#Region "Query Get Footnote"

    ''' <summary>
    ''' Returns the ID and text of the footnotes in the current language. A single ID uses an
    ''' equality test and a list uses IN. Both paths pass through ToNIdList, so every ID must parse
    ''' as an integer.
    ''' </summary>
    Public Function GetFootNote(ByVal p_FootnoteNID As String) As DataView

        Dim m_sqlString As String

        ' Splitting on commas only picks the SQL form: "5" gives one piece and "5,8" gives two.
        If p_FootnoteNID.Split(","c).Length > 1 Then
            m_sqlString = " SELECT FootNote_NId,Footnote from " & m_userSelection.DataPrefix & "footnote" & m_userSelection.DefaultLanguage & " WHERE Footnote_NId IN (" & ToNIdList(p_FootnoteNID) & ")"
        Else
            m_sqlString = " SELECT Footnote_NId, Footnote from " & m_userSelection.DataPrefix & "footnote" & m_userSelection.DefaultLanguage & " WHERE Footnote_NId=" & ToNIdList(p_FootnoteNID)
        End If

        Return ExtractDataView(m_sqlString)

    End Function

#End Region

#Region "Query Get Sources from database"

    ''' <summary>
    ''' Lists the distinct classification names linked to data rows through D.Source_NId, filtered
    ''' by the user's area, time, indicator and notes selections. How the Indicators selection is
    ''' read depends on ShowIUS: when it is set, the values are IUSNIds matched against D.IUSNID.
    ''' Otherwise they are indicator IDs, joined through the classification-IUS, IUS, indicator,
    ''' unit and subgroup tables.
    ''' </summary>
    Public Function GetUniqueSourceList() As DataView
        Dim m_sqlString As String
        Dim m_whereCriteria As String = ""
        m_sqlString = "SELECT DISTINCT IC.IC_Name FROM " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC," & m_userSelection.DataPrefix & "Data D "

        ' The extra tables are needed only for the indicator-ID join chain built further down in
        ' the non-ShowIUS branch.
        If Not (m_userSelection.ShowIUS) Then
            m_sqlString &= "," & m_userSelection.DataPrefix & "Indicator_Classifications_IUS ICIUS," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S "
        End If

        ' Areas, Time and Indicators are comma-separated lists placed into the IN clauses as they
        ' are, without going through ToNIdList.
        If m_userSelection.Areas.Length > 0 Then
            If m_whereCriteria.Length > 0 Then
                m_whereCriteria = m_whereCriteria & " AND "
            End If
            m_whereCriteria = m_whereCriteria & " D.Area_Nid in (" & m_userSelection.Areas & ")"
        End If

        If m_userSelection.Time.Length > 0 Then
            If m_whereCriteria.Length > 0 Then
                m_whereCriteria = m_whereCriteria & " AND "
            End If
            m_whereCriteria = m_whereCriteria & " D.TimePeriod_Nid in (" & m_userSelection.Time & ")"
        End If

        If m_userSelection.Indicators.Length > 0 Then
            If m_whereCriteria.Length > 0 Then
                m_whereCriteria = m_whereCriteria & " AND "
            End If

            If m_userSelection.ShowIUS Then
                m_whereCriteria = m_whereCriteria & " D.IUSNID in (" & m_userSelection.Indicators & ")"
            Else
                m_whereCriteria = m_whereCriteria & " ICIUS.IC_Nid=IC.IC_NId AND ICIUS.IUSNId=IUS.IUSNID AND IUS.Indicator_Nid=I.Indicator_Nid AND IUS.Unit_Nid=U.Unit_Nid AND IUS.Subgroup_Val_Nid=S.Subgroup_Val_Nid AND I.Indicator_Nid in (" & m_userSelection.Indicators & ")"
            End If
        End If

        ' The source join is always added, so the WHERE clause is never empty. The two branches
        ' differ only in the AND separator.
        If m_whereCriteria.Length > 0 Then
            m_whereCriteria = m_whereCriteria & " AND D.Source_NId=IC.IC_NId"
        Else
            m_whereCriteria = m_whereCriteria & " D.Source_NId=IC.IC_NId"
        End If

        ' And here is the non-short-circuit operator, so both sides are evaluated. The notes
        ' restriction applies only when NotesFilter is set and Notes_DataNIds is non-empty.
        If m_userSelection.NotesFilter And m_userSelection.Notes_DataNIds <> "" Then
            m_whereCriteria = m_whereCriteria & " AND D.Data_NId IN (" & m_userSelection.Notes_DataNIds & ")"
        End If

        Return ExtractDataView(m_sqlString & " WHERE " & m_whereCriteria)
    End Function

    ''' <summary>
    ''' This overload takes the indicator, unit and subgroup IDs from its parameters instead of the
    ''' user's indicator selection. It always joins the IUS, indicator, unit and subgroup tables.
    ''' The user's area, time and notes selections still apply.
    ''' </summary>
    Public Function GetUniqueSourceList(ByVal sIndicatorNId As String, ByVal sSubGroupNId As String, ByVal sUnitNId As String) As DataView
        Dim m_sqlString As String
        Dim m_whereCriteria As String = ""
        m_sqlString = "SELECT DISTINCT IC.IC_Name FROM " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC," & m_userSelection.DataPrefix & "Data D," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S "

        If m_userSelection.Areas.Length > 0 Then
            If m_whereCriteria.Length > 0 Then
                m_whereCriteria = m_whereCriteria & " AND "
            End If
            m_whereCriteria = m_whereCriteria & " D.Area_Nid in (" & m_userSelection.Areas & ")"
        End If

        If m_userSelection.Time.Length > 0 Then
            If m_whereCriteria.Length > 0 Then
                m_whereCriteria = m_whereCriteria & " AND "
            End If
            m_whereCriteria = m_whereCriteria & " D.TimePeriod_Nid in (" & m_userSelection.Time & ")"
        End If

        ' Nothing is added to the criteria before this point unless areas or times are selected,
        ' so the separator depends only on those two.
        If m_whereCriteria.Length > 0 Then
            m_whereCriteria = m_whereCriteria & " AND "
        End If
        m_whereCriteria = m_whereCriteria & " D.Source_NId=IC.IC_NId AND " & " D.IUSNID=IUS.IUSNID AND IUS.Indicator_Nid=I.Indicator_Nid AND IUS.Unit_Nid=U.Unit_Nid AND IUS.Subgroup_Val_NId=S.Subgroup_Val_NId AND I.Indicator_NId IN (" & ToNIdList(sIndicatorNId) & ")  AND U.Unit_NId IN(" & ToNIdList(sUnitNId) & ")"
        ' "-1" turns the subgroup filter off, so sources for every subgroup of the given indicator
        ' and unit are returned.
        If sSubGroupNId <> "-1" Then
            m_whereCriteria = m_whereCriteria & "AND S.Subgroup_Val_NId IN (" & ToNIdList(sSubGroupNId) & ")"
        End If

        If m_userSelection.NotesFilter And m_userSelection.Notes_DataNIds <> "" Then
            m_whereCriteria = m_whereCriteria & " AND D.Data_NId IN (" & m_userSelection.Notes_DataNIds & ")"
        End If

        Return ExtractDataView(m_sqlString & " WHERE " & m_whereCriteria)
    End Function

#End Region

#Region "Query Grid (select specific rows)"

    ''' <summary>
    ''' Builds a one-row view of the indicator, unit, subgroup, denominator and footnote of the data
    ''' row with the given Data_NId. The names come from one joined query and the footnote from a
    ''' second one.
    ''' </summary>
    Public Function GetDataRowValues(ByVal p_RowNid As Integer) As DataView
        Dim tblInfo As New DataTable
        With tblInfo
            .Columns.Add("Indicator_Name")
            .Columns.Add("Unit_Name")
            .Columns.Add("Subgroup_Val")
            .Columns.Add("Data_Denominator")
            .Columns.Add("FootNote")
        End With
        ' Any column that the queries below do not fill stays DBNull. This is the case for all
        ' five columns when no data row matches.
        Dim tempRow As DataRow = tblInfo.NewRow
        Dim valueData As DataView

        valueData = ExtractDataView("SELECT I.Indicator_Name, U.Unit_Name, S.Subgroup_Val,D.Data_Denominator FROM " & m_userSelection.DataPrefix & "Data D," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S," & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U WHERE D.IUSNId = IUS.IUSNId AND I.Indicator_NId = IUS.Indicator_NId AND U.Unit_NId = IUS.Unit_NId AND S.Subgroup_Val_NId = IUS.Subgroup_Val_NId AND D.Data_NId=" & p_RowNid)
        If valueData.Count > 0 Then
            tempRow(0) = valueData(0)("Indicator_Name")
            tempRow(1) = valueData(0)("Unit_Name")
            tempRow(2) = valueData(0)("Subgroup_Val")
            tempRow(3) = valueData(0)("Data_Denominator")
        End If

        valueData = ExtractDataView("SELECT F.FootNote FROM " & m_userSelection.DataPrefix & "Data D," & m_userSelection.DataPrefix & "Footnote" & m_userSelection.DefaultLanguage & " F WHERE D.Footnote_nid = F.Footnote_NId AND D.Data_NId=" & p_RowNid)
        If (valueData.Count > 0) Then
            ' A footnote is copied only when its text is non-empty, so an empty footnote leaves
            ' the column DBNull as well.
            If valueData(0)(0).ToString.Length > 0 Then
                tempRow(4) = valueData(0)("FootNote")
            End If
        End If

        With tblInfo
            .Rows.Add(tempRow)
            ' AcceptChanges marks the added row as Unchanged.
            .AcceptChanges()
            Dim dvTemp As DataView = .DefaultView
            .Dispose()
            Return dvTemp
        End With

    End Function

#End Region

#Region "Data Access Methods: Private"

    ''' <summary>
    ''' Runs a query and returns a view over a copy of its first result table. The copy is taken so
    ''' the view does not depend on the DataSet that is disposed right after.
    ''' </summary>
    Private Function ExtractDataView(ByVal p_SqlString As String) As DataView
        Dim ds As DataSet = m_ActiveConnection.ExecuteDataset(p_SqlString)
        'do NOT use ExecuteDataview here - doesn't work properly with it
        'e.g. when called from preview

        Dim retView As DataView = ds.Tables(0).Copy.DefaultView
        ds.Dispose()
        ds = Nothing

        Return retView
    End Function

    ''' <summary>
    ''' Returns one page of rows from p_Data, as set by PageSize and PageNumber. It also sets
    ''' m_Pages and may rewrite PageNumber, so callers reading these after the call see the clamped
    ''' values. The new table copies only the column names, so its columns take the default type of
    ''' DataColumnCollection.Add.
    ''' </summary>
    Private Function PagedData(ByRef p_Data As DataView) As DataView
        Dim m_startIndex As Integer
        Dim m_stopIndex As Integer
        Dim tblInfo As New DataTable
        Dim i As Integer
        For i = 0 To p_Data.Table.Columns.Count - 1
            tblInfo.Columns.Add(p_Data.Table.Columns(i).ColumnName)
        Next

        ' The page count rounds up. For example, 45 rows with a page size of 20 give 3 pages.
        m_Pages = Math.Ceiling(p_Data.Count / m_userSelection.PageSize)
        ' With no rows there are no pages, and an empty table with the same column names is
        ' returned.
        If m_Pages = 0 Then Return tblInfo.DefaultView
        ' -99 asks for the last page. A page number past the end is also pulled back to the last
        ' page.
        If m_userSelection.PageNumber = -99 Then
            m_userSelection.PageNumber = m_Pages
        End If
        If m_userSelection.PageNumber > m_Pages Then
            m_userSelection.PageNumber = m_Pages
        End If

        ' Page indexes start at 1. For example, page 3 of 45 rows at 20 per page gives start 40
        ' and stop 59, which is clamped to 44, so 5 rows are imported.
        m_startIndex = (m_userSelection.PageNumber - 1) * m_userSelection.PageSize
        m_stopIndex = (m_userSelection.PageNumber * m_userSelection.PageSize) - 1
        If m_stopIndex >= p_Data.Count Then
            m_stopIndex = p_Data.Count - 1
        End If

        For i = m_startIndex To m_stopIndex
            ' ImportRow copies each row into tblInfo, keeping its values and row state, and
            ' AcceptChanges then marks them all as Unchanged.
            tblInfo.ImportRow(p_Data(i).Row)
        Next
        tblInfo.AcceptChanges()
        Return tblInfo.DefaultView

    End Function
#End Region

#Region "Get Indicator classification: Sector Chain"

    ''' <summary>
    ''' Returns the names of the classifications of type 'SC' linked to the given IUSNId through the
    ''' classification-IUS table, ordered by IC_Parent_NId.
    ''' </summary>
    Public Function GetSectorChain_Indicator(ByVal iIUSNid As Integer) As DataView
        Dim m_sqlString As String = ""

        m_sqlString = "Select IC_Name From " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " Where IC_Type = 'SC' and " & _
                      "IC_Nid in( " & _
                      " Select IC_NId From " & m_userSelection.DataPrefix & "Indicator_Classifications_IUS " & _
                      " Where IUSNId = " & iIUSNid & ") Order by IC_Parent_NId "

        Return ExtractDataView(m_sqlString)
    End Function


#End Region


End Class
