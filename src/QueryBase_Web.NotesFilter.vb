'**********************************************************************************************************************************
' ** Partial Class QueryBase_Web
'**********************************************************************************************************************************

' ** Purpose: Contains logic relating to Query Building
' **
' **
Partial Public Class QueryBase_Web
    Implements IDisposable

#Region "Help Methods"

    '' This methods returns filtered DataView based on Either classification type, profile or both combined.
    ''  Boolean with comments false implies the query for all data for tables, sorting, ranking and filtering.
    Public Function Data_Notes_Filter(Optional ByVal p_WithComments As Boolean = False, Optional ByVal p_ClassificationType As Integer = -1, Optional ByVal p_Profile As Integer = -1, Optional ByVal p_DataView As Boolean = True) As DataView

        ' Builds the set of data values that carry approved notes, optionally narrowed by a note
        ' classification, a note profile or both, and returns the matching rows as a DataView. The
        ' method works in two passes. With p_DataView False it queries the notes tables and
        ' collects the matching Data_NIds, plus the distinct indicator (or IUS), time period and
        ' area NIds behind them. It writes those into m_userSelection, saves it, and calls itself
        ' with p_DataView left at its default of True. That second pass runs Data_GetDataView_Web
        ' and returns Data_NId/Notes_NId pairs limited to m_DFIDDataNids.
        Dim qry1 As String = ""
        Dim strDataChnageFilter As String = ""
        Dim dtview As DataView
        Dim aryStrDFIDDataNids() As String
        Dim aryStrAreaNIDs() As String
        Dim aryStrTimeNIDs() As String
        Dim aryStrIUSNIDs() As String
        Dim aryStrQueryNoteNIDs() As String
        Dim aryStrQueryDataNIDs() As String
        Dim aryStrQueryTimeNIDs() As String
        Dim aryStrQueryAreaNIDs() As String

        Dim strActive As String = "yes"

        Dim Rcr_Count As Integer = 0

        ' Second pass (and the default for direct callers). It only reads notes; it does not touch
        ' m_userSelection. It returns pairs of Data_Nid and Notes_Nid for approved notes
        ' (Notes_Approved <> 0).
        If p_DataView Then
            Me.Data_GetDataView_Web(False, True)

            ' A value above -1 turns a filter on, so four query shapes are possible. For example,
            ' p_ClassificationType = 3 with p_Profile = -1 takes the second branch, which joins
            ' only the classification table and adds "NC.Classification_NId=3".
            If (p_ClassificationType > -1 AndAlso p_Profile > -1) Then
                qry1 = "SELECT DISTINCT ND.Data_Nid, N.Notes_NId FROM " & m_userSelection.DataPrefix & "Notes_Data AS ND," & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage & " AS N," & m_userSelection.DataPrefix & "Notes_Profile AS NP," & m_userSelection.DataPrefix & "Notes_Classification" & m_userSelection.DefaultLanguage & " AS NC WHERE ND.Notes_Nid=N.Notes_Nid AND NP.Profile_NId = N.Profile_NId AND NC.Classification_NId = N.Classification_NId AND N.Notes_Approved <> 0 AND NP.Profile_NId=" & p_Profile.ToString() & " AND NC.Classification_NId=" & p_ClassificationType
            ElseIf (p_ClassificationType > -1) Then
                qry1 = "SELECT DISTINCT ND.Data_Nid, N.Notes_NId FROM " & m_userSelection.DataPrefix & "Notes_Data AS ND," & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage & " AS N," & m_userSelection.DataPrefix & "Notes_Classification" & m_userSelection.DefaultLanguage & " AS NC  WHERE ND.Notes_Nid=N.Notes_Nid AND NC.Classification_NId = N.Classification_NId AND N.Notes_Approved <> 0 AND NC.Classification_NId=" & p_ClassificationType
            ElseIf (p_Profile > -1) Then
                qry1 = "SELECT DISTINCT ND.Data_Nid, N.Notes_NId FROM " & m_userSelection.DataPrefix & "Notes_Data AS ND," & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage & " AS N," & m_userSelection.DataPrefix & "Notes_Profile AS NP WHERE ND.Notes_Nid=N.Notes_Nid AND NP.Profile_NId = N.Profile_NId AND N.Notes_Approved <> 0 AND NP.Profile_NId=" & p_Profile.ToString()
            Else
                qry1 = "SELECT DISTINCT ND.Data_Nid,N.Notes_NId FROM " & m_userSelection.DataPrefix & "Notes_Data AS ND," & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage & " AS N WHERE ND.Notes_Nid=N.Notes_Nid AND N.Notes_Approved <> 0"
            End If

            ' Every shape gets this restriction, so only data values listed in m_DFIDDataNids are
            ' returned. The list is read after Data_GetDataView_Web(False, True) has run above,
            ' and its text is inserted into the IN clause as it stands.
            qry1 = qry1 & " AND ND.Data_NId IN (" & Me.m_DFIDDataNids & ")"

            Try
                ' An exception from ExtractDataView is caught and not reported. In that case
                ' dtview is never assigned, and the final Return hands back Nothing.
                dtview = Me.m_ActiveConnection.ExtractDataView(qry1)
            Catch ex As Exception
            End Try
        Else
            Dim objReaderC As Object
            Dim objReader As Object
            Dim ex As Exception
            Dim qryC As String = ""
            Dim ex1 As Exception

            ' With comments, the data-value and dimension queries are also limited to the user's
            ' current indicators, areas and time periods. Without comments, the selection is
            ' rebuilt from every approved note that matches the classification and profile.
            If (p_WithComments) Then
                strDataChnageFilter = ""
                ' Two queries are built in step for each filter combination. strDataChnageFilter
                ' lists the matching Data_Nids. qryC lists the distinct IUS, time period and area
                ' combinations of those same data rows.
                If (p_ClassificationType > -1 AndAlso p_Profile > -1) Then
                    strDataChnageFilter = "SELECT DISTINCT ND.Data_Nid FROM " & m_userSelection.DataPrefix & "Notes_Data AS ND," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup AS IUS," & m_userSelection.DataPrefix & "DATA AS D," & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage & " AS N," & m_userSelection.DataPrefix & "Notes_Profile AS NP," & m_userSelection.DataPrefix & "Notes_Classification" & m_userSelection.DefaultLanguage & " AS NC WHERE ND.Notes_Nid=N.Notes_Nid AND ND.Data_Nid=D.Data_Nid AND NP.Profile_NId = N.Profile_NId AND NC.Classification_NId = N.Classification_NId AND N.Notes_Approved <> 0 AND NP.Profile_NId=" & p_Profile.ToString() & " AND NC.Classification_NId=" & p_ClassificationType
                    ' Select distinct Iusnids
                    qryC = "SELECT DISTINCT D.IUSNId, D.Timeperiod_Nid, D.Area_Nid FROM " & m_userSelection.DataPrefix & "DATA AS D," & m_userSelection.DataPrefix & "Notes_Data AS ND," & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage & " AS N," & m_userSelection.DataPrefix & "Notes_Profile AS NP," & m_userSelection.DataPrefix & "Notes_Classification" & m_userSelection.DefaultLanguage & " AS NC," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup AS IUS WHERE ND.Data_Nid=D.Data_Nid AND ND.Notes_Nid=N.Notes_Nid AND NP.Profile_NId = N.Profile_NId AND NC.Classification_NId = N.Classification_NId AND N.Notes_Approved <> 0 AND NP.Profile_NId=" & p_Profile.ToString() & " AND NC.Classification_NId=" & p_ClassificationType
                ElseIf (p_ClassificationType > -1) Then
                    strDataChnageFilter = "SELECT DISTINCT ND.Data_Nid FROM " & m_userSelection.DataPrefix & "Notes_Data AS ND," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup AS IUS," & m_userSelection.DataPrefix & "DATA AS D," & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage & " AS N," & m_userSelection.DataPrefix & "Notes_Classification" & m_userSelection.DefaultLanguage & " AS NC WHERE ND.Notes_Nid=N.Notes_Nid AND ND.Data_Nid=D.Data_Nid AND NC.Classification_NId = N.Classification_NId AND N.Notes_Approved <> 0 AND NC.Classification_NId=" & p_ClassificationType
                    qryC = "SELECT DISTINCT D.IUSNId, D.Timeperiod_Nid, D.Area_Nid FROM " & m_userSelection.DataPrefix & "DATA AS D," & m_userSelection.DataPrefix & "Notes_Data AS ND," & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage & " AS N," & m_userSelection.DataPrefix & "Notes_Classification" & m_userSelection.DefaultLanguage & " AS NC," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup AS IUS WHERE ND.Data_Nid=D.Data_Nid AND N.Notes_Approved <> 0 AND ND.Notes_Nid=N.Notes_Nid AND NC.Classification_NId = N.Classification_NId AND NC.Classification_NId=" & p_ClassificationType
                ElseIf (p_Profile > -1) Then
                    strDataChnageFilter = "SELECT DISTINCT ND.Data_Nid FROM " & m_userSelection.DataPrefix & "Notes_Data AS ND," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup AS IUS," & m_userSelection.DataPrefix & "DATA AS D," & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage & " AS N," & m_userSelection.DataPrefix & "Notes_Profile AS NP WHERE ND.Notes_Nid=N.Notes_Nid AND ND.Data_Nid=D.Data_Nid AND N.Notes_Approved <> 0 AND NP.Profile_NId = N.Profile_NId AND NP.Profile_NId=" & p_Profile.ToString()
                    qryC = "SELECT DISTINCT D.IUSNId, D.Timeperiod_Nid, D.Area_Nid FROM " & m_userSelection.DataPrefix & "DATA AS D," & m_userSelection.DataPrefix & "Notes_Data AS ND," & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage & " AS N," & m_userSelection.DataPrefix & "Notes_Profile AS NP," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup AS IUS WHERE ND.Data_Nid=D.Data_Nid AND ND.Notes_Nid=N.Notes_Nid AND N.Notes_Approved <> 0 AND NP.Profile_NId = N.Profile_NId AND NP.Profile_NId=" & p_Profile.ToString()
                Else
                    strDataChnageFilter = "SELECT DISTINCT ND.Data_Nid FROM " & m_userSelection.DataPrefix & "Notes_Data AS ND," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup AS IUS," & m_userSelection.DataPrefix & "DATA AS D," & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage & " AS N WHERE ND.Notes_Nid=N.Notes_Nid AND D.Data_Nid=ND.Data_Nid AND N.Notes_Approved <> 0"
                    qryC = "SELECT DISTINCT D.IUSNId, D.Timeperiod_Nid, D.Area_Nid FROM " & m_userSelection.DataPrefix & "DATA AS D," & m_userSelection.DataPrefix & "Notes_Data AS ND," & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage & " AS N," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup AS IUS  WHERE ND.Data_Nid=D.Data_Nid AND ND.Notes_Nid=N.Notes_Nid AND N.Notes_Approved <> 0"
                End If
                ' The saved selection lists are cleaned by ToNIdList before they enter SQL, so
                ' only numeric entries reach the IN clauses. For example, "4, 7,abc" becomes
                ' "4,7".
                Dim strSelIndicators As String = ToNIdList(Me.m_userSelection.Indicators)
                Dim strSelAreas As String = ToNIdList(Me.m_userSelection.Areas)
                Dim strSelTime As String = ToNIdList(Me.m_userSelection.Time)

                ' When ShowIUS is False, Indicators holds indicator NIds and must be matched
                ' through the IUS table. When it is True, the list already holds IUS NIds and is
                ' compared with D.IUSNID directly.
                If (m_userSelection.Indicators.Length > 0) Then
                    If Not m_userSelection.ShowIUS Then
                        strDataChnageFilter &= " AND IUS.IUSNId=D.IUSNId AND IUS.Indicator_Nid in (" & strSelIndicators & ") "
                    Else

                        strDataChnageFilter &= " AND D.IUSNID in (" & strSelIndicators & ")"
                    End If
                End If
                ' An empty area or time list adds no condition, so every area or period is allowed
                ' for that dimension.
                If (m_userSelection.Areas.Length > 0) Then
                    strDataChnageFilter = strDataChnageFilter & " AND D.Area_NId in (" & strSelAreas & ")"
                End If
                If (m_userSelection.Time.Length > 0) Then
                    strDataChnageFilter = strDataChnageFilter & " AND D.Timeperiod_NId in (" & strSelTime & ")"
                End If

                ' qryC gets exactly the same selection conditions as strDataChnageFilter, so the
                ' dimension lists gathered below describe the same data rows as the Data_Nid list.
                If (m_userSelection.Indicators.Length > 0) Then
                    If Not m_userSelection.ShowIUS Then
                        qryC &= " AND IUS.IUSNId=D.IUSNId AND IUS.Indicator_Nid in (" & strSelIndicators & ") "
                    Else

                        qryC &= " AND D.IUSNID in (" & strSelIndicators & ")"
                    End If
                End If
                If (m_userSelection.Areas.Length > 0) Then
                    qryC = qryC & " AND D.Area_NId in (" & strSelAreas & ")"
                End If
                If (m_userSelection.Time.Length > 0) Then
                    qryC = qryC & " AND D.Timeperiod_NId in (" & strSelTime & ")"
                End If


                ' m_DFIDDataNids is cleared before the selection is rebuilt. The recursive call at
                ' the end reaches the IN clause at the top only after Data_GetDataView_Web has run
                ' again.
                Me.m_DFIDDataNids = ""

                Try
                    ' The reader is used through late binding (Object), so read, item and close
                    ' are resolved at run time against whatever ExecuteReader returns.
                    objReaderC = Me.m_ActiveConnection.ExecuteReader(strDataChnageFilter, CommandBehavior.Default)

                    ' The array grows by one slot per row: ReDim Preserve to the current Length
                    ' adds one element, which is then filled at index Length - 1. Every returned
                    ' Data_NId is kept in reader order.
                    While objReaderC.read()
                        If (IsNothing(aryStrQueryDataNIDs)) Then
                            ReDim aryStrQueryDataNIDs(0)
                        Else
                            ReDim Preserve aryStrQueryDataNIDs(aryStrQueryDataNIDs.Length)
                        End If
                        aryStrQueryDataNIDs(aryStrQueryDataNIDs.Length - 1) = objReaderC.item("Data_NId").ToString()
                    End While
                    objReaderC.close()
                    objReaderC = Nothing

                    ' No matching data values ends the method early. TotalRecords is set to 0 and
                    ' Nothing is returned, m_userSelection is left unchanged apart from
                    ' m_DFIDDataNids being cleared, and no recursive call is made.
                    If (IsNothing(aryStrQueryDataNIDs)) Then
                        TotalRecords = 0
                        dtview = Nothing
                        Return dtview
                    End If

                    ' qryC rows are combinations, so the same IUS, period or area repeats across
                    ' rows. Each column is de-duplicated separately below.
                    objReaderC = Me.m_ActiveConnection.ExecuteReader(qryC, CommandBehavior.Default)

                    While objReaderC.read()
                        If (IsNothing(aryStrQueryNoteNIDs)) Then
                            ReDim aryStrQueryNoteNIDs(0)

                        Else
                            ' The array is grown only when the value is not already present, and
                            ' the value is stored in the new last slot. For example, rows (IUS 5,
                            ' time 1) then (5, 2) give IUS {5}, because the second "5" is found
                            ' and nothing grows. Time becomes {1, 2}, because "2" is missing, so
                            ' the array grows to two slots and "2" goes into index 1.
                            If (Array.IndexOf(aryStrQueryNoteNIDs, objReaderC.item("IUSNID").ToString()) = -1) Then
                                ReDim Preserve aryStrQueryNoteNIDs(aryStrQueryNoteNIDs.Length)

                            End If
                        End If
                        If (Array.IndexOf(aryStrQueryNoteNIDs, objReaderC.item("IUSNID").ToString()) = -1) Then
                            aryStrQueryNoteNIDs(aryStrQueryNoteNIDs.Length - 1) = objReaderC.item("IUSNID").ToString()
                        End If

                        ' Time and area follow the same pattern. On the first row, ReDim(0)
                        ' creates one empty slot, and the IndexOf check that follows finds the
                        ' value missing and fills it.
                        If (IsNothing(aryStrQueryTimeNIDs)) Then
                            ReDim aryStrQueryTimeNIDs(0)

                        Else
                            If (Array.IndexOf(aryStrQueryTimeNIDs, objReaderC.item("timeperiod_Nid").ToString()) = -1) Then
                                ReDim Preserve aryStrQueryTimeNIDs(aryStrQueryTimeNIDs.Length)

                            End If
                        End If
                        If (Array.IndexOf(aryStrQueryTimeNIDs, objReaderC.item("timeperiod_Nid").ToString()) = -1) Then
                            aryStrQueryTimeNIDs(aryStrQueryTimeNIDs.Length - 1) = objReaderC.item("timeperiod_Nid").ToString()
                        End If

                        If (IsNothing(aryStrQueryAreaNIDs)) Then
                            ReDim aryStrQueryAreaNIDs(0)

                        Else
                            If (Array.IndexOf(aryStrQueryAreaNIDs, objReaderC.item("area_Nid").ToString()) = -1) Then
                                ReDim Preserve aryStrQueryAreaNIDs(aryStrQueryAreaNIDs.Length)

                            End If
                        End If
                        If (Array.IndexOf(aryStrQueryAreaNIDs, objReaderC.item("area_Nid").ToString()) = -1) Then
                            aryStrQueryAreaNIDs(aryStrQueryAreaNIDs.Length - 1) = objReaderC.item("area_Nid").ToString()
                        End If
                    End While
                    objReaderC.close()
                    objReaderC = Nothing
                Catch ex1
                    ' Errors from either reader are rethrown unchanged, so a failed query reaches
                    ' the caller rather than producing a partial selection.
                    Throw
                End Try

                ' When indicators are shown rather than IUS, the collected IUS NIds are converted
                ' to their indicator NIds. This keeps Indicators in the form that the
                ' ShowIUS-False filter above expects on the next call.
                If Not (m_userSelection.ShowIUS) Then
                    qryC = "SELECT DISTINCT I.Indicator_Nid FROM " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " AS I," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup AS IUS WHERE I.Indicator_Nid=IUS.Indicator_Nid AND IUS.IUSNID IN (" & String.Join(",", aryStrQueryNoteNIDs) & ")"
                    ' The array is reset so the loop below refills it from scratch with indicator
                    ' NIds instead of appending them to the IUS NIds.
                    aryStrQueryNoteNIDs = Nothing


                    objReader = Me.m_ActiveConnection.ExecuteReader(qryC, CommandBehavior.Default)

                    While objReader.read()
                        If (IsNothing(aryStrQueryNoteNIDs)) Then
                            ReDim aryStrQueryNoteNIDs(0)

                        Else
                            ReDim Preserve aryStrQueryNoteNIDs(aryStrQueryNoteNIDs.Length)

                        End If

                        aryStrQueryNoteNIDs(aryStrQueryNoteNIDs.Length - 1) = objReader.item("Indicator_Nid").ToString()
                    End While

                    objReader.close()
                    objReader = Nothing
                End If

                ' '' Load SelecitonList
                Me.m_userSelection.Indicators = String.Join(",", aryStrQueryNoteNIDs)
                ' Time and Areas are replaced by the distinct period and area NIds found behind
                ' the noted data values, comma-joined in first-seen order. Indicators, set just
                ' before this, receives the IUS or indicator list in the same way.
                Me.m_userSelection.Time = String.Join(",", aryStrQueryTimeNIDs)
                Me.m_userSelection.Areas = String.Join(",", aryStrQueryAreaNIDs)

                ' Filters restricts later data queries to exactly the noted data values. Save is
                ' called only after all four selection fields have been set.
                Me.m_userSelection.Filters = "Data_Nid IN (" & String.Join(",", aryStrQueryDataNIDs) & ")"
                Me.m_userSelection.Save()


                ' The recursive call passes the same filters but omits p_DataView, which defaults
                ' to True. It therefore takes the first branch, builds the view from the saved
                ' selection, and does not recurse again.
                Return Me.Data_Notes_Filter(p_WithComments, p_ClassificationType, p_Profile)

            Else

                ' The rest mirrors the with-comments branch without any selection conditions. qry1
                ' here has no DISTINCT, so a data value linked to several approved notes is listed
                ' once per note.
                qry1 = ""
                If (p_ClassificationType > -1 AndAlso p_Profile > -1) Then
                    qry1 = "SELECT ND.Data_Nid FROM " & m_userSelection.DataPrefix & "Notes_Data AS ND," & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage & " AS N," & m_userSelection.DataPrefix & "Notes_Profile AS NP," & m_userSelection.DataPrefix & "Notes_Classification" & m_userSelection.DefaultLanguage & " AS NC WHERE ND.Notes_Nid=N.Notes_Nid AND NP.Profile_NId = N.Profile_NId AND NC.Classification_NId = N.Classification_NId AND N.Notes_Approved <> 0 AND NP.Profile_NId=" & p_Profile.ToString() & " AND NC.Classification_NId=" & p_ClassificationType
                    ' Select distinct Iusnids
                    qryC = "SELECT DISTINCT D.IUSNId, D.Timeperiod_Nid, D.Area_Nid FROM " & m_userSelection.DataPrefix & "DATA AS D," & m_userSelection.DataPrefix & "Notes_Data AS ND," & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage & " AS N," & m_userSelection.DataPrefix & "Notes_Profile AS NP," & m_userSelection.DataPrefix & "Notes_Classification" & m_userSelection.DefaultLanguage & " AS NC WHERE ND.Data_Nid=D.Data_Nid AND ND.Notes_Nid=N.Notes_Nid AND NP.Profile_NId = N.Profile_NId AND NC.Classification_NId = N.Classification_NId AND N.Notes_Approved <> 0 AND NP.Profile_NId=" & p_Profile.ToString() & " AND NC.Classification_NId=" & p_ClassificationType
                ElseIf (p_ClassificationType > -1) Then
                    qry1 = "SELECT ND.Data_Nid FROM " & m_userSelection.DataPrefix & "Notes_Data AS ND," & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage & " AS N," & m_userSelection.DataPrefix & "Notes_Classification" & m_userSelection.DefaultLanguage & " AS NC WHERE ND.Notes_Nid=N.Notes_Nid AND NC.Classification_NId = N.Classification_NId AND N.Notes_Approved <> 0 AND NC.Classification_NId=" & p_ClassificationType
                    qryC = "SELECT DISTINCT D.IUSNId, D.Timeperiod_Nid, D.Area_Nid FROM " & m_userSelection.DataPrefix & "DATA AS D," & m_userSelection.DataPrefix & "Notes_Data AS ND," & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage & " AS N," & m_userSelection.DataPrefix & "Notes_Classification" & m_userSelection.DefaultLanguage & " AS NC WHERE ND.Data_Nid=D.Data_Nid AND ND.Notes_Nid=N.Notes_Nid AND NC.Classification_NId = N.Classification_NId AND N.Notes_Approved <> 0 AND NC.Classification_NId=" & p_ClassificationType
                ElseIf (p_Profile > -1) Then
                    qry1 = "SELECT ND.Data_Nid FROM " & m_userSelection.DataPrefix & "Notes_Data AS ND," & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage & " AS N," & m_userSelection.DataPrefix & "Notes_Profile AS NP WHERE ND.Notes_Nid=N.Notes_Nid AND N.Notes_Approved <> 0 AND NP.Profile_NId = N.Profile_NId AND NP.Profile_NId=" & p_Profile.ToString()
                    qryC = "SELECT DISTINCT D.IUSNId, D.Timeperiod_Nid, D.Area_Nid FROM " & m_userSelection.DataPrefix & "DATA AS D," & m_userSelection.DataPrefix & "Notes_Data AS ND," & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage & " AS N," & m_userSelection.DataPrefix & "Notes_Profile AS NP WHERE ND.Data_Nid=D.Data_Nid AND ND.Notes_Nid=N.Notes_Nid AND N.Notes_Approved <> 0 AND NP.Profile_NId = N.Profile_NId AND NP.Profile_NId=" & p_Profile.ToString()
                Else
                    qry1 = "SELECT ND.Data_Nid FROM " & m_userSelection.DataPrefix & "Notes_Data AS ND," & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage & " AS N WHERE ND.Notes_Nid=N.Notes_Nid AND N.Notes_Approved <> 0"
                    qryC = "SELECT DISTINCT D.IUSNId, D.Timeperiod_Nid, D.Area_Nid FROM " & m_userSelection.DataPrefix & "DATA AS D," & m_userSelection.DataPrefix & "Notes_Data AS ND," & m_userSelection.DataPrefix & "Notes" & m_userSelection.DefaultLanguage & " AS N WHERE ND.Data_Nid=D.Data_Nid AND N.Notes_Approved <> 0 AND ND.Notes_Nid=N.Notes_Nid "

                End If


                ' Cleared for the same reason as in the with-comments branch, before the selection
                ' is rebuilt and the recursive call refreshes the data view.
                Me.m_DFIDDataNids = ""

                Try
                    ' Same collection as before: one slot per row, in reader order. Any duplicates
                    ' from the non-distinct query stay in the list and end up repeated inside the
                    ' Filters IN clause.
                    objReaderC = Me.m_ActiveConnection.ExecuteReader(qry1, CommandBehavior.Default)

                    While objReaderC.read()
                        If (IsNothing(aryStrQueryDataNIDs)) Then
                            ReDim aryStrQueryDataNIDs(0)

                        Else
                            ReDim Preserve aryStrQueryDataNIDs(aryStrQueryDataNIDs.Length)
                        End If
                        aryStrQueryDataNIDs(aryStrQueryDataNIDs.Length - 1) = objReaderC.item("Data_NId").ToString()

                    End While
                    objReaderC.close()
                    objReaderC = Nothing

                    ' An empty result stops here with TotalRecords = 0 and a Nothing return,
                    ' exactly as in the with-comments branch.
                    If (IsNothing(aryStrQueryDataNIDs)) Then
                        TotalRecords = 0
                        dtview = Nothing
                        Return dtview
                    End If

                    ' This query is not limited by the user's indicators, areas or periods, so the
                    ' rebuilt selection covers every dimension value that has approved notes under
                    ' the chosen filters.
                    objReaderC = Me.m_ActiveConnection.ExecuteReader(qryC, CommandBehavior.Default)

                    While objReaderC.read()
                        If (IsNothing(aryStrQueryNoteNIDs)) Then
                            ReDim aryStrQueryNoteNIDs(0)

                        Else
                            If (Array.IndexOf(aryStrQueryNoteNIDs, objReaderC.item("IUSNID").ToString()) = -1) Then
                                ReDim Preserve aryStrQueryNoteNIDs(aryStrQueryNoteNIDs.Length)

                            End If
                        End If
                        If (Array.IndexOf(aryStrQueryNoteNIDs, objReaderC.item("IUSNID").ToString()) = -1) Then
                            aryStrQueryNoteNIDs(aryStrQueryNoteNIDs.Length - 1) = objReaderC.item("IUSNID").ToString()
                        End If

                        If (IsNothing(aryStrQueryTimeNIDs)) Then
                            ReDim aryStrQueryTimeNIDs(0)

                        Else
                            If (Array.IndexOf(aryStrQueryTimeNIDs, objReaderC.item("timeperiod_Nid").ToString()) = -1) Then
                                ReDim Preserve aryStrQueryTimeNIDs(aryStrQueryTimeNIDs.Length)

                            End If
                        End If
                        If (Array.IndexOf(aryStrQueryTimeNIDs, objReaderC.item("timeperiod_Nid").ToString()) = -1) Then
                            aryStrQueryTimeNIDs(aryStrQueryTimeNIDs.Length - 1) = objReaderC.item("timeperiod_Nid").ToString()
                        End If

                        If (IsNothing(aryStrQueryAreaNIDs)) Then
                            ReDim aryStrQueryAreaNIDs(0)

                        Else
                            If (Array.IndexOf(aryStrQueryAreaNIDs, objReaderC.item("area_Nid").ToString()) = -1) Then
                                ReDim Preserve aryStrQueryAreaNIDs(aryStrQueryAreaNIDs.Length)

                            End If
                        End If
                        If (Array.IndexOf(aryStrQueryAreaNIDs, objReaderC.item("area_Nid").ToString()) = -1) Then
                            aryStrQueryAreaNIDs(aryStrQueryAreaNIDs.Length - 1) = objReaderC.item("area_Nid").ToString()
                        End If
                    End While
                    objReaderC.close()
                    objReaderC = Nothing
                Catch ex
                    Throw
                End Try

                ' Same IUS-to-indicator conversion as above, so Indicators keeps the meaning the
                ' next call relies on when ShowIUS is False.
                If Not (m_userSelection.ShowIUS) Then
                    qryC = "SELECT DISTINCT I.Indicator_Nid FROM " & m_userSelection.DataPrefix & "Indicator" & m_userSelection.DefaultLanguage & " AS I," & m_userSelection.DataPrefix & "Indicator_Unit_Subgroup AS IUS WHERE I.Indicator_Nid=IUS.Indicator_Nid AND IUS.IUSNID IN (" & String.Join(",", aryStrQueryNoteNIDs) & ")"
                    aryStrQueryNoteNIDs = Nothing ' Reinitialise the array variable

                    objReader = Me.m_ActiveConnection.ExecuteReader(qryC, CommandBehavior.Default)

                    While objReader.read()
                        If (IsNothing(aryStrQueryNoteNIDs)) Then
                            ReDim aryStrQueryNoteNIDs(0)

                        Else
                            ReDim Preserve aryStrQueryNoteNIDs(aryStrQueryNoteNIDs.Length)

                        End If

                        aryStrQueryNoteNIDs(aryStrQueryNoteNIDs.Length - 1) = objReader.item("Indicator_Nid").ToString()
                    End While

                    objReader.close()
                    objReader = Nothing
                End If

                ' '' Load SelecitonList
                Me.m_userSelection.Indicators = String.Join(",", aryStrQueryNoteNIDs)
                ' As in the other branch, the collected lists overwrite the previous selection
                ' rather than adding to it.
                Me.m_userSelection.Time = String.Join(",", aryStrQueryTimeNIDs)
                Me.m_userSelection.Areas = String.Join(",", aryStrQueryAreaNIDs)

                ' Filters and Save follow the same order as in the with-comments branch, so the
                ' recursive call sees the new Filters value.
                Me.m_userSelection.Filters = "Data_Nid IN (" & String.Join(",", aryStrQueryDataNIDs) & ")"
                Me.m_userSelection.Save()


                ' The recursive call takes the default p_DataView = True path, as in the
                ' with-comments branch.
                Return Me.Data_Notes_Filter(p_WithComments, p_ClassificationType, p_Profile)
            End If
        End If
        ' Reached only from the first branch. It returns the extracted view, or Nothing if
        ' extraction raised an exception.
        Return dtview
    End Function

    ''' <summary>
    ''' Turns a comma-separated NId list into a normalized one that holds only whole numbers. It is
    ''' used to keep the saved selection lists numeric before they are placed in SQL IN clauses.
    ''' </summary>
    Private Shared Function ToNIdList(ByVal p_NIds As String) As String
        Dim lstNIds As New System.Collections.Generic.List(Of String)
        Dim lngNId As Long
        ' Entries are handled one at a time. Order is kept, and duplicates are not removed.
        For Each strNId As String In p_NIds.Split(","c)
            ' NumberStyles.Integer allows surrounding spaces and a leading sign. Entries that do
            ' not parse (text, decimals, blanks) are dropped silently. For example, " 12, x,-3,,"
            ' gives 12 and -3.
            If Long.TryParse(strNId.Trim(), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, lngNId) Then
                lstNIds.Add(lngNId.ToString(System.Globalization.CultureInfo.InvariantCulture))
            End If
        Next
        ' Rejoined with invariant formatting, so " 12, x,-3,," becomes "12,-3". An empty or
        ' all-invalid input yields an empty string.
        Return String.Join(",", lstNIds.ToArray())
    End Function
#End Region

End Class
