' Row-level validation checks for one table row, plus a grid hook that routes edits to per-table
' refresh routines. Each ERR4x check takes the column-change arguments, reads the changed row and
' either adds or removes its error codes through AddError and RemoveError, so a later pass clears
' an error that an earlier pass set. Lookups use DataTable.Select filter strings built from row
' values, with single quotes doubled so that values such as O'Brien stay valid inside the filter.
' ERR44 shares the _skipUpdate flag so that its own rewrite of a cell is not processed again, and
' ERR45 relies on IsCommentRow to ignore commented-out lines.
Imports System.Text.RegularExpressions

Partial Public Class PellazaHandler
    Inherits EarthSoft.EDP.EddCustomHandler

    ''' <summary>
    '''   Validate fraction
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub ERR41(ByVal e As DataColumnChangeEventArgs, ByVal fractionColumn As String)

        With e.Row
            ' Both cas_rn and the fraction column must be present before anything is checked; if
            ' either is null, both fraction errors are cleared at the end.
            If Not .IsNull("cas_rn") AndAlso Not .IsNull(fractionColumn) Then
                ' If rt_mth_anl_group holds no ALLOWED_FRACTIONS group, there is no reference list
                ' to check against, so ERR17 is raised in place of ERR16.
                Dim numGroups As Integer = Efd.Package.Tables("rt_mth_anl_group").Select("method_analyte_group_code = 'ALLOWED_FRACTIONS'").Length
                If numGroups = 0 Then
                    '## Add ERR17
                    AddError(e.Row, e.Row.Table.Columns(fractionColumn), EarthSoft.EDP.EddErrors.ERR17)
                    RemoveError(e.Row, e.Row.Table.Columns(fractionColumn), EarthSoft.EDP.EddErrors.ERR16)
                Else
                    ' The allowed fractions come from dt_ERR41 for this cas_rn, not from the
                    ' package table counted above.
                    Dim analyteRows() As DataRow = dt_ERR41.Select(String.Format("method_analyte_group_code = 'ALLOWED_FRACTIONS' and cas_rn = '{0}'", .Item("cas_rn").ToString.Replace("'", "''")))
                    If analyteRows.Length > 0 Then
                        Dim fractionMatchFound As Boolean = False
                        For Each row As DataRow In analyteRows
                            ' A reference row with a null total_or_dissolved accepts any fraction
                            ' except N. Otherwise the match is an exact, case-insensitive one:
                            ' with reference "D", the input "d" matches. With a null reference and
                            ' input "N", the ElseIf compares "" to "N" and finds no match.
                            If row.IsNull("total_or_dissolved") AndAlso Not .Item(fractionColumn).ToString.ToUpper = "N" Then
                                fractionMatchFound = True
                                Exit For
                            ElseIf row.Item("total_or_dissolved").ToString.ToUpper = .Item(fractionColumn).ToString.ToUpper Then
                                fractionMatchFound = True
                                Exit For
                            End If
                        Next
                        ' ERR16 and ERR17 never stay together: each branch sets at most one and
                        ' clears the other.
                        If fractionMatchFound Then
                            RemoveError(e.Row, e.Row.Table.Columns(fractionColumn), EarthSoft.EDP.EddErrors.ERR16)
                            RemoveError(e.Row, e.Row.Table.Columns(fractionColumn), EarthSoft.EDP.EddErrors.ERR17)
                        Else
                            '## Add ERR16
                            AddError(e.Row, e.Row.Table.Columns(fractionColumn), EarthSoft.EDP.EddErrors.ERR16)
                            RemoveError(e.Row, e.Row.Table.Columns(fractionColumn), EarthSoft.EDP.EddErrors.ERR17)
                        End If
                    Else
                        ' An analyte with no allowed-fraction rows passes only with fraction N
                        ' (any case); any other fraction raises ERR16.
                        If .Item(fractionColumn).ToString.ToUpper = "N" Then
                            RemoveError(e.Row, e.Row.Table.Columns(fractionColumn), EarthSoft.EDP.EddErrors.ERR16)
                            RemoveError(e.Row, e.Row.Table.Columns(fractionColumn), EarthSoft.EDP.EddErrors.ERR17)
                        Else
                            '## Add ERR16
                            AddError(e.Row, e.Row.Table.Columns(fractionColumn), EarthSoft.EDP.EddErrors.ERR16)
                            RemoveError(e.Row, e.Row.Table.Columns(fractionColumn), EarthSoft.EDP.EddErrors.ERR17)
                        End If
                    End If
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns(fractionColumn), EarthSoft.EDP.EddErrors.ERR16)
                RemoveError(e.Row, e.Row.Table.Columns(fractionColumn), EarthSoft.EDP.EddErrors.ERR17)
            End If
        End With

    End Sub

    ''' <summary>
    '''   Validate duplicate cas numbers
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub ERR42(ByVal e As DataColumnChangeEventArgs, ByVal fractionColumn As String, ByVal analyticMethodColumn As String)

        With e.Row
            ' All seven fields must be set, or ERR18 is cleared. The column-name parameters are
            ' placed into the filter unescaped, and Line goes in unquoted, so the filter expects
            ' Line to be numeric.
            If Not .IsNull("facility_code") AndAlso Not .IsNull("sys_sample_code") AndAlso Not .IsNull(analyticMethodColumn) AndAlso _
                    Not .IsNull(fractionColumn) AndAlso Not .IsNull("test_type") AndAlso Not .IsNull("cas_rn") AndAlso Not .IsNull("Line") Then
                ' Line<>{8} excludes this row itself, so only another row with the same key counts
                ' as a duplicate.
                Dim dupRows() As DataRow = _
                  e.Row.Table.Select(String.Format("facility_code='{0}' and sys_sample_code='{1}' and {2}='{3}' and {4}='{5}' and test_type='{6}' and cas_rn='{7}' and Line<>{8}", _
                      .Item("facility_code").ToString.Replace("'", "''"), .Item("sys_sample_code").ToString.Replace("'", "''"), analyticMethodColumn, .Item(analyticMethodColumn).ToString.Replace("'", "''"), fractionColumn, .Item(fractionColumn).ToString.Replace("'", "''"), .Item("test_type").ToString.Replace("'", "''"), .Item("cas_rn").ToString.Replace("'", "''"), _
                  .Item("Line")))
                ' Only the row being edited is flagged or cleared here; the other rows in a
                ' duplicate pair keep their own ERR18 state until they are validated.
                If dupRows.Length > 0 Then
                    '## Add ERR18
                    AddError(e.Row, e.Row.Table.Columns("cas_rn"), EarthSoft.EDP.EddErrors.ERR18)
                    AddError(e.Row, e.Row.Table.Columns("chemical_name"), EarthSoft.EDP.EddErrors.ERR18)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("cas_rn"), EarthSoft.EDP.EddErrors.ERR18)
                    RemoveError(e.Row, e.Row.Table.Columns("chemical_name"), EarthSoft.EDP.EddErrors.ERR18)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("cas_rn"), EarthSoft.EDP.EddErrors.ERR18)
                RemoveError(e.Row, e.Row.Table.Columns("chemical_name"), EarthSoft.EDP.EddErrors.ERR18)
            End If
        End With

    End Sub

    ''' <summary>
    '''   Validate duplicate cas numbers
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub ERR43(ByVal e As DataColumnChangeEventArgs)

        With e.Row
            ' The same duplicate check as ERR42, but with fixed analytic_method and fraction
            ' columns and without test_type in the key.
            If Not .IsNull("facility_code") AndAlso Not .IsNull("sys_sample_code") AndAlso Not .IsNull("analytic_method") AndAlso _
                    Not .IsNull("fraction") AndAlso Not .IsNull("cas_rn") AndAlso Not .IsNull("Line") Then
                Dim dupRows() As DataRow = _
                  e.Row.Table.Select(String.Format("facility_code='{0}' and sys_sample_code='{1}' and analytic_method='{2}' and fraction='{3}' and cas_rn='{4}' and Line<>{5}", _
                        .Item("facility_code").ToString.Replace("'", "''"), .Item("sys_sample_code").ToString.Replace("'", "''"), .Item("analytic_method").ToString.Replace("'", "''"), _
                        .Item("fraction").ToString.Replace("'", "''"), .Item("cas_rn").ToString.Replace("'", "''"), _
                        .Item("Line")))
                If dupRows.Length > 0 Then
                    '## Add ERR18
                    AddError(e.Row, e.Row.Table.Columns("cas_rn"), EarthSoft.EDP.EddErrors.ERR18)
                    AddError(e.Row, e.Row.Table.Columns("chemical_name"), EarthSoft.EDP.EddErrors.ERR18)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("cas_rn"), EarthSoft.EDP.EddErrors.ERR18)
                    RemoveError(e.Row, e.Row.Table.Columns("chemical_name"), EarthSoft.EDP.EddErrors.ERR18)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("cas_rn"), EarthSoft.EDP.EddErrors.ERR18)
                RemoveError(e.Row, e.Row.Table.Columns("chemical_name"), EarthSoft.EDP.EddErrors.ERR18)
            End If
        End With

    End Sub

    ''' <summary>
    '''   Removes invalid characters from numeric fields
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub ERR44(ByVal e As DataColumnChangeEventArgs)


        ' Writing the cleaned value below changes the cell again. If that change comes back here,
        ' the flag makes it return at once.
        If _skipUpdate Then Exit Sub
        With e.Row
            If Not .IsNull(e.Column.ColumnName) Then
                'ERR044 
                Dim val As Double
                ' The invalid-character test runs on ProposedValue, while the parse uses the value
                ' stored in the row. Any character other than a digit or a dot triggers the
                ' branch; for example "-5" matches because of the minus sign, parses to -5 and is
                ' written back as "-5".
                If Regex.Match(CType(e.ProposedValue, String), "[^0-9.]").Length > 0 AndAlso Double.TryParse(e.Row.Item(e.Column.ColumnName).ToString, val) Then

                    Dim newVal As Decimal
                    Try
                        ' CDec throws for doubles outside the Decimal range, such as 1E+30; ERR19
                        ' is then added and the cell is left as it was.
                        newVal = CDec(val)
                    Catch ex As System.Exception
                        AddError(e.Row, e.Column, EarthSoft.EDP.EddErrors.ERR19)
                        Exit Sub
                    End Try

                    _skipUpdate = True
                    e.Row.Item(e.Column.ColumnName) = newVal.ToString
                    _skipUpdate = False
                    ' ERR19 is cleared only after a successful rewrite; a value with no invalid
                    ' characters leaves the ERR19 state untouched.
                    RemoveError(e.Row, e.Column, EarthSoft.EDP.EddErrors.ERR19)
                End If
            Else
                ' An emptied cell clears ERR19.
                RemoveError(e.Row, e.Column, EarthSoft.EDP.EddErrors.ERR19)
            End If
        End With

    End Sub

    ''' <summary>
    '''   Checks that the parent sample exists in the same table
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub ERR45(ByVal e As DataColumnChangeEventArgs)

        With e.Row
            ' The parent is found by matching this row's parent_sample_code against
            ' sys_sample_code in the same facility and the same table.
            If Not .IsNull("facility_code") AndAlso Not .IsNull("sys_sample_code") AndAlso Not .IsNull("parent_sample_code") Then
                Dim parentRows() As DataRow = _
                    e.Row.Table.Select(String.Format("facility_code='{0}' and sys_sample_code='{1}'", _
                    .Item("facility_code").ToString.Replace("'", "''"), .Item("parent_sample_code").ToString.Replace("'", "''")))

                If parentRows.Length > 0 Then
                    'Make sure at least one row is not a comment row
                    Dim isFound As Boolean = False
                    ' A parent that exists only on comment lines still counts as missing and
                    ' raises ERR65.
                    For Each row As DataRow In parentRows
                        If Not IsCommentRow(row) Then
                            isFound = True
                            Exit For
                        End If
                    Next
                    If isFound Then
                        RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EarthSoft.EDP.EddErrors.ERR65)
                    Else
                        'ERR065 QC parent sample to do not exist
                        AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), EarthSoft.EDP.EddErrors.ERR65)
                    End If
                Else
                    'ERR065 QC parent sample to do not exist
                    AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), EarthSoft.EDP.EddErrors.ERR65)
                End If
            Else
                ' Without a facility, sample or parent code there is nothing to look up, so ERR65
                ' is cleared.
                RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EarthSoft.EDP.EddErrors.ERR65)
            End If
        End With

    End Sub

    ''' <summary>
    ''' Ensures that the quantitation_limit and units are both entered
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Friend Sub ERR46(ByVal e As DataColumnChangeEventArgs)

        With e.Row
            ' ERR66 goes on whichever of the pair is empty and is cleared from the other. If both
            ' are filled or both are empty, it is cleared from both.
            If .IsNull("quantitation_limit") AndAlso Not .IsNull("detection_limit_unit") Then
                AddError(e.Row, e.Row.Table.Columns("quantitation_limit"), EarthSoft.EDP.EddErrors.ERR66)
                RemoveError(e.Row, e.Row.Table.Columns("detection_limit_unit"), EarthSoft.EDP.EddErrors.ERR66)
            ElseIf .IsNull("detection_limit_unit") AndAlso Not .IsNull("quantitation_limit") Then
                AddError(e.Row, e.Row.Table.Columns("detection_limit_unit"), EarthSoft.EDP.EddErrors.ERR66)
                RemoveError(e.Row, e.Row.Table.Columns("quantitation_limit"), EarthSoft.EDP.EddErrors.ERR66)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("detection_limit_unit"), EarthSoft.EDP.EddErrors.ERR66)
                RemoveError(e.Row, e.Row.Table.Columns("quantitation_limit"), EarthSoft.EDP.EddErrors.ERR66)
            End If
        End With

    End Sub

    ''' <summary>
    ''' A row is a comment when the text of its first column starts with any prefix in
    ''' Efd.CommentIndicator. A null first column is never a comment.
    ''' </summary>
    Public Function IsCommentRow(ByVal row As DataRow) As Boolean

        For Each comment As String In Efd.CommentIndicator
            If Not row.IsNull(0) AndAlso row.Item(0).ToString.StartsWith(comment) Then
                Return True
            End If
        Next
        Return False

    End Function

    Public Overrides Sub Grid_AfterCellUpdate(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)

        Try
            ' e is late-bound: the table name is read from the DataRowView behind the edited grid
            ' row.
            Dim tblName As String = CType(e.cell.row.listObject, DataRowView).DataView.Table.TableName
            ' Each known table name calls its own refresh routine, and unknown names do nothing.
            If tblName = "AquiferTest_v1" Then
                AquiferTest_Refresh(sender, e, edp)
            ElseIf tblName = "FieldResults_v1" Then
                FieldResults_Refresh(sender, e, edp)
            ElseIf tblName = "FieldSamples_v1" Then
                FieldSamples_Refresh(sender, e, edp)
            ElseIf tblName = "LabSamples_v1" Then
                LabSamples_Refresh(sender, e, edp)
            ElseIf tblName = "Location_v1" Then
                Location_Refresh(sender, e, edp)
            ElseIf tblName = "MonitorReport_v1" Then
                MonitorReport_Refresh(sender, e, edp)
            ElseIf tblName = "Result_v1" Then
                Result_Refresh(sender, e, edp)
            ElseIf tblName = "TestResults_v1" Then
                TestResults_Refresh(sender, e, edp)
            ElseIf tblName = "TestResultsQC_v1" Then
                TestResultsQC_Refresh(sender, e, edp)
            ElseIf tblName = "Well_v1" Then
                Well_Refresh(sender, e, edp)
            End If
        Catch ex As Exception

        End Try


    End Sub

End Class
