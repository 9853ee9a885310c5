Option Explicit On 

Imports System.Text

Imports DI5_DB

Partial Public Class QueryBase
    Implements IDisposable

#Region "Declarations..."
    ''' <summary>
    ''' Every query builder reads its table prefix, language suffix, filters and paging sizes from
    ''' this object, so it must be assigned through UserSelections before any query method or query
    ''' property is used.
    ''' </summary>
    Private m_userSelection As UserSelections
    ''' <summary>
    ''' Paging state is written only by Indicator_GetAvailable and Indicator_GetKeySearch and
    ''' reflects the last of those calls; read PagingRequired, Pages and Records right after the
    ''' call whose view they describe.
    ''' </summary>
    Private m_PagingRequired As Boolean
    ''' <summary>
    ''' Total row count of the last paged query, counted before any page is cut out, so it can
    ''' exceed the number of rows actually returned.
    ''' </summary>
    Private m_Records As Integer
    Private m_Pages As Integer

#End Region

#Region "Query Parts..."
    ''' <summary>
    ''' Builds, but does not run, a query for the distinct indicators that have data rows matching
    ''' the current selection. Language-specific tables are named DataPrefix &amp; base &amp;
    ''' DefaultLanguage, while Data, Indicator_Unit_Subgroup and TimePeriod take only the prefix.
    ''' The joins to IC, A and T keep only data rows whose source, area and time period exist in
    ''' those tables.
    ''' </summary>
    Private ReadOnly Property IndicatorQuery() As String
        Get
            Dim SQLString As String
            SQLString = "SELECT DISTINCT I.Indicator_NId, I.Indicator_Name, I.Indicator_Global,I.Indicator_GId "
            SQLString &= " FROM " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC," & m_userSelection.DataPrefix & "Data D," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A," & m_userSelection.DataPrefix & "TimePeriod T WHERE IUS.Indicator_NId = I.Indicator_NId AND D.IUSNID = IUS.IUSNId AND IC.IC_NId = D.Source_NId AND D.Timeperiod_Nid=T.TimePEriod_Nid AND D.Area_Nid=A.Area_Nid"

            ' Each filter is added only when its list is non-empty, so an empty list means no
            ' restriction on that dimension; Indicators, Areas and Time are read with .Length and
            ' so must not be Nothing.
            If m_userSelection.Indicators.Length > 0 Then
                ' ShowIUS decides what the Indicators list holds: indicator NIds when off, and IUS
                ' NIds when on, which are matched against D.IUSNID.
                If Not m_userSelection.ShowIUS Then
                    SQLString += " AND IUS.Indicator_Nid in (" & m_userSelection.Indicators & ") "
                Else
                    SQLString += " AND D.IUSNID in (" & m_userSelection.Indicators & ")"
                End If
            End If
            If m_userSelection.Areas.Length > 0 Then
                SQLString += " AND D.Area_NId in (" & m_userSelection.Areas & ")"
            End If
            If m_userSelection.Time.Length > 0 Then
                SQLString += " AND D.Timeperiod_NId in (" & m_userSelection.Time & ")"
            End If

            ' Needs both the flag and a non-empty list; VB string comparison treats Nothing as
            ' equal to "", so a Nothing list is skipped as well. This And evaluates both sides.
            If Me.m_userSelection.NotesFilter = True And Me.m_userSelection.Notes_DataNIds <> "" Then
                SQLString += " AND D.Data_NId IN (" & m_userSelection.Notes_DataNIds & ")"
            End If

            Return SQLString
        End Get
    End Property

    ''' <summary>
    ''' Same filters as IndicatorQuery, but returns subgroup values; the joins to S and U also drop
    ''' data whose IUS row has no matching subgroup or unit, even though no unit column is selected.
    ''' </summary>
    Private ReadOnly Property SubgroupQuery() As String
        Get
            Dim SQLString As String
            SQLString = "SELECT DISTINCT "
            ' Without the subgroup filter each row also carries its indicator, so DISTINCT gives
            ' one row per indicator and subgroup pair, with the ISG column built from both NIds;
            ' with the filter only subgroup columns are selected and DISTINCT collapses the result
            ' to one row per subgroup.
            If Not Me.m_userSelection.FilterBySubgroup Then
                SQLString += DataBase.GetConcatenatedValues("I.Indicator_NId,S.Subgroup_Val_NId", m_userSelection.ServerType) & " As ISG, I.Indicator_NId, S.Subgroup_Val_NId, I.Indicator_Name, I.indicator_Global, I.Indicator_Nid,"
            Else
                ' The trailing comma is needed because the shared column list appended next starts
                ' without one.
                SQLString += "S.Subgroup_Val_NId,"
            End If
            SQLString += "S.Subgroup_Val,S.Subgroup_Val_Global,S.Subgroup_Val_GId "
            SQLString += " FROM " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC," & m_userSelection.DataPrefix & "Data D," & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A," & m_userSelection.DataPrefix & "TimePeriod T WHERE S.Subgroup_Val_NId = IUS.Subgroup_Val_NId AND IUS.Unit_NId = U.Unit_NId And IUS.Indicator_NId = I.Indicator_NId AND D.IUSNID = IUS.IUSNId AND IC.IC_NId = D.Source_NId AND D.Timeperiod_Nid=T.TimePEriod_Nid AND D.Area_Nid=A.Area_Nid"
            If m_userSelection.Indicators.Length > 0 Then
                If Not m_userSelection.ShowIUS Then
                    SQLString += " AND IUS.Indicator_Nid in (" & m_userSelection.Indicators & ") "
                Else
                    SQLString += " AND D.IUSNID in (" & m_userSelection.Indicators & ")"
                End If
            End If
            If m_userSelection.Areas.Length > 0 Then
                SQLString += " AND D.Area_NId in (" & m_userSelection.Areas & ")"
            End If
            If m_userSelection.Time.Length > 0 Then
                SQLString += " AND D.Timeperiod_NId in (" & m_userSelection.Time & ")"
            End If
            If Me.m_userSelection.NotesFilter = True And Me.m_userSelection.Notes_DataNIds <> "" Then
                SQLString += " AND D.Data_NId IN (" & m_userSelection.Notes_DataNIds & ")"
            End If

            Return SQLString
        End Get
    End Property

    ''' <summary>
    ''' Same shape and filters as SubgroupQuery, but the optional indicator columns come with an IU
    ''' column built from the indicator and unit NIds, and the shared part lists unit columns.
    ''' </summary>
    Private ReadOnly Property UnitQuery() As String
        Get
            Dim SQLString As String
            SQLString = "SELECT DISTINCT "
            If Not Me.m_userSelection.FilterByUnit Then
                SQLString += DataBase.GetConcatenatedValues("I.Indicator_NId,U.Unit_NId", m_userSelection.ServerType) & " As IU, I.Indicator_NId, U.Unit_NId, I.Indicator_Name, I.indicator_Global, I.Indicator_Nid"
            Else
                ' Unlike the subgroup variant, neither branch ends in a comma, so the shared
                ' column list that follows begins with one.
                SQLString += "U.Unit_Nid"
            End If
            SQLString += ",U.Unit_Name, U.Unit_Global, U.Unit_GId"

            SQLString += " FROM " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC," & m_userSelection.DataPrefix & "Data D," & m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS," & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A," & m_userSelection.DataPrefix & "TimePeriod T WHERE S.Subgroup_Val_NId = IUS.Subgroup_Val_NId AND IUS.Unit_NId = U.Unit_NId And IUS.Indicator_NId = I.Indicator_NId AND D.IUSNID = IUS.IUSNId AND IC.IC_NId = D.Source_NId AND D.Timeperiod_Nid=T.TimePEriod_Nid AND D.Area_Nid=A.Area_Nid"
            If m_userSelection.Indicators.Length > 0 Then
                If Not m_userSelection.ShowIUS Then
                    SQLString += " AND IUS.Indicator_Nid in (" & m_userSelection.Indicators & ") "
                Else
                    SQLString += " AND D.IUSNID in (" & m_userSelection.Indicators & ")"
                End If
            End If
            If m_userSelection.Areas.Length > 0 Then
                SQLString += " AND D.Area_NId in (" & m_userSelection.Areas & ")"
            End If
            If m_userSelection.Time.Length > 0 Then
                SQLString += " AND D.Timeperiod_NId in (" & m_userSelection.Time & ")"
            End If
            If Me.m_userSelection.NotesFilter = True And Me.m_userSelection.Notes_DataNIds <> "" Then
                SQLString += " AND D.Data_NId IN (" & m_userSelection.Notes_DataNIds & ")"
            End If

            Return SQLString
        End Get
    End Property

#End Region

#Region "Properties..."

    ''' <summary>
    ''' True only when the last Indicator_GetAvailable or Indicator_GetKeySearch call returned a
    ''' paged view.
    ''' </summary>
    ReadOnly Property PagingRequired() As Boolean
        Get
            Return m_PagingRequired
        End Get
    End Property

    ''' <summary>
    ''' Page count of the last such call; it is 1 whenever paging was not applied.
    ''' </summary>
    ReadOnly Property Pages() As Integer
        Get
            Return m_Pages
        End Get
    End Property

    ReadOnly Property Records() As Integer
        Get
            Return m_Records
        End Get
    End Property

    Public Property UserSelections() As UserSelections
        Get
            Return m_userSelection
        End Get
        Set(ByVal Value As UserSelections)
            m_userSelection = Value
        End Set
    End Property

