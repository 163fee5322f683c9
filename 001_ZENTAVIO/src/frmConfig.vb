''' <summary>
''' Every parameter by group, with its description and value. An AmendSupport value is read-only,
''' a change to an AmendCaution one shows its warning first, a value outside ParamAllowable is
''' refused as the wizard refuses it, and a change is saved through Params.SaveValue. Each row's
''' Tag holds the parameter's tagged definition.
''' </summary>
Public Class frmConfig

    ''' <summary>
    ''' Set while the form itself writes value cells, during loading and when reverting, so
    ''' CellValueChanged ignores those writes.
    ''' </summary>
    Private boolShowing As Boolean

    Private Sub frmConfig_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Dim clGroups As New CommaList
        Dim clNames As New CommaList

        boolShowing = True
        clGroups.Text = init.Params.Groups
        For lngGroup As Integer = 1 To clGroups.Count
            clNames.Text = init.Params.ItemsInGroup(clGroups.Item(lngGroup))
            For lngName As Integer = 1 To clNames.Count
                ' ItemString gives the parameter's whole tagged definition. Definition parses it
                ' with the separator the parameters use.
                Dim tvParam As TaggedValues = Definition(init.Params.ItemString(clGroups.Item(lngGroup) & "/" & clNames.Item(lngName)))
                Dim lngRow As Integer = grdParams.Rows.Add(clGroups.Item(lngGroup), clNames.Item(lngName), tvParam.Item("ParamDesc"), StoredValue(tvParam))
                ' The Tag keeps the text rather than the object, so each event parses it again.
                grdParams.Rows(lngRow).Tag = tvParam.Text
                ' ParamAmendable must be numeric, as CInt throws otherwise.
                grdParams.Rows(lngRow).Cells(colValue.Index).ReadOnly = (CInt(tvParam.Item("ParamAmendable")) = AppParamsMDB.ParamAmendable.AmendSupport)
            Next
        Next
        boolShowing = False
    End Sub

    Private Sub grdParams_CellFormatting(ByVal sender As Object, ByVal e As DataGridViewCellFormattingEventArgs) Handles grdParams.CellFormatting
        If e.ColumnIndex = colValue.Index AndAlso e.RowIndex >= 0 AndAlso e.Value IsNot Nothing Then
            If CInt(Definition(grdParams.Rows(e.RowIndex).Tag).Item("ParamType")) = AppParamsMDB.ParamType.ParamPassword Then
                ' Only the display is masked, with one asterisk per character. The cell still
                ' holds the real text that is saved.
                e.Value = New String("*"c, Len(e.Value))
                e.FormattingApplied = True
            End If
        End If
    End Sub

    Private Sub grdParams_CellValueChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles grdParams.CellValueChanged
        If boolShowing OrElse e.RowIndex < 0 OrElse e.ColumnIndex <> colValue.Index Then Exit Sub
        Dim rowParam As DataGridViewRow = grdParams.Rows(e.RowIndex)
        Dim tvParam As TaggedValues = Definition(rowParam.Tag)
        ' Concatenating with "" turns a cleared cell, which holds Nothing, into "".
        Dim strValue As String = rowParam.Cells(colValue.Index).Value & ""

        ' Entering the value already shown, including the default when none is stored, saves
        ' nothing.
        If strValue = StoredValue(tvParam) Then Exit Sub
        If Accepted(tvParam, strValue) Then
            init.Params.SaveValue(tvParam.Item("ParamGroup"), tvParam.Item("ParamName"), strValue)
            ' The definition is read back after saving, so the Tag and the value shown match what
            ' was stored.
            tvParam = Definition(init.Params.ItemString(tvParam.Item("ParamGroup") & "/" & tvParam.Item("ParamName")))
            rowParam.Tag = tvParam.Text
        End If
        ' A refused value goes back to the stored one, and a blank one shows the default it takes.
        boolShowing = True
        ' This write raises CellValueChanged again, and boolShowing makes that call return at
        ' once.
        rowParam.Cells(colValue.Index).Value = StoredValue(tvParam)
        boolShowing = False
    End Sub

    Private Function Accepted(ByVal tvParam As TaggedValues, ByVal pstrValue As String) As Boolean
        Dim strAllowable As String = tvParam.Item("ParamAllowable")

        Select Case CInt(tvParam.Item("ParamAmendable"))
            Case AppParamsMDB.ParamAmendable.AmendSupport
                MsgBox("This setting can only be changed by system support", MsgBoxStyle.Exclamation, "Validation error")
                Return False
            Case AppParamsMDB.ParamAmendable.AmendCaution
                If Not IsBlank(tvParam.Item("ParamWarning")) Then
                    If MsgBox(tvParam.Item("ParamWarning"), MsgBoxStyle.OkCancel + MsgBoxStyle.Exclamation, "Warning") <> MsgBoxResult.Ok Then Return False
                End If
        End Select
        ' A blank value skips the allowable check, so clearing a value is accepted and the default
        ' then shows.
        If Not IsBlank(strAllowable) And Not IsBlank(pstrValue) Then
            ' The wizard form is created only for its CheckAllowable test and is disposed on
            ' leaving the Using block.
            Using frm As New frmWizard
                If Not frm.CheckAllowable(pstrValue, strAllowable, CInt(tvParam.Item("ParamType"))) Then
                    MsgBox("Paramater is not one of the allowable values, please correct to one of the following: " & strAllowable, vbOKOnly, "Validation error")
                    Return False
                End If
            End Using
        End If
        Return True
    End Function

    Private Function Definition(ByVal pstrText As String) As TaggedValues
        Dim tvParam As New TaggedValues
        tvParam.Separator = init.Params.mstrSepChar
        tvParam.Text = pstrText
        Return tvParam
    End Function

    ''' <summary>
    ''' The value as entered, else the default.
    ''' </summary>
    Private Function StoredValue(ByVal tvParam As TaggedValues) As String
        Return tvParam.Item("ParamValue", tvParam.Item("ParamDefault"))
    End Function

End Class
