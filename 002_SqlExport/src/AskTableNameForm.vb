Public Class AskTableNameForm

    ''' <summary>
    ''' Returns the typed text unchecked, so it may be empty.
    ''' </summary>
    Public Function GetTableName() As String
        Return TableName.Text

    End Function

    Private Sub OK_Btn_Click(sender As Object, e As System.EventArgs) Handles OK_Btn.Click
        ' Enter also lands here, since OK_Btn is the AcceptButton. Closing the window any other way
        ' gives Cancel.
        Me.DialogResult = DialogResult.OK
    End Sub
End Class
