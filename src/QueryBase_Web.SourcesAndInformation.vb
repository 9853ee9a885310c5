Imports DI5 = DI5_DB

Partial Public Class QueryBase_Web
    Implements IDisposable

#Region "Private variables"

    'Common variables of all queries

    'Paging

#End Region

    ''' <summary>
    ''' Returns, for the given indicators, the classification each of their IUS is linked to,
    ''' together with its parent. It builds p_Level copies of Indicator_Classifications aliased
    ''' through Convert.ToChar(64 + n), so level 1 gives ICA and level 3 gives ICC.
    ''' </summary>
    Public Function GetCAPICName(ByVal p_IndNId As String, ByVal p_Level As Integer, ByVal p_Classification As String) As DataView
        Dim sSQL As String = "SELECT DISTINCT IUS.Indicator_Nid, "
        Dim oDataview As DataView = Nothing
        Dim sSelect As String
        Dim sFrom As String = ""
        sSelect = ""
        Dim indx, indxLevel As Integer

        For indx = 1 To p_Level
            If sFrom.Length > 0 Then
                sFrom = sFrom & ", "
            End If
            sFrom = sFrom & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC" & Convert.ToChar(64 + indx)
        Next

        If sSelect.Length > 0 Then
            sSelect = sSelect & ", "
        End If
        ' The select always reads ICA and ICB, so the query only resolves when p_Level is at least
        ' 2. It returns the linked classification's NId and name plus its parent's name.
        sSelect = sSelect & "IC" & Convert.ToChar(65) & ".IC_Nid, IC" & Convert.ToChar(66) & ".IC_Name,IC" & Convert.ToChar(65) & ".IC_Name"

        sSQL = sSQL & sSelect
        sSQL = sSQL & " FROM " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS, "
        sSQL = sSQL & m_userSelection.DataPrefix & "Indicator_Classifications_IUS ICIUS, "
        sSQL = sSQL & sFrom
        ' ICA is the classification attached to the IUS through Indicator_Classifications_IUS.
        ' Only ICA is restricted by IC_Type.
        sSQL = sSQL & " WHERE ICA.IC_Nid = ICIUS.IC_Nid AND "
        sSQL = sSQL & "ICIUS.IUSNid = IUS.IUSNid AND "
        sSQL = sSQL & "ICA.IC_Type = '"

        ' p_Classification is compared with the enum member names; for example, "Sector" maps to
        ' the type code 'SC'. A name matching none of the cases adds no code between the quotes.
        Select Case p_Classification
            Case ClassificationType.Sector.ToString
                sSQL = sSQL & "SC"
            Case ClassificationType.CF.ToString
                sSQL = sSQL & "CF"
            Case ClassificationType.Convention.ToString
                sSQL = sSQL & "CN"
            Case ClassificationType.Goal.ToString
                sSQL = sSQL & "GL"
            Case ClassificationType.Institution.ToString
                sSQL = sSQL & "IT"
            Case ClassificationType.Source.ToString
                sSQL = sSQL & "SR"
            Case ClassificationType.Theme.ToString
                sSQL = sSQL & "TH"
        End Select

        sSQL = sSQL & "' AND "
        sSQL = sSQL & "IUS.Indicator_Nid IN (" & NIdList(p_IndNId) & ")"

        ' Each further alias is the parent of the one before it. For p_Level 3 this adds
        ' ICB.IC_Nid = ICA.IC_Parent_Nid and ICC.IC_Nid = ICB.IC_Parent_Nid, and rejects any level
        ' whose parent is -1. Only chains at least p_Level deep are returned.
        For indxLevel = 2 To p_Level
            sSQL = sSQL & " AND IC" & Convert.ToChar(64 + indxLevel) & ".IC_Nid = IC" & Convert.ToChar(64 + indxLevel - 1) & ".IC_Parent_Nid "
            sSQL = sSQL & " AND IC" & Convert.ToChar(64 + indxLevel - 1) & ".IC_Parent_Nid <> -1 "
        Next

        Try
            oDataview = m_ActiveConnection.ExtractDataView(sSQL)
        Catch ex As Exception
            Throw
        End Try

        Return oDataview
    End Function

    ''' <summary>
    ''' Returns data values for the given indicators and areas, optionally narrowed to time periods
    ''' and one IUSNid. Rows come newest period first and then by ascending indicator NId, so the
    ''' first rows belong to the latest period.
    ''' </summary>
    Public Function Data_CAPGetLatestAsPerYear(ByVal Indicator_Nids As String, ByVal Area_Nids As String, Optional ByVal TimePeriod_Nids As String = "", Optional ByVal IUSNid As String = "") As DataView
        Dim sSQL As String

        Dim eDBType As DI5.DBServerType

        sSQL = "SELECT I.Indicator_NId,I.Indicator_Name,T.TimePeriod,D.Data_Value,D.FootNote_Nid,S.Subgroup_val ,U.Unit_Name,D.IUSNID,IC.IC_Name FROM " _
               & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S," _
               & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," _
               & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," _
               & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," _
               & m_userSelection.DataPrefix & "TimePeriod T," _
               & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A," _
               & m_userSelection.DataPrefix & "Data D ," _
               & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC " _
               & " WHERE A.Area_NId = D.Area_NId AND T.TimePeriod_NId = D.TimePeriod_NId AND " _
               & "IUS.IUSNId = D.IUSNID And I.Indicator_NId = IUS.Indicator_NId And U.Unit_NId = IUS.Unit_NId AND " _
               & "S.Subgroup_Val_NId = IUS.Subgroup_Val_NId AND D.Source_Nid=IC.IC_Nid AND I.Indicator_Nid in (" & NIdList(Indicator_Nids) & ") "

        sSQL = sSQL & " AND D.Area_NId in (" & NIdList(Area_Nids) & ")"
        If TimePeriod_Nids.Length > 0 Then
            sSQL = sSQL & " AND D.Timeperiod_NId in (" & NIdList(TimePeriod_Nids) & ")"
        End If

        If IUSNid.Length > 0 Then
            ' IUSNid is compared with "=", so it is expected to hold a single id.
            sSQL = sSQL & " AND D.IUSNid=" & NIdList(IUSNid) & ""
        End If

        sSQL = sSQL & " Order by T.TimePeriod Desc,I.Indicator_NId asc"
        ' The current connection is disposed and replaced by a new DataBase built from the user
        ' selection's server type, name, password, source and user. Every later call on this
        ' instance uses the new connection.
        m_ActiveConnection.Dispose()
        m_ActiveConnection = Nothing

        eDBType = m_userSelection.ServerType

        m_ActiveConnection = New DI5.DataBase(eDBType, m_userSelection.DbName, m_userSelection.Password, m_userSelection.DBSource, m_userSelection.UserName)
        Data_CAPGetLatestAsPerYear = m_ActiveConnection.ExtractDataView(sSQL)

    End Function

