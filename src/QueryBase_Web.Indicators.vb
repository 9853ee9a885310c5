Option Explicit On

Imports DI5_DB
Imports System.Text

Partial Public Class QueryBase_Web
    Implements IDisposable

#Region " Declarations "

#End Region

#Region " Indicator Preferences "

    ''' <summary>
    ''' Builds and runs a query for indicators that have data rows, narrowed by an optional name
    ''' fragment, a classification node, and the user's area and time selections. It returns the
    ''' open reader from ExecuteReader, with no declared return type, and leaves reading and closing
    ''' it to the caller. Joining the Data table means only indicators with at least one data value
    ''' appear.
    ''' </summary>
    Public Function Indicator_GetAutoSelect(ByVal p_NID As Integer, Optional ByVal p_UseTime As Boolean = True, Optional ByVal p_UseArea As Boolean = True, _
                                          Optional ByVal sIndNameLike As String = "")

        Dim sSQL As String
        ' DISTINCT is needed because the join to Data yields one row per data value, so without it
        ' an indicator would repeat once per area, time period and subgroup.
        sSQL = "SELECT distinct I.Indicator_NId,I.Indicator_Name,I.Indicator_Global"
        ' With ShowIUS set, each row is an indicator-unit-subgroup combination rather than a bare
        ' indicator, so the unit and subgroup columns are added here, and their tables and join
        ' conditions are added further down.
        If m_userSelection.ShowIUS Then
            sSQL = sSQL & ",IUS.IUSNId,U.Unit_NId,U.Unit_Name,U.Unit_Global,S.Subgroup_Val_NId,S.Subgroup_Val, S.Subgroup_Val_GLobal "
        End If
        ' Tables are listed comma-separated and joined through the WHERE clause, so each table
        ' added to FROM later needs its own join condition there, or the query turns into a cross
        ' product.
        sSQL = sSQL & " FROM " _
          & m_userSelection.DataPrefix & "Data D," _
          & m_userSelection.DataPrefix & "Indicator_Unit_SubGroup IUS," _
          & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I"
        If m_userSelection.ShowIUS Then
            sSQL = sSQL & "," & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," _
                       & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S"
        End If

        ' The classification tables are joined only when no name fragment is given and p_NID is
        ' positive, so a name search ignores p_NID entirely. The same condition guards the
        ' matching join conditions further down, and the two must stay in step.
        If sIndNameLike.Length = 0 AndAlso p_NID > 0 Then
            sSQL = sSQL & "," & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC, " _
                   & m_userSelection.DataPrefix & "Indicator_Classifications_IUS CIUS"
        End If

        ' Area and time tables are added only when the user selection has entries and the caller's
        ' flag allows it. For example, p_UseArea = False skips the area filter even when areas are
        ' selected.
        If m_userSelection.Areas.Length > 0 Then
            If p_UseArea = True Then
                sSQL = sSQL & "," & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " AS A"
            End If
        End If
        If m_userSelection.Time.Length > 0 Then
            If p_UseTime = True Then
                sSQL = sSQL & "," & m_userSelection.DataPrefix & "TimePeriod AS T"
            End If
        End If

        ' These base joins tie each indicator to its IUS rows and each IUS row to its data rows.
        ' Every optional condition below is appended after this with AND.
        sSQL = sSQL & " WHERE I.Indicator_NId=IUS.Indicator_Nid AND IUS.IUSNID=D.IUSNID "

        If sIndNameLike.Length > 0 Then
            ' Single quotes in the fragment are doubled so the text stays inside the SQL string
            ' literal. For example, the fragment men's becomes '%men''s%'.
            sSQL = sSQL & " AND I.Indicator_Name like '%" & Replace(sIndNameLike, "'", "''") & "%' "
        End If

        If m_userSelection.ShowIUS Then
            sSQL = sSQL & " AND U.Unit_Nid=IUS.Unit_Nid AND S.Subgroup_Val_Nid=IUS.Subgroup_Val_Nid "
        End If

        If sIndNameLike.Length = 0 AndAlso p_NID > 0 Then
            ' p_NID is compared with IC.IC_Nid, so it identifies a classification node, not an
            ' indicator.
            sSQL = sSQL & " AND IUS.IUSNID=CIUS.IUSNid AND CIUS.IC_Nid=IC.IC_nid AND IC.IC_Nid=" & p_NID & " "
        End If

        If m_userSelection.Areas.Length > 0 Then
            If p_UseArea = True Then
                sSQL = sSQL & " AND A.Area_NId=D.Area_NId AND A.Area_NId in (" & ToNIdList(m_userSelection.Areas) & ") "
            End If
        End If
        If m_userSelection.Time.Length > 0 Then
            If p_UseTime = True Then
                sSQL = sSQL & " AND T.Timeperiod_NId=D.TimePeriod_NId AND T.TimePeriod_NId in (" & ToNIdList(m_userSelection.Time) & ") "
            End If
        End If

        sSQL = sSQL & " ORDER BY I.Indicator_Name"
        Return m_ActiveConnection.ExecuteReader(sSQL, CommandBehavior.Default)

    End Function


    ''' <returns>[DataView]</returns>
    Public Function Indicator_GetDistinct(Optional ByVal p_NIDs As String = "", Optional ByVal bGetGIDAlso As Boolean = False) As DataView
        ' Reads indicator rows into a DataView through ExtractDataView. An empty p_NIDs returns
        ' every indicator in the language table; otherwise only the listed NIds are returned.
        ' bGetGIDAlso adds the Indicator_GId column. There is no join to Data here, so indicators
        ' without data values are included too.
        Dim sSQL As String
        sSQL = "SELECT DISTINCT I.Indicator_NId, I.Indicator_Name, I.Indicator_Global "
        If bGetGIDAlso Then
            sSQL = sSQL & ", I.Indicator_GId"
        End If
        sSQL = sSQL & " FROM " _
          & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I "
        If p_NIDs.Length > 0 Then
            sSQL = sSQL & " WHERE I.Indicator_NId in (" & ToNIdList(p_NIDs) & ")"
        End If
        sSQL = sSQL & " ORDER BY I.Indicator_Name"
        Return Me.ExtractDataView(sSQL)
    End Function

    ''' <summary>
    ''' Get Available Indicator list
    ''' </summary>
    ''' <param name="p_NID">Indicator Id</param>
    ''' <param name="p_SupressPaging">Paging</param>
    ''' <param name="p_Classification">Classification types</param>
    ''' <returns>Return Query Output</returns>
    Public Function Indicator_GetAvailable(ByVal p_NID As Integer, ByVal p_SupressPaging As Boolean, ByVal p_Classification As Integer)

        ' Runs in two passes. The first query collects the ids of every indicator, or of every IUS
        ' combination when ShowIUS is set, under the given classification type and optional node.
        ' The number of ids decides paging, and the second query fetches full rows for just the
        ' ids on the current page. The method sets m_Records, m_PagingRequired and m_Pages, and
        ' may rewrite m_userSelection.PageNumber.
        Dim sSQL As String
        If m_userSelection.ShowIUS Then
            sSQL = "SELECT DISTINCT I.Indicator_NId, I.Indicator_Name, I.Indicator_Global, IUS.IUSNId, U.Unit_NId, U.Unit_Name, U.Unit_Global, S.Subgroup_Val_NId, S.Subgroup_Val,S.Subgroup_Val_Global" _
            & " FROM " _
            & m_userSelection.DataPrefix & "Subgroup_vals" & m_userSelection.DefaultLanguage & " S," _
            & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," _
            & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," _
            & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS, " _
            & m_userSelection.DataPrefix & "Indicator_Classifications_IUS CIUS," _
            & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC" _
            & " WHERE I.Indicator_NId = IUS.Indicator_NId" _
            & " And IUS.IUSNId = CIUS.IUSNID AND  CIUS.IC_NId = IC.IC_NId" _
            & " AND IUS.Unit_NID=U.UNit_NId AND IUS.Subgroup_Val_Nid=S.Subgroup_Val_Nid"

        Else
            sSQL = "SELECT DISTINCT I.Indicator_NId,I.Indicator_Name,I.Indicator_Global" _
            & " FROM " _
            & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," _
            & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS, " _
            & m_userSelection.DataPrefix & "Indicator_Classifications_IUS CIUS," _
            & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC" _
            & " WHERE I.Indicator_NId = IUS.Indicator_NId" _
            & " And IUS.IUSNId = CIUS.IUSNID AND  CIUS.IC_NId = IC.IC_NId"
        End If

        ' The integer classification is mapped to the two-letter code stored in IC_TYPE. For
        ' example, ClassificationType.Theme filters on IC_TYPE='TH'.
        sSQL = sSQL & " AND IC.IC_TYPE='"
        Select Case p_Classification
            Case ClassificationType.Sector : sSQL = sSQL & "SC"
            Case ClassificationType.CF : sSQL = sSQL & "CF"
            Case ClassificationType.Convention : sSQL = sSQL & "CN"
            Case ClassificationType.Goal : sSQL = sSQL & "GL"
            Case ClassificationType.Institution : sSQL = sSQL & "IT"
            Case ClassificationType.Source : sSQL = sSQL & "SR"
            Case ClassificationType.Theme : sSQL = sSQL & "TH"
        End Select
        sSQL = sSQL & "' "

        ' A p_NID of zero or less keeps every node of the type, while a positive value limits rows
        ' to that single classification node.
        If p_NID > 0 Then
            sSQL = sSQL & " AND IC.IC_NId =" & p_NID
        End If
        ' The first pass is sorted so that page slices taken from the id list follow name order,
        ' and also unit and subgroup order under ShowIUS.
        If m_userSelection.ShowIUS Then
            sSQL = sSQL & " ORDER BY I.Indicator_Name,U.Unit_Name,S.Subgroup_Val "
        Else
            sSQL = sSQL & " ORDER BY I.Indicator_Name"
        End If

        Dim sb As New StringBuilder()
        Dim rdr As Object = m_ActiveConnection.ExecuteReader(sSQL, CommandBehavior.Default)

        ' Builds a comma-separated id string. A comma goes before each id after the first, so the
        ' string never starts or ends with a comma. The id column read here is the one the second
        ' query filters on.
        Do While rdr.read
            If sb.ToString.Length > 0 Then
                sb.Append(",")
            End If
            If m_userSelection.ShowIUS Then
                sb.Append(rdr.item("IUSNId").ToString)
            Else
                sb.Append(rdr.item("Indicator_NId").ToString)
            End If
        Loop
        ' The reader is closed before the second query runs on the same connection.
        rdr.close()
        rdr = Nothing

        ' Splitting the joined string gives the id array that serves both as the record count and
        ' as the source for a page slice. No matches give zero records.
        Dim values() As String = sb.ToString.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
        m_Records = values.Length

        ' Paging applies only when it is not suppressed and the record count exceeds PageAfter.
        ' The page count comes from PageSize: for example, 25 records with a PageSize of 10 give
        ' Ceiling(2.5) = 3 pages.
        If p_SupressPaging = False AndAlso m_Records > m_userSelection.PageAfter Then
            m_PagingRequired = True
            m_Pages = CInt(Math.Ceiling(m_Records / m_userSelection.PageSize))

            ' A PageNumber of -99 asks for the last page, and any number past the last page is
            ' clamped to it.
            If m_userSelection.PageNumber = -99 Then
                m_userSelection.PageNumber = m_Pages
            End If
            If m_userSelection.PageNumber > m_Pages Then
                m_userSelection.PageNumber = m_Pages
            End If

            ' from is the zero-based start index in the id array. till first holds the last index
            ' of a full page, then becomes the number of ids to take, because String.Join expects
            ' a start index and a count. With 25 records and a PageSize of 10, page 3 gives from
            ' 20 and till 29, which is past the end, so the count becomes 25 - 20 = 5. Page 2
            ' gives from 10 and a count of 10.
            Dim from As Integer = (m_userSelection.PageNumber - 1) * m_userSelection.PageSize
            Dim till As Integer = (m_userSelection.PageNumber * m_userSelection.PageSize) - 1

            If till >= m_Records Then
                till = m_Records - ((m_userSelection.PageNumber - 1) * m_userSelection.PageSize)
            Else
                till = m_userSelection.PageSize
            End If

            ' The full id list is replaced by the current page's ids only. Without paging, sb
            ' keeps every id.
            sb.Remove(0, sb.Length)
            sb.Append(String.Join(",", values, from, till))
        Else
            m_PagingRequired = False
            m_Pages = 1
        End If

        values = Nothing
        ' An empty id list becomes "0" so the IN clause below is never empty, which would be
        ' invalid SQL.
        If sb.Length = 0 Then sb.Append("0")

        ' The second query drops the classification join because the ids already came from the
        ' filtered first pass. It only fetches display columns for those ids.
        If m_userSelection.ShowIUS Then
            sSQL = "SELECT DISTINCT I.Indicator_NId, I.Indicator_Name, I.Indicator_Global, IUS.IUSNId, U.Unit_NId, U.Unit_Name, U.Unit_Global, S.Subgroup_Val_NId, S.Subgroup_Val,S.Subgroup_Val_Global" _
            & " FROM " _
            & m_userSelection.DataPrefix & "Subgroup_vals" & m_userSelection.DefaultLanguage & " S," _
            & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," _
            & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," _
            & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS" _
            & " WHERE I.Indicator_NId = IUS.Indicator_NId" _
            & " AND IUS.Unit_NID=U.UNit_NId AND IUS.Subgroup_Val_Nid=S.Subgroup_Val_Nid" _
            & " AND IUS.IUSNId in (" & sb.ToString & ")"
        Else
            sSQL = "SELECT DISTINCT I.Indicator_NId,I.Indicator_Name,I.Indicator_Global" _
            & " FROM " _
            & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I" _
            & " WHERE I.Indicator_NId in (" & sb.ToString & ")"
        End If

        ' The sort order matches the first pass, so the page's rows come out in the order their
        ' ids were sliced.
        If m_userSelection.ShowIUS Then
            sSQL = sSQL & " ORDER BY I.Indicator_Name,U.Unit_Name,S.Subgroup_Val "
        Else
            sSQL = sSQL & " ORDER BY I.Indicator_Name"
        End If

        ' Returns the open reader and leaves closing it to the caller.
        Return m_ActiveConnection.ExecuteReader(sSQL, CommandBehavior.Default)


    End Function

    ''' <summary>
    ''' Indicator Key Search 
    ''' </summary>
    ''' <param name="p_Keyword">Keyword</param>
    ''' <param name="p_SupressPaging">Supress Paging return Query Output</param>
    ''' <returns>Return Query Output</returns>
    Public Function Indicator_GetKeySearch(ByVal p_Keyword As String, Optional ByVal p_SupressPaging As Boolean = False)

        ' Follows the same two-pass shape as Indicator_GetAvailable, but the first pass matches a
        ' keyword instead of a classification. It sets m_Records, m_PagingRequired and m_Pages,
        ' and may change m_userSelection.PageNumber.
        Dim sSQL As String
        ' With ShowIUS, the keyword is matched against indicator, unit and subgroup names, so a
        ' combination is found when any one of the three contains it. Without ShowIUS, only
        ' indicator names are searched. Each occurrence of the keyword has its single quotes
        ' doubled so it stays inside the literal.
        If m_userSelection.ShowIUS Then
            sSQL = "SELECT DISTINCT I.Indicator_NId, I.Indicator_Name,I.Indicator_Global,IUS.IUSNId,U.Unit_NId, U.Unit_Name,U.Unit_Global,S.Subgroup_Val_NId,S.Subgroup_Val,S.Subgroup_Val_Global" _
            & " FROM " _
            & m_userSelection.DataPrefix & "Subgroup_vals" & m_userSelection.DefaultLanguage & " S," _
            & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," _
            & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," _
            & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS" _
            & " WHERE I.Indicator_NId = IUS.Indicator_NId" _
            & " AND IUS.Unit_NID=U.UNit_NId AND IUS.Subgroup_Val_Nid=S.Subgroup_Val_Nid" _
            & " AND  (I.Indicator_Name like '%" & Replace(p_Keyword, "'", "''") & "%' " _
            & " OR U.Unit_Name like '%" & Replace(p_Keyword, "'", "''") & "%' " _
            & " OR S.Subgroup_Val like '%" & Replace(p_Keyword, "'", "''") & "%') " _
            & " ORDER BY I.Indicator_Name"
        Else
            sSQL = "SELECT DISTINCT I.Indicator_NId, I.Indicator_Name,I.Indicator_Global " _
            & " FROM " _
            & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I " _
            & " WHERE I.Indicator_Name like '%" & Replace(p_Keyword, "'", "''") & "%'" _
            & " ORDER BY I.Indicator_Name"
        End If

        ' Collects ids in the order of the first query: IUSNId under ShowIUS, Indicator_NId
        ' otherwise.
        Dim sb As New StringBuilder()
        Dim rdr As Object = m_ActiveConnection.ExecuteReader(sSQL, CommandBehavior.Default)

        Do While rdr.read
            If sb.ToString.Length > 0 Then
                sb.Append(",")
            End If
            If m_userSelection.ShowIUS Then
                sb.Append(rdr.item("IUSNId").ToString)
            Else
                sb.Append(rdr.item("Indicator_NId").ToString)
            End If

        Loop
        rdr.close()
        rdr = Nothing

        Dim values() As String = sb.ToString.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
        m_Records = values.Length

        ' The paging steps mirror Indicator_GetAvailable, and the count handed to String.Join is
        ' worked out the same way from PageNumber and PageSize.
        If p_SupressPaging = False AndAlso m_Records > m_userSelection.PageAfter Then
            m_PagingRequired = True
            m_Pages = CInt(Math.Ceiling(m_Records / m_userSelection.PageSize))

            If m_userSelection.PageNumber = -99 Then
                m_userSelection.PageNumber = m_Pages
            End If
            If m_userSelection.PageNumber > m_Pages Then
                m_userSelection.PageNumber = m_Pages
            End If

            Dim from As Integer = (m_userSelection.PageNumber - 1) * m_userSelection.PageSize
            Dim till As Integer = (m_userSelection.PageNumber * m_userSelection.PageSize) - 1

            If till >= m_Records Then
                till = m_Records - ((m_userSelection.PageNumber - 1) * m_userSelection.PageSize)
            Else
                till = m_userSelection.PageSize
            End If

            sb.Remove(0, sb.Length)
            sb.Append(String.Join(",", values, from, till))
        Else
            m_PagingRequired = False
            m_Pages = 1
        End If

        values = Nothing
        ' "0" keeps the IN list non-empty when the keyword matched nothing, so the second query is
        ' still valid SQL.
        If sb.Length = 0 Then sb.Append("0")

        If m_userSelection.ShowIUS Then
            sSQL = "SELECT DISTINCT I.Indicator_NId, I.Indicator_Name, I.Indicator_Global, IUS.IUSNId, U.Unit_NId, U.Unit_Name, U.Unit_Global, S.Subgroup_Val_NId, S.Subgroup_Val,S.Subgroup_Val_Global" _
            & " FROM " _
            & m_userSelection.DataPrefix & "Subgroup_vals" & m_userSelection.DefaultLanguage & " S," _
            & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," _
            & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," _
            & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS" _
            & " WHERE I.Indicator_NId = IUS.Indicator_NId" _
            & " AND IUS.Unit_NID=U.UNit_NId AND IUS.Subgroup_Val_Nid=S.Subgroup_Val_Nid" _
            & " AND IUS.IUSNId in (" & sb.ToString & ")"
        Else
            sSQL = "SELECT DISTINCT I.Indicator_NId,I.Indicator_Name,I.Indicator_Global" _
            & " FROM " _
            & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I" _
            & " WHERE I.Indicator_NId in (" & sb.ToString & ")"
        End If

        ' Unlike Indicator_GetAvailable, this pass always sorts by indicator name only, even under
        ' ShowIUS, so the rows of one indicator follow no set unit or subgroup order.
        sSQL = sSQL & " ORDER BY I.Indicator_Name"
        Return m_ActiveConnection.ExecuteReader(sSQL, CommandBehavior.Default)
    End Function

    ''' <summary>
    ''' Retrieve Indicator Subgroup Values
    ''' </summary>
    ''' <param name="ShowSubgroup">optional parmeter, specify whether to show subgroup val to the return
    ''' values or not.</param>
    ''' <returns>Return Query Output</returns>
    Public Function Indicator_Subgroup_Selected(Optional ByVal ShowSubgroup As Boolean = True) As DataView
        ' Returns a DataView of indicators, optionally with their subgroups, that have data rows
        ' within the user's current indicator, area and time selections. Data is joined to Area,
        ' to TimePeriod, and to the classification table through D.Source_NId, so only data rows
        ' whose source, area and time period all exist are kept.
        Dim sSQL As String

        If ShowSubgroup = True Then
            sSQL = "SELECT DISTINCT I.Indicator_NId,I.Indicator_Name, I.Indicator_Global,S.Subgroup_Val_NId,S.Subgroup_Val,S.Subgroup_Val_Global,S.Subgroup_Val_GId FROM " _
                  & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC," _
                  & m_userSelection.DataPrefix & "Data D," _
                  & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S," _
                  & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," _
                  & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," _
                  & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A," _
                  & m_userSelection.DataPrefix & "TimePeriod T" _
                  & " WHERE D.IUSNID = IUS.IUSNId AND D.Timeperiod_Nid=T.TimePeriod_Nid AND D.Area_Nid=A.Area_Nid" _
                  & " AND D.Source_NId=IC.IC_NId AND IUS.Indicator_NId=I.Indicator_NId AND IUS.Subgroup_Val_NId=S.Subgroup_Val_NId"
            ' Deleted subgroups are excluded in one of two ways. With FilterBySubgroup set, the
            ' list holds subgroup NIds and any row with such a subgroup is dropped. Otherwise the
            ' list holds indicator-subgroup pairs: each row's indicator and subgroup NIds are cast
            ' to text according to ServerType and joined with "_", so indicator 12 with subgroup 3
            ' becomes '12_3', which is compared against the quoted list.
            If m_userSelection.SubgroupDeleted.Length > 0 Then
                If m_userSelection.FilterBySubgroup = True Then
                    sSQL = sSQL & " AND IUS.Subgroup_Val_NId NOT IN (" & ToNIdList(m_userSelection.SubgroupDeleted) & ")"
                Else
                    sSQL = sSQL & " AND " & DI5_DB.DataBase.TypeCastToString("IUS.Indicator_NId", m_userSelection.ServerType) & " + '_' + " & DI5_DB.DataBase.TypeCastToString("IUS.Subgroup_Val_NId", m_userSelection.ServerType) & " NOT IN ("
                    sSQL = sSQL & ToQuotedList(m_userSelection.SubgroupDeleted) & ")"
                End If
            End If
        Else
            sSQL = "SELECT DISTINCT I.Indicator_NId,I.Indicator_Name, I.Indicator_Global FROM " _
                & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC," _
                & m_userSelection.DataPrefix & "Data D," _
                & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," _
                & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," _
                & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A," _
                & m_userSelection.DataPrefix & "TimePeriod T" _
                & " WHERE D.IUSNID = IUS.IUSNId AND D.Timeperiod_Nid=T.TimePeriod_Nid AND D.Area_Nid=A.Area_Nid" _
                & " AND D.Source_NId=IC.IC_NId AND IUS.Indicator_NId=I.Indicator_NId"
        End If

        ' What the Indicators selection holds depends on ShowIUS. Without it, the list holds
        ' indicator NIds and filters IUS.Indicator_Nid; with it, the list holds IUS NIds and
        ' filters the data rows directly.
        If m_userSelection.Indicators.Length > 0 Then
            If m_userSelection.ShowIUS = False Then
                sSQL = sSQL & " AND IUS.Indicator_Nid in (" & ToNIdList(m_userSelection.Indicators) & ") "
            Else
                sSQL = sSQL & " AND D.IUSNID in (" & ToNIdList(m_userSelection.Indicators) & ")"
            End If

        End If
        ' The area and time filters act on the data rows' own ids, so they need no join beyond
        ' those already in the WHERE clause. An empty selection leaves that dimension unfiltered.
        If m_userSelection.Areas.Length > 0 Then
            sSQL = sSQL & " AND D.Area_NId in (" & ToNIdList(m_userSelection.Areas) & ")"
        End If
        If m_userSelection.Time.Length > 0 Then
            sSQL = sSQL & " AND D.Timeperiod_NId in (" & ToNIdList(m_userSelection.Time) & ")"
        End If
        sSQL = sSQL & " ORDER BY I.Indicator_Name"

        Return Me.ExtractDataView(sSQL)
    End Function

    ''' <summary>
    ''' Get Indicator Selections and return Selections count
    ''' </summary>
    ''' <param name="p_Selections">Parameter Selections</param>
    ''' <returns>Return Selections Count</returns>
    Public Function Indicator_GetSelectionsCount(Optional ByVal p_Selections As String = "") As Integer

        ' Counts the rows the selection query would return, using the same joins and filter as
        ' Indicator_GetSelections but without the GId columns or sorting.
        Dim sSQL As String
        Dim Selections As String

        ' An explicit list takes precedence over the stored Indicators selection. A blank or
        ' whitespace-only list is replaced by "0" so the IN clause stays valid.
        If p_Selections.Length > 0 Then
            Selections = p_Selections
        Else
            Selections = m_userSelection.Indicators
        End If

        If Selections.Trim.Length = 0 Then Selections = "0"
        Selections = ToNIdList(Selections)

        ' Under ShowIUS the ids are IUS NIds and each distinct indicator-unit-subgroup combination
        ' counts once; otherwise the ids are indicator NIds and each indicator counts once. The
        ' classification joins mean only ids linked to at least one classification are counted.
        ' Because no classification column is selected, DISTINCT keeps an id that sits in several
        ' classifications from being counted more than once.
        If m_userSelection.ShowIUS Then
            sSQL = "SELECT DISTINCT I.Indicator_NId,I.Indicator_Name,I.Indicator_Global,IUS.IUSNId,U.Unit_NId,U.Unit_Name,U.Unit_Global,S.Subgroup_Val_NId,S.Subgroup_Val,S.Subgroup_Val_Global FROM " _
            & m_userSelection.DataPrefix & "Subgroup_vals" & m_userSelection.DefaultLanguage & " S," _
            & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," _
            & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," _
            & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS, " _
            & m_userSelection.DataPrefix & "Indicator_Classifications_IUS CIUS," _
            & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC" _
            & " WHERE I.Indicator_NId = IUS.Indicator_NId And IUS.IUSNId = CIUS.IUSNID AND  CIUS.IC_NId = IC.IC_NId" _
            & " AND IUS.Unit_NID=U.UNit_NId AND IUS.Subgroup_Val_Nid=S.Subgroup_Val_Nid" _
            & " AND IUS.IUSNId in (" & Selections & ")"
        Else
            sSQL = "SELECT DISTINCT I.Indicator_NId,I.Indicator_Name,I.Indicator_Global FROM " _
            & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," _
            & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS, " _
            & m_userSelection.DataPrefix & "Indicator_Classifications_IUS CIUS," _
            & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC" _
            & " WHERE I.Indicator_NId = IUS.Indicator_NId And IUS.IUSNId = CIUS.IUSNID AND  CIUS.IC_NId = IC.IC_NId" _
            & " AND IUS.Indicator_NId in (" & Selections & ")"
        End If

        ' The view is needed only for its row count, so it is disposed straight after reading
        ' Count.
        Dim dv As DataView = Me.ExtractDataView(sSQL)
        Dim rtrnCount As Integer = dv.Count
        dv.Dispose()
        dv = Nothing

        Return rtrnCount
    End Function

    ''' <summary>
    ''' Get Selected Indicator list
    ''' </summary>
    ''' <param name="p_Selections">Seleted Parameter list</param>
    ''' <returns>Return Indicator list</returns>
    Public Function Indicator_GetSelections(Optional ByVal p_Selections As String = "")

        ' Returns an open reader over the selected indicators, or IUS combinations under ShowIUS,
        ' including their GId columns. The id source and the "0" fallback work as in
        ' Indicator_GetSelectionsCount.
        Dim sSQL As String
        Dim Selections As String

        If p_Selections.Length > 0 Then
            Selections = p_Selections
        Else
            Selections = m_userSelection.Indicators
        End If

        If Selections.Trim.Length = 0 Then Selections = "0"
        Selections = ToNIdList(Selections)

        If m_userSelection.ShowIUS Then
            sSQL = "SELECT DISTINCT I.Indicator_NId,I.Indicator_Name,I.Indicator_Global,IUS.IUSNId,U.Unit_NId,U.Unit_Name,U.Unit_Global,S.Subgroup_Val_NId,S.Subgroup_Val,S.Subgroup_Val_Global,I.Indicator_Gid,U.Unit_Gid,S.Subgroup_Val_Gid " _
            & " FROM " _
            & m_userSelection.DataPrefix & "Subgroup_vals" & m_userSelection.DefaultLanguage & " S," _
            & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," _
            & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," _
            & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS, " _
            & m_userSelection.DataPrefix & "Indicator_Classifications_IUS CIUS," _
            & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC" _
            & " WHERE I.Indicator_NId = IUS.Indicator_NId And IUS.IUSNId = CIUS.IUSNID AND  CIUS.IC_NId = IC.IC_NId" _
            & " AND IUS.Unit_NID=U.UNit_NId AND IUS.Subgroup_Val_Nid=S.Subgroup_Val_Nid" _
            & " AND IUS.IUSNId in (" & Selections & ")"
        Else
            sSQL = "SELECT DISTINCT I.Indicator_NId,I.Indicator_Name,I.Indicator_Global,I.Indicator_Gid " _
            & " FROM " _
            & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," _
            & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS, " _
            & m_userSelection.DataPrefix & "Indicator_Classifications_IUS CIUS," _
            & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC" _
            & " WHERE I.Indicator_NId = IUS.Indicator_NId And IUS.IUSNId = CIUS.IUSNID AND  CIUS.IC_NId = IC.IC_NId" _
            & " AND IUS.Indicator_NId in (" & Selections & ")"
        End If

        ' Uses the same sort order as Indicator_GetAvailable's results, so a given selection is
        ' listed the same way in both.
        If m_userSelection.ShowIUS Then
            sSQL = sSQL & " ORDER BY I.Indicator_Name,U.Unit_Name,S.Subgroup_Val "
        Else
            sSQL = sSQL & " ORDER BY I.Indicator_Name"
        End If
        Return m_ActiveConnection.ExecuteReader(sSQL, CommandBehavior.Default)

    End Function

    ''' <summary>
    ''' Get Indicator List and Turn  Nodes Count.
    ''' </summary>
    ''' <param name="p_Classification">Classification type</param>
    ''' <param name="p_ParentNId">Node belongs to Parent Id</param>
    ''' <returns>return TreeNode Count</returns>
    Public Function Indicator_GetTreeNodesCount(ByVal p_Classification As Integer, ByVal p_ParentNId As Integer) As Integer

        ' Counts the classification nodes of the given type directly under p_ParentNId, reading
        ' the single value from ExecuteScalar and converting it to Integer.
        Dim sSQL As String
        sSQL = "SELECT Count(A.IC_NID) FROM " _
        & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " A" _
        & " WHERE A.IC_Parent_NID=" & p_ParentNId & "  AND A.IC_Type='"
        ' Uses the same type-to-code mapping as Indicator_GetAvailable, so the two lists must be
        ' changed together.
        Select Case p_Classification
            Case ClassificationType.Sector : sSQL = sSQL & "SC"
            Case ClassificationType.CF : sSQL = sSQL & "CF"
            Case ClassificationType.Convention : sSQL = sSQL & "CN"
            Case ClassificationType.Goal : sSQL = sSQL & "GL"
            Case ClassificationType.Institution : sSQL = sSQL & "IT"
            Case ClassificationType.Source : sSQL = sSQL & "SR"
            Case ClassificationType.Theme : sSQL = sSQL & "TH"
        End Select
        sSQL = sSQL & "'"

        Return CType(m_ActiveConnection.ExecuteScalar(sSQL), Integer)
    End Function


#End Region

End Class