#End Region

#Region "Export Methods"

    ''' <summary>
    ''' Returns every area in the default language, sorted by name, without any selection filter.
    ''' </summary>
    Public Function EXP_Area() As DataView
        'Function to get the Area Default Language info required for Export 
        Dim SQLString As String


        SQLString = "SELECT DISTINCT A.Area_Id, A.Area_Name, A.Area_Level,A.Area_GId, "

        ' The correlated subquery replaces the parent's numeric key with the parent's Area_Id, so
        ' the column aliased Parent_NId holds an Area_Id; an area whose Area_Parent_NId matches no
        ' row gets NULL here.
        SQLString &= "(select Area_id from " & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " where area_nid = A.Area_Parent_NId) AS 'Parent_NId'"
        SQLString &= " FROM " & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " A "

        'Add Sort Order
        SQLString += " ORDER BY A.Area_Name"

        Return Me.ExtractDataView(SQLString)

    End Function

    ''' <summary>
    ''' Returns the INFO and NAME columns for one indicator when p_Indicator is True, and otherwise
    ''' for one classification by IC_NId, taken from the first matching row.
    ''' </summary>
    Public Function Global_GetInformation(ByVal p_Nid As Integer, ByVal p_Indicator As Boolean) As DataRowView
        Dim SQLString As String
        If p_Indicator Then
            ' In IUS mode p_Nid is an IUS NId, so the indicator is reached through
            ' Indicator_Unit_Subgroup; otherwise p_Nid is the indicator NId itself.
            If m_userSelection.ShowIUS Then
                SQLString = "SELECT I.Indicator_info as INFO,I.Indicator_Name as NAME FROM " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I, " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS WHERE I.Indicator_NId=IUS.Indicator_NId AND IUS.IUSNId=" & p_Nid
            Else
                SQLString = "SELECT Indicator_Info as INFO,Indicator_Name as NAME FROM " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " WHERE Indicator_NId=" & p_Nid
            End If
        Else
            ' The classification branch ignores ShowIUS and always treats p_Nid as an IC_NId.
            SQLString = "SELECT IC_Info as INFO,IC_Name as NAME FROM " & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " WHERE IC_NID=" & p_Nid
        End If

        Dim vwInfo As DataView
        vwInfo = ExtractDataView(SQLString)
        ' An empty result returns Nothing, so callers must check for Nothing before reading INFO
        ' or NAME.
        If vwInfo.Count = 0 Then Return Nothing
        Return vwInfo.Item(0)
    End Function
#End Region

#Region "IUS Queries..."
    ''' <summary>
    ''' Maps global IUS identifiers to IUSNIds by matching against a value computed from the
    ''' indicator, unit and subgroup GIds; the same expression is used in the SELECT and in the
    ''' WHERE, so each item of p_IUSGIds must be a quoted literal equal to the returned IUSGId value
    ''' for that row.
    ''' </summary>
    Public Function IUS_GetIUSNIdFromGIds(ByVal p_IUSGIds As String) As DataView
        Dim sbQuery As New StringBuilder
        ' The separator is spliced in as extra list items, so the quoted '{#}' literal sits
        ' between each pair of GId columns in the argument handed to GetConcatenatedValues.
        Dim sSeperator As String = ",'{#}',"


        sbQuery.Append("SELECT ")
        sbQuery.Append("IUS.IUSNId,")
        sbQuery.Append(DataBase.GetConcatenatedValues("I.Indicator_GId" & sSeperator & "U.Unit_GId" & sSeperator & "S.Subgroup_Val_GId", m_userSelection.ServerType))
        sbQuery.Append(" AS IUSGId ")

        sbQuery.Append(" FROM ")
        sbQuery.Append(m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS, ")
        sbQuery.Append(m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I, ")
        sbQuery.Append(m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U, ")
        sbQuery.Append(m_userSelection.DataPrefix & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S")

        sbQuery.Append(" WHERE ")
        sbQuery.Append("IUS.Indicator_Nid = I.Indicator_NId AND ")
        sbQuery.Append("IUS.Unit_Nid = U.Unit_NId AND ")
        sbQuery.Append("IUS.Subgroup_Val_Nid = S.Subgroup_Val_NId AND ")
        ' No DISTINCT is used, so each matching IUS row is returned once with its IUSNId and
        ' computed IUSGId.
        sbQuery.Append(DataBase.GetConcatenatedValues("I.Indicator_GId" & sSeperator & "U.Unit_GId" & sSeperator & "S.Subgroup_Val_GId", m_userSelection.ServerType) & " IN (" & p_IUSGIds & ")")

        Return ExtractDataView(sbQuery.ToString)
    End Function

#End Region

#Region "IUS & Indicator Queries..."
    ''' <summary>
    ''' p_IndicatorNId is a non-empty comma-separated list placed inside IN (...); one indicator can
    ''' return several IUSNIds, one per unit and subgroup combination.
    ''' </summary>
    Public Function GetIUSNIdFromIndicatorNId(ByVal p_IndicatorNId As String) As DataView
        Return ExtractDataView("SELECT IUSNId FROM " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup WHERE Indicator_NId IN (" & p_IndicatorNId & ")")
    End Function

    ''' <summary>
    ''' Reverse lookup; without DISTINCT an indicator appears once for every listed IUS that belongs
    ''' to it.
    ''' </summary>
    Public Function GetIndicatorNIdFromIUSNId(ByVal p_IUSNId As String) As DataView
        Return ExtractDataView("SELECT Indicator_NID FROM " & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup WHERE IUSNId IN (" & p_IUSNId & ")")

    End Function
#End Region

#Region "New UIS Queries made for Indicator Selection matrix"

    ''' <summary>
    ''' Lists indicators, with unit and subgroup columns when ShowIUS is on, that have at least one
    ''' data row, optionally narrowed by classification, area, time and name. FROM and WHERE are
    ''' built in two passes that must stay in step: every table added to FROM under a condition gets
    ''' its join condition under the same condition below, otherwise the alias is unknown or the
    ''' table is cross-joined.
    ''' </summary>
    Public Function Indicator_GetAutoSelect(ByVal p_NID As Integer, Optional ByVal p_UseTime As Boolean = True, Optional ByVal p_UseArea As Boolean = True, Optional ByVal sIndNameLike As String = "") As System.Data.DataView
        Dim SQLString As String

        SQLString = "SELECT distinct I.Indicator_NId,I.Indicator_Name,I.Indicator_Global"
        If m_userSelection.ShowIUS Then
            SQLString &= ",IUS.IUSNId,U.Unit_NId,U.Unit_Name,U.Unit_Global,S.Subgroup_Val_NId,S.Subgroup_Val, S.Subgroup_Val_GLobal "
        End If
        ' Data is always joined, so indicators without any data row never appear here.
        SQLString &= " FROM " & m_userSelection.DataPrefix & "Data D," & m_userSelection.DataPrefix & "Indicator_Unit_SubGroup IUS," & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I"
        If m_userSelection.ShowIUS Then
            SQLString &= "," & m_userSelection.DataPrefix _
                           & "Unit" & m_userSelection.DefaultLanguage & " U," & m_userSelection.DataPrefix _
                           & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S"
        End If
        ' A name filter takes precedence: when sIndNameLike is given, p_NID is ignored and the
        ' classification tables are left out entirely.
        If sIndNameLike.Length = 0 Then
            If p_NID > 0 Then
                SQLString &= "," & m_userSelection.DataPrefix _
                                & "Indicator_Classifications" & m_userSelection.DefaultLanguage _
                                & " IC, " & m_userSelection.DataPrefix & "Indicator_Classifications_IUS CIUS"
            End If
        End If

        ' Area and time filters apply only when the selection list is non-empty and the caller has
        ' not switched them off with p_UseArea or p_UseTime.
        If m_userSelection.Areas.Length > 0 Then
            If p_UseArea Then
                SQLString &= "," & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " AS A"
            End If
        End If

        If m_userSelection.Time.Length > 0 Then
            If p_UseTime Then
                SQLString &= "," & m_userSelection.DataPrefix & "TimePeriod AS T"
            End If
        End If

        SQLString &= " WHERE I.Indicator_NId=IUS.Indicator_Nid AND IUS.IUSNID=D.IUSNID "
        If sIndNameLike.Length > 0 Then
            ' Single quotes are doubled so the pattern stays one SQL literal, and the text is
            ' wrapped in % so it matches anywhere in the name, e.g. "water" matches "Access to
            ' water".
            SQLString &= " AND I.Indicator_Name like '%" & sIndNameLike.Replace("'", "''") & "%' "
        End If
        If m_userSelection.ShowIUS Then
            SQLString &= " AND U.Unit_Nid=IUS.Unit_Nid AND S.Subgroup_Val_Nid=IUS.Subgroup_Val_Nid "
        End If

        If sIndNameLike.Length = 0 Then
            If p_NID > 0 Then
                ' p_NID selects one classification; 0 or a negative value keeps every indicator
                ' with data, whatever its classification.
                SQLString &= " AND IUS.IUSNID=CIUS.IUSNid AND CIUS.IC_Nid=IC.IC_nid AND IC.IC_Nid=" & p_NID & " "
            End If
        End If

        If m_userSelection.Areas.Length > 0 Then
            If p_UseArea Then
                SQLString &= " AND A.Area_NId=D.Area_NId AND A.Area_NId in (" & m_userSelection.Areas & ") "
            End If
        End If

        If m_userSelection.Time.Length > 0 Then
            If p_UseTime Then
                SQLString &= " AND T.Timeperiod_NId=D.TimePeriod_NId AND T.TimePeriod_NId in (" & m_userSelection.Time & ") "
            End If
        End If

        SQLString += " ORDER BY I.Indicator_Name"


        Return ExtractDataView(SQLString)

    End Function

    ''' <summary>
    ''' Works like Indicator_GetAutoSelect, but instead of one classification NId it keeps
    ''' indicators in any classification of the given type; a non-empty name filter again drops the
    ''' classification tables and condition.
    ''' </summary>
    Public Function Indicator_GetAutoSelectAll(ByVal p_Classification As Integer, Optional ByVal p_UseTime As Boolean = True, Optional ByVal p_UseArea As Boolean = True, Optional ByVal sIndNameLike As String = "") As System.Data.DataView
        Dim SQLString As String

        SQLString = "SELECT distinct I.Indicator_NId,I.Indicator_Name,I.Indicator_Global"
        If m_userSelection.ShowIUS Then
            SQLString &= ",IUS.IUSNId,U.Unit_NId,U.Unit_Name,U.Unit_Global,S.Subgroup_Val_NId,S.Subgroup_Val, S.Subgroup_Val_GLobal "
        End If
        SQLString &= " FROM " & m_userSelection.DataPrefix & "Data D," & m_userSelection.DataPrefix & "Indicator_Unit_SubGroup IUS," & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I"
        If m_userSelection.ShowIUS Then
            SQLString &= "," & m_userSelection.DataPrefix _
                           & "Unit" & m_userSelection.DefaultLanguage & " U," & m_userSelection.DataPrefix _
                           & "Subgroup_Vals" & m_userSelection.DefaultLanguage & " S"
        End If
        If sIndNameLike.Length = 0 Then
            SQLString &= "," & m_userSelection.DataPrefix _
                         & "Indicator_Classifications" & m_userSelection.DefaultLanguage _
                         & " IC, " & m_userSelection.DataPrefix & "Indicator_Classifications_IUS CIUS"
        End If

        If m_userSelection.Areas.Length > 0 Then
            If p_UseArea Then
                SQLString &= "," & m_userSelection.DataPrefix & "Area" & m_userSelection.DefaultLanguage & " AS A"
            End If
        End If

        If m_userSelection.Time.Length > 0 Then
            If p_UseTime Then
                SQLString &= "," & m_userSelection.DataPrefix & "TimePeriod AS T"
            End If
        End If

        SQLString &= " WHERE I.Indicator_NId=IUS.Indicator_Nid AND IUS.IUSNID=D.IUSNID "
        If sIndNameLike.Length > 0 Then
            SQLString &= " AND I.Indicator_Name like '%" & sIndNameLike.Replace("'", "''") & "%' "
        End If
        If m_userSelection.ShowIUS Then
            SQLString &= " AND U.Unit_Nid=IUS.Unit_Nid AND S.Subgroup_Val_Nid=IUS.Subgroup_Val_Nid "
        End If
        If sIndNameLike.Length = 0 Then
            SQLString &= " AND IUS.IUSNID=CIUS.IUSNid AND CIUS.IC_Nid=IC.IC_nid AND IC.IC_Type='"
            ' Each ClassificationType member maps to the two-letter code stored in IC_Type; a
            ' value matching no case appends nothing between the quotes.
            Select Case p_Classification
                Case ClassificationType.Sector
                    SQLString &= "SC"
                Case ClassificationType.CF
                    SQLString &= "CF"
                Case ClassificationType.Convention
                    SQLString &= "CN"
                Case ClassificationType.Goal
                    SQLString &= "GL"
                Case ClassificationType.Institution
                    SQLString &= "IT"
                Case ClassificationType.Source
                    SQLString &= "SR"
                Case ClassificationType.Theme
                    SQLString &= "TH"

            End Select
            SQLString &= "' "

        End If


        If m_userSelection.Areas.Length > 0 Then
            If p_UseArea Then
                SQLString &= " AND A.Area_NId=D.Area_NId AND A.Area_NId in (" & m_userSelection.Areas & ") "
            End If
        End If

        If m_userSelection.Time.Length > 0 Then
            If p_UseTime Then
                SQLString &= " AND T.Timeperiod_NId=D.TimePeriod_NId AND T.TimePeriod_NId in (" & m_userSelection.Time & ") "
            End If
        End If

        SQLString += " ORDER BY I.Indicator_Name"


        Return ExtractDataView(SQLString)
    End Function
#End Region

    ''' <summary>
    ''' Reads the indicator table alone, with no data join, so indicators without data are included;
    ''' an empty p_NIDs returns all indicators and bGetGIDAlso adds the GId column.
    ''' </summary>
    Public Function Indicator_GetDistinct(Optional ByVal p_NIDs As String = "", Optional ByVal bGetGIDAlso As Boolean = False) As DataView
        Dim SqlString As String = "SELECT DISTINCT I.Indicator_NId, I.Indicator_Name, I.Indicator_Global "
        If bGetGIDAlso Then
            SqlString &= ", I.Indicator_GId"
        End If
        SqlString &= " FROM " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I "

        If p_NIDs.Length > 0 Then
            SqlString &= " WHERE I.Indicator_NId in (" & p_NIDs & ")"
        End If


        SqlString += " ORDER BY I.Indicator_Name"

        Return ExtractDataView(SqlString)

    End Function

    ''' <summary>
    ''' Lists indicators, or indicator, unit and subgroup rows when ShowIUS is on, linked to
    ''' classifications of the given type, optionally to one classification, and then applies
    ''' paging. Unlike the auto-select queries it does not join Data, so indicators without data
    ''' rows are included.
    ''' </summary>
    Public Function Indicator_GetAvailable(ByVal p_NID As Integer, ByVal p_SupressPaging As Boolean, ByVal p_Classification As Integer) As DataView
        'Function to retreive indicators if no IUS are set

        Dim vwIndicators As DataView
        Dim SQLString As String


        If m_userSelection.ShowIUS Then
            SQLString = "SELECT DISTINCT I.Indicator_NId, I.Indicator_Name, I.Indicator_Global, IUS.IUSNId, U.Unit_NId, U.Unit_Name, U.Unit_Global, S.Subgroup_Val_NId, S.Subgroup_Val,S.Subgroup_Val_Global FROM " & m_userSelection.DataPrefix & "Subgroup_vals" & m_userSelection.DefaultLanguage & " S," & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS, " & m_userSelection.DataPrefix & "Indicator_Classifications_IUS CIUS," & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC WHERE I.Indicator_NId = IUS.Indicator_NId And IUS.IUSNId = CIUS.IUSNID AND  CIUS.IC_NId = IC.IC_NId AND IUS.Unit_NID=U.UNit_NId AND IUS.Subgroup_Val_Nid=S.Subgroup_Val_Nid"
        Else
            SQLString = "SELECT DISTINCT I.Indicator_NId,I.Indicator_Name,I.Indicator_Global FROM " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS, " & m_userSelection.DataPrefix & "Indicator_Classifications_IUS CIUS," & m_userSelection.DataPrefix & "Indicator_Classifications" & m_userSelection.DefaultLanguage & " IC WHERE I.Indicator_NId = IUS.Indicator_NId And IUS.IUSNId = CIUS.IUSNID AND  CIUS.IC_NId = IC.IC_NId"
        End If
        ' Both branches end with a join condition, so the type filter is appended with AND.
        SQLString &= " AND IC.IC_TYPE='"
        Select Case p_Classification
            Case ClassificationType.Sector
                SQLString &= "SC"

            Case ClassificationType.CF
                SQLString &= "CF"
            Case ClassificationType.Convention
                SQLString &= "CN"

            Case ClassificationType.Goal
                SQLString &= "GL"
            Case ClassificationType.Institution
                SQLString &= "IT"

            Case ClassificationType.Source
                SQLString &= "SR"

            Case ClassificationType.Theme
                SQLString &= "TH"

        End Select
        SQLString &= "' "

        ' 0 or a negative value keeps all classifications of the requested type.
        If p_NID > 0 Then
            SQLString += " AND IC.IC_NId =" & p_NID
        End If

        ' In IUS mode the extra sort keys keep the units and subgroups of one indicator together
        ' in a fixed order.
        If m_userSelection.ShowIUS Then
            SQLString += " ORDER BY I.Indicator_Name,U.Unit_Name,S.Subgroup_Val "
        Else
            SQLString += " ORDER BY I.Indicator_Name"
        End If

        vwIndicators = ExtractDataView(SQLString)

        ' Counted before paging, so Records reports the full total even when only one page is
        ' returned.
        m_Records = vwIndicators.Count

        If Not p_SupressPaging Then
            ' Paging starts only when the rows exceed PageAfter, but pages are sized by PageSize:
            ' with PageAfter 50 and PageSize 20, 50 rows come back whole with Pages 1, while 51
            ' rows give Ceiling(51 / 20) = Ceiling(2.55) = 3 pages.
            If vwIndicators.Count > m_userSelection.PageAfter Then
                m_PagingRequired = True
                ' The / operator on two Integers yields a Double in VB, so Ceiling rounds a
                ' partial last page up to a whole page.
                m_Pages = Math.Ceiling(vwIndicators.Count / m_userSelection.PageSize)
                ' The full view is handed to PagedData, and its result, not the full view, goes
                ' back to the caller.
                Return PagedData(vwIndicators)
            End If
        End If

        ' Reached when paging is suppressed or not needed; the flags are reset so values from an
        ' earlier paged call do not linger.
        m_PagingRequired = False
        m_Pages = 1
        Return vwIndicators
    End Function

    ''' <summary>
    ''' Searches indicators by keyword; in IUS mode a row matches when the keyword occurs in the
    ''' indicator, unit or subgroup name. Paging and the Records, Pages and PagingRequired state
    ''' follow the same rules as Indicator_GetAvailable.
    ''' </summary>
    Public Function Indicator_GetKeySearch(ByVal p_Keyword As String, Optional ByVal p_SupressPaging As Boolean = False) As DataView
        Dim vwIndicators As DataView
        Dim SQLString As String

        ' The keyword passes through both helpers before it is placed between % wildcards in every
        ' LIKE pattern below.
        p_Keyword = RemoveQuotes(p_Keyword)
        p_Keyword = RemoveWildcardChar(p_Keyword)

        If m_userSelection.ShowIUS Then
            ' The parenthesis opened before the indicator LIKE is closed after the unit and
            ' subgroup LIKEs are appended; it keeps those OR terms inside one group, so the AND
            ' join conditions still apply to every match instead of only to the first LIKE.
            SQLString = "SELECT DISTINCT I.Indicator_NId, I.Indicator_Name,I.Indicator_Global,IUS.IUSNId,U.Unit_NId, U.Unit_Name,U.Unit_Global,S.Subgroup_Val_NId,S.Subgroup_Val,S.Subgroup_Val_Global FROM " & m_userSelection.DataPrefix & "Subgroup_vals" & m_userSelection.DefaultLanguage & " S," & m_userSelection.DataPrefix & "Unit" & m_userSelection.DefaultLanguage & " U," & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup IUS WHERE I.Indicator_NId = IUS.Indicator_NId AND IUS.Unit_NID=U.UNit_NId AND IUS.Subgroup_Val_Nid=S.Subgroup_Val_Nid AND  (I.Indicator_Name like '%" & p_Keyword & "%' "
        Else
            SQLString = "SELECT DISTINCT I.Indicator_NId, I.Indicator_Name,I.Indicator_Global  FROM " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " I  WHERE I.Indicator_Name like '%" & p_Keyword & "%'"
        End If

        If m_userSelection.ShowIUS Then
            ' Closes the group opened in the IUS SELECT, then sorts by indicator name.
            SQLString += " OR U.Unit_Name like '%" & p_Keyword & "%' " & " OR S.Subgroup_Val like '%" & p_Keyword & "%') " & " ORDER BY I.Indicator_Name"
        Else
            SQLString &= " ORDER BY I.Indicator_Name"
        End If

        vwIndicators = ExtractDataView(SQLString)

        m_Records = vwIndicators.Count

        If Not p_SupressPaging Then
            If vwIndicators.Count > m_userSelection.PageAfter Then
                m_PagingRequired = True
                m_Pages = Math.Ceiling(vwIndicators.Count / m_userSelection.PageSize)
                Return PagedData(vwIndicators)
            End If
        End If

        m_PagingRequired = False
        m_Pages = 1
        Return vwIndicators

    End Function

End Class