#Region "Paging related"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Checks if a number is even or odd
    ''' </summary>
    ''' <param name="p_IntegralValue">A whole number</param>
    ''' <returns>
    ''' true is the number is even
    ''' false is the number is odd
    ''' </returns>
    ''' <remarks>
    ''' last updated on 15. Oct, 2007
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Function isEvenNumber(ByVal p_IntegralValue As Integer) As Boolean
        ' Returns True for even numbers. Otherwise the function ends without a Return, and Visual
        ' Basic yields the default False; for example, 4 gives True and 7 gives False.
        If p_IntegralValue Mod 2 = 0 Then
            Return True
        End If
    End Function

    Private Function RemoveQuotes(ByVal sStr As String) As String
        ' Doubles single quotes for use inside a SQL string literal, so "it's" becomes "it''s".
        Return Replace(sStr, "'", "''")
    End Function

    Private Function NIdList(ByVal p_NIds As String) As String
        ' Normalises a comma-separated id list. Null or empty input comes back unchanged;
        ' otherwise each part is trimmed, parsed as a Long with invariant culture and rejoined in
        ' canonical form, so " 12, 007" becomes "12,7". A blank or non-numeric part, as in "1,,2",
        ' throws ArgumentException.
        If String.IsNullOrEmpty(p_NIds) Then Return p_NIds
        Dim sParts As String() = p_NIds.Split(","c)
        Dim lValue As Long
        For indx As Integer = 0 To sParts.Length - 1
            If Not Long.TryParse(sParts(indx).Trim(), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, lValue) Then
                Throw New ArgumentException("Invalid identifier list.")
            End If
            sParts(indx) = lValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
        Next
        Return String.Join(",", sParts)
    End Function

    Public Function GetFootNote(ByVal p_FootnoteNID As String) As DataView
        Dim sSqlString As String
        ' A list with more than one part uses IN, and a single id uses "=". For example, "5" gives
        ' Footnote_NId=5 and "5,6" gives IN (5,6).
        If (p_FootnoteNID.Split(",".ToCharArray).Length > 1) Then
            sSqlString = " SELECT FootNote_NId,Footnote from " & m_userSelection.DataPrefix & "footnote" & m_userSelection.DefaultLanguage & " WHERE Footnote_NId IN (" & NIdList(p_FootnoteNID) & ")"
        Else
            sSqlString = " SELECT Footnote_NId, Footnote from " & m_userSelection.DataPrefix & "footnote" & m_userSelection.DefaultLanguage & " WHERE Footnote_NId=" & NIdList(p_FootnoteNID)
        End If
        Return ExtractDataView(sSqlString)

    End Function

    ''' <summary>
    ''' Lists distinct source names that have data under the current selection. WhereClause is built
    ''' piece by piece, each piece prefixed with AND once something precedes it. The Data-to-source
    ''' join is always appended last, so the clause is never empty.
    ''' </summary>
    Public Function GetUniqueSourceList() As DataView
        Dim sSqlString As String = ""
        Dim WhereClause As String = ""
        sSqlString = "SELECT DISTINCT IC.IC_Name FROM " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC," & m_userSelection.DataPrefix & "Data D "
        ' When indicators are chosen by Indicator_NId rather than IUSNId, the IUS, indicator, unit
        ' and subgroup tables are added to FROM. Their join conditions are only added below, when
        ' Indicators is non-empty.
        If (m_userSelection.ShowIUS = False) Then
            sSqlString = sSqlString & "," & (m_userSelection.DataPrefix & "Indicator_Classifications_IUS ICIUS,") _
           & (m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS,") _
           & (m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I,") _
           & (m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U,") _
           & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S "
        End If

        If (m_userSelection.Areas.Length > 0) Then
            If (WhereClause.Length > 0) Then WhereClause = WhereClause & " AND "
            WhereClause = WhereClause & " D.Area_Nid in (" & NIdList(m_userSelection.Areas) & ")"
        End If
        If (m_userSelection.Time.Length > 0) Then
            If (WhereClause.Length > 0) Then WhereClause = WhereClause & " AND "
            WhereClause = WhereClause & " D.TimePeriod_Nid in (" & NIdList(m_userSelection.Time) & ")"
        End If
        If (m_userSelection.Indicators.Length > 0) Then
            If (WhereClause.Length > 0) Then WhereClause = WhereClause & " AND "
            If (m_userSelection.ShowIUS) Then
                WhereClause = WhereClause & " D.Source_NId=IC.IC_NId AND D.IUSNID in (" & NIdList(m_userSelection.Indicators) & ")"
            Else
                ' In this branch the source must also be linked to the IUS through
                ' Indicator_Classifications_IUS, not only appear on the data row.
                WhereClause = WhereClause & " D.Source_NId=IC.IC_NId AND ICIUS.IC_Nid=IC.IC_NId AND ICIUS.IUSNId=IUS.IUSNID AND IUS.Indicator_Nid=I.Indicator_Nid AND IUS.Unit_Nid=U.Unit_Nid AND IUS.Subgroup_Val_Nid=S.Subgroup_Val_Nid AND I.Indicator_Nid in (" & NIdList(m_userSelection.Indicators) & ")"
            End If
        End If
        If (m_userSelection.NormalDeleted.Length > 0) Then
            If (WhereClause.Length > 0) Then WhereClause = WhereClause & " AND "
            WhereClause = WhereClause & " D.Data_NId NOT IN (" & NIdList(m_userSelection.NormalDeleted) & ")"
        End If
        If (m_userSelection.SourceDeleted.Length > 0) Then
            If (WhereClause.Length > 0) Then WhereClause = WhereClause & " AND "
            ' As in the other listing methods, FilterBySource decides between plain source NIds
            ' and IUSNID-source pairs compared as concatenated values.
            If (m_userSelection.FilterBySource = True) Then
                WhereClause = WhereClause & " D.Source_Nid NOT IN (" & NIdList(m_userSelection.SourceDeleted) & ")"
            Else
                WhereClause = WhereClause & " " & DI5.DataBase.GetConcatenatedValues("D.IUSNID,D.Source_Nid", m_userSelection.ServerType) _
                               & " NOT IN (" _
                               & ToQuotedList(m_userSelection.SourceDeleted) & ")"
            End If

        End If
        If (WhereClause.Length > 0) Then WhereClause = WhereClause & " AND D.Source_NId=IC.IC_NId" Else WhereClause = WhereClause & " D.Source_NId=IC.IC_NId"
        Return ExtractDataView(sSqlString & " WHERE " & WhereClause)

    End Function

#End Region

    ''' <summary>
    ''' Builds a one-row table of display values for a single Data row. It holds the names of the
    ''' row's indicator, unit and subgroup, its denominator, and its footnote text.
    ''' </summary>
    Public Function GetDataRowValues(ByVal p_RowNid As Integer) As DataView
        'Tables/Views/SPs Used:
        'Data
        'Indicator_Unit_Subgroup
        'Indicator
        'Subgroup_Val
        'Unit

        Dim oDatatable As New DataTable
        Dim oDatarow As DataRow
        Dim oDataview As DataView
        Dim sSQL As String

        With oDatatable
            .Columns.Add("Indicator_Name")
            .Columns.Add("Unit_Name")
            .Columns.Add("Subgroup_Val")
            .Columns.Add("Data_Denominator")
            .Columns.Add("FootNote")

        End With
        oDatarow = oDatatable.NewRow()

        'from IUSNId
        sSQL = "SELECT I.Indicator_Name, U.Unit_Name, S.Subgroup_Val,D.Data_Denominator FROM " & m_userSelection.DataPrefix & "Data D," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," _
             & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S," & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U WHERE D.IUSNId = IUS.IUSNId AND I.Indicator_NId = IUS.Indicator_NId AND U.Unit_NId = IUS.Unit_NId AND S.Subgroup_Val_NId = IUS.Subgroup_Val_NId AND D.Data_NId=" & p_RowNid
        oDataview = ExtractDataView(sSQL)

        ' When no Data row has that NId, the first four cells stay DBNull.
        If oDataview.Count > 0 Then
            oDatarow(0) = oDataview(0).Item("Indicator_Name")
            oDatarow(1) = oDataview(0).Item("Unit_Name")
            oDatarow(2) = oDataview(0).Item("Subgroup_Val")
            oDatarow(3) = oDataview(0).Item("Data_Denominator")

        End If


        'Altered ON 26.Feb.2008 to get all Foot note for a particular NID
        sSQL = "SELECT F.FootNote FROM " & m_userSelection.DataPrefix & "Data D," & m_userSelection.DataPrefix & "Footnote" & m_userSelection.DefaultLanguage & " F WHERE D.Footnote_nid = F.Footnote_NId AND D.Data_NId=" & p_RowNid
        oDataview = ExtractDataView(sSQL)
        If oDataview.Count > 0 Then
            ' The footnote is copied only when the first matching row has non-empty text;
            ' otherwise the cell stays DBNull.
            If oDataview(0).Item(0).ToString.Length > 0 Then
                oDatarow(4) = oDataview(0).Item("FootNote")
            End If
        End If

        With oDatatable
            .Rows.Add(oDatarow)
            ' AcceptChanges marks the added row as Unchanged before the view is returned.
            .AcceptChanges()

            GetDataRowValues = .DefaultView
            .Dispose()
        End With

    End Function

    ''' <summary>
    ''' Runs the query on m_ActiveConnection and returns a view over a copy of the first result
    ''' table. The copy belongs to no DataSet, so the view does not depend on oDS after it is
    ''' disposed. The query must yield at least one table.
    ''' </summary>
    Private Function ExtractDataView(ByVal p_SqlString As String) As DataView
        Dim oDS As DataSet

        oDS = m_ActiveConnection.ExecuteDataset(p_SqlString)
        ExtractDataView = oDS.Tables(0).Copy.DefaultView

        oDS.Dispose()
    End Function

    ''' <summary>
    ''' Returns a view of the rows on page m_userSelection.PageNumber and stores the page count in
    ''' m_Pages. It can rewrite PageNumber, so afterwards the caller sees the page actually shown.
    ''' </summary>
    Private Function PagedData(ByRef p_Data As DataView) As DataView
        Dim oDatatable As New DataTable
        Dim indx, indxX As Integer
        Dim iStartRow As Integer
        Dim iEndRow As Integer

        With oDatatable

            For indx = 0 To p_Data.Table.Columns.Count - 1
                ' Columns are created by name only, so they take the default String type whatever
                ' the source column types are.
                .Columns.Add(p_Data.Table.Columns(indx).ColumnName)
            Next

            'Calculate number of pages
            m_Pages = CInt(Math.Ceiling(p_Data.Count / m_userSelection.PageSize))
            ' With no rows there are no pages. An empty table with the same column names is
            ' returned, and PageNumber is left untouched.
            If m_Pages = 0 Then Return oDatatable.DefaultView
            ' A PageNumber of -99 asks for the last page. A number beyond the last page is also
            ' clamped to it below.
            If m_userSelection.PageNumber = -99 Then
                'set the page to the last one
                m_userSelection.PageNumber = m_Pages
            End If
            If m_userSelection.PageNumber > m_Pages Then
                'set the page to the last one
                m_userSelection.PageNumber = m_Pages
            End If

            ' Example: 25 rows with PageSize 10 give 3 pages. Page 3 starts at row 20, and its
            ' end, 29, is cut to the last row, 24, so five rows are copied.
            iStartRow = (m_userSelection.PageNumber - 1) * m_userSelection.PageSize
            iEndRow = (m_userSelection.PageNumber * m_userSelection.PageSize) - 1

            If iEndRow >= p_Data.Count Then
                iEndRow = p_Data.Count - 1
            End If

            For indxX = iStartRow To iEndRow
                .ImportRow(p_Data.Item(indxX).Row)
            Next

            .AcceptChanges()
        End With

        PagedData = oDatatable.DefaultView
    End Function

