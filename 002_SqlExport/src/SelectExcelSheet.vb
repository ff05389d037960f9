''' <summary>
''' Lets the user pick one sheet of an Excel file. ShowDialog returns OK only when a sheet is
''' selected in DataSheets and OK is pressed; the caller reads the choice from DataSheets.
''' </summary>
Public Class SelectExcelSheet

    ''' <summary>
    ''' Replaces the list with the given sheet names, in their order, with none selected.
    ''' </summary>
    Public Sub SetList(ByVal sheets As List(Of String))
        DataSheets.Items.Clear()
        For Each Sheet As String In sheets
            DataSheets.Items.Add(Sheet)
        Next
    End Sub

    Private Sub OK_Btn_Click(sender As Object, e As System.EventArgs) Handles OK_Btn.Click
        ' Without a selection the dialog stays open. Enter also lands here, since OK_Btn is the
        ' AcceptButton.
        If DataSheets.SelectedIndex >= 0 Then
            Me.DialogResult = DialogResult.OK
        End If
    End Sub
End Class