#Region "Classsification - Heirarchy"

    ''' <summary>
    ''' Returns a classification hierarchy sorted by IC_Parent_NID ascending. With p_isIUS, p_NID is
    ''' an IUSNId, and one query returns every classification of the chosen type linked to it.
    ''' Otherwise p_NID is a classification NId, and the loop walks up its parents with one query
    ''' per level until it reaches a parent of -1.
    ''' </summary>
    Public Function Classsification_GetHeirarchy(ByVal p_ClassificationType As Integer, ByVal p_NID As Integer, ByVal p_isIUS As Boolean) As DataView
        'altered on 6th aug 12
        'Tables/Views/SPs Used:
        'Indicator_Classifications
        'ClassEnum
        'this series gets one step up in the heirarchy of iNid till it gets iParentID = 0
        Dim objDataview As DataView
        Dim strQuery As String
        Dim odtHeirarchy As DataTable
        If p_isIUS = True Then
            strQuery = "SELECT IC.IC_NId,IC.IC_Parent_NID,IC.IC_Name,IC.IC_GId FROM " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC, " & m_userSelection.DataPrefix & "Indicator_Classifications_IUS ICIUS WHERE IC.IC_NID=ICIUS.IC_NId AND ICIUS.IUSNID=" & p_NID & " And IC.IC_Type = "

            Select Case p_ClassificationType
                Case ClassificationType.CF
                    strQuery = strQuery & "'CF'"
                Case ClassificationType.Convention
                    strQuery = strQuery & "'CN'"
                Case ClassificationType.Goal
                    strQuery = strQuery & "'GL'"
                Case ClassificationType.Institution
                    strQuery = strQuery & "'IT'"
                Case ClassificationType.Sector
                    strQuery = strQuery & "'SC'"
                Case ClassificationType.Source
                    strQuery = strQuery & "'SR'"
                Case ClassificationType.Theme
                    strQuery = strQuery & "'TH'"
            End Select
            strQuery = strQuery & " ORDER BY IC.IC_Parent_NId ASC"
            objDataview = m_ActiveConnection.ExtractDataView(strQuery)
        Else
            odtHeirarchy = New DataTable

            With odtHeirarchy
                ' IC_Nid is unique, so a node reached twice while walking up raises
                ' ConstraintException instead of looping without end.
                .Columns.Add("IC_Nid", GetType(System.Int32)).Unique = True
                .Columns.Add("IC_Parent_NId", GetType(System.Int32))
                .Columns.Add("IC_Name")
                .Columns.Add("IC_GId")
            End With
            While True
                strQuery = "SELECT DISTINCT IC_NId,IC_Parent_NID,IC_Name,IC_GId FROM " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " WHERE " _
                                & " IC_NID=" & p_NID

                Dim odr As Object = m_ActiveConnection.ExecuteReader(strQuery, CommandBehavior.Default)

                odr.Read()

                ' Example: starting from 15, whose parent is 4, and 4, whose parent is -1, the
                ' loop adds rows 15 and 4 and then stops.
                p_NID = odr.Item("IC_Parent_NId")

                odtHeirarchy.Rows.Add(odr.Item("IC_NId"), odr.Item("IC_Parent_NId"), odr.Item("IC_Name"), odr.Item("IC_GId"))
                odr.Close()

                If p_NID = -1 Then Exit While
            End While
            odtHeirarchy.AcceptChanges()
            objDataview = odtHeirarchy.Copy.DefaultView
            odtHeirarchy.Dispose()
        End If

        ' Ascending parent order puts a node whose parent is -1 first.
        objDataview.Sort = "IC_Parent_NID ASC"

        Classsification_GetHeirarchy = objDataview

    End Function

#End Region

    Public Function GetLanguageName(ByVal bSelLng As Boolean) As DataView
        If bSelLng = True Then
            ' Substring(1) drops the first character of DefaultLanguage, the same value appended
            ' to table names, to get the stored Language_Code. DefaultLanguage must therefore not
            ' be empty.
            Return m_ActiveConnection.ExtractDataView("Select Language_Name, Language_Code, Language_Default from " & m_userSelection.DataPrefix & "Language WHERE Language_Code='" & RemoveQuotes(m_userSelection.DefaultLanguage.Substring(1)) & "'")
        Else
            Return m_ActiveConnection.ExtractDataView("Select Language_Name, Language_Code, Language_Default from " & m_userSelection.DataPrefix & "Language")
        End If
    End Function

    ''' <summary>
    ''' For Area, builds a path name by joining isize + 1 copies of the Area table, each the parent
    ''' of the next, with isize = |1 - p_item_level|. Source and any other type return Nothing.
    ''' </summary>
    Public Function GetInformationPath(ByVal iInformationType As Integer, ByVal p_ItemID As Integer, Optional ByVal p_item_level As Integer = -2) As DataView
        'Tables/Views/SPs Used:
        'Indicator
        'Sector
        'Source
        'Unit
        'Subgroup
        'Geo_Area Or Area
        'Area_(level description)
        'based on the code and nid this function finds the longest possible heirarchy, with specific information present in last row of codes/Gid of an entity [starting from the data to the indicator or area]
        If iInformationType = InformationSheets.Source Then
            Return Nothing
        ElseIf iInformationType = InformationSheets.Area Then
            Dim sWHERE As String = ""
            'Area
            Dim sSQL As String, sFROM As String
            Dim indx, iArea, isize As Integer
            isize = Math.Abs(1 - p_item_level)
            sSQL = ""
            sFROM = ""
            ' Example: with the default -2, isize is 3, so aliases A0 to A3 are joined. A3 is the
            ' given area and A0 its ancestor three levels up, and AreaPathName reads "A0 - A1 - A2
            ' - A3" by name.
            For iArea = 0 To isize
                If iArea = 0 Then
                    sSQL = sSQL & "SELECT DISTINCT (A" & iArea & ".Area_Name"
                    sFROM = " FROM " & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A" & iArea
                Else
                    sSQL = sSQL & " + ' - ' + A" & iArea & ".Area_Name"
                    sFROM = sFROM & "," & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A" & iArea
                End If
            Next
            sSQL = sSQL & ") as AreaPathName "
            sWHERE = " WHERE A" & isize & ".Area_NId=" & p_ItemID

            For indx = 1 To isize
                ' Each alias must be the child of the one before it, so an area with fewer
                ' ancestors than isize yields no row.
                sWHERE = sWHERE & " AND A" & indx & ".Area_Parent_Nid=A" & (indx - 1) & ".Area_NId"
            Next

            Return ExtractDataView(sSQL & sFROM & sWHERE)
        End If
    End Function

    Public Function GetInformationLabel(ByVal iInformationType As Integer, ByVal p_ItemID As Integer, Optional ByVal bIndNID As Boolean = False) As DataView
        'Tables/Views/SPs Used:
        'Indicator
        'Sector
        'Source
        'Unit
        'Subgroup
        'Geo_Area Or Area
        'Area_(level description)
        Dim sSQL As String
        ' Returns the display label of one item: an indicator name, an area's name, id and level,
        ' or a source classification name.
        Select Case iInformationType
            Case InformationSheets.Indicator
                ' With ShowIUS and bIndNID false, the id is an IUSNId; setting bIndNID makes it
                ' read as an Indicator_NId.
                If (m_userSelection.ShowIUS = True) And (bIndNID = False) Then
                    sSQL = "SELECT I.Indicator_Name FROM " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I, " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS WHERE I.Indicator_NId=IUS.Indicator_NId AND IUS.IUSNId=" & p_ItemID
                Else
                    sSQL = "SELECT Indicator_Name FROM " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " WHERE Indicator_NId=" & p_ItemID
                End If
            Case InformationSheets.Area
                sSQL = "SELECT Area_Name, Area_Id, Area_Level FROM " & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " WHERE Area_NId=" & p_ItemID
            Case InformationSheets.Source
                sSQL = "Select IC_Name FROM " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " WHERE IC_NID=" & p_ItemID
        End Select

        Return ExtractDataView(sSQL)

    End Function

    Public Shared Function GetDataBases(ByVal iServerType As Integer, ByVal sDBName As String, ByVal sPWD As String, ByVal sDBSource As String, ByVal sUSRName As String, ByVal bDefault As Boolean) As DataView
        ' Opens its own DataBase from the given connection details rather than using the instance
        ' connection. It reads the list of available databases, or only the default one when
        ' bDefault is true, and disposes that connection before returning.
        Dim objDB As DI5.DataBase
        objDB = New DI5.DataBase(CType(iServerType, DI5.DBServerType), sDBName, sPWD, sDBSource, sUSRName)

        If bDefault = True Then
            Dim oDS As DataSet
            oDS = objDB.ExecuteDataset("SELECT AvlDB_Name,AvlDB_Prefix FROM Db_Available_Databases WHERE AvlDB_Default=true")
            ' The view is taken from the DataSet's table before the DataSet is disposed.
            GetDataBases = oDS.Tables(0).DefaultView
            oDS.Dispose()

        Else
            Dim oDS As DataSet
            oDS = objDB.ExecuteDataset("SELECT AvlDB_Name,AvlDB_Prefix FROM Db_Available_Databases")
            GetDataBases = oDS.Tables(0).DefaultView
            oDS.Dispose()
        End If

        objDB.Dispose()

    End Function

    Public Shared Function GetDatabaseName(ByVal p_UserSelection As UserSelections) As String
        Dim objDB As DI5.DataBase
        Dim sSQL As String
        objDB = New DI5.DataBase(p_UserSelection.ServerType, p_UserSelection.DbName, p_UserSelection.Password, p_UserSelection.DBSource, p_UserSelection.UserName)

        ' The database name is looked up by the part of DataPrefix before its first underscore, so
        ' a prefix such as "UT_" is looked up as "UT". Quotes in that part are doubled.
        sSQL = "SELECT AvlDB_Name FROM DB_Available_Databases WHERE AvlDB_Prefix='" & Replace(Split(p_UserSelection.DataPrefix, "_")(0), "'", "''") & "'"
        GetDatabaseName = objDB.ExecuteScalar(sSQL).ToString

        objDB.Dispose()
    End Function

End Class
