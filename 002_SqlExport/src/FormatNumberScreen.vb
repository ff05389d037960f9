''' <summary>
''' A dialog that previews how a number looks under a numeric format string: whenever the test value
''' or the format text changes, ParseText reformats the value into the preview box. The accept
''' button closes the dialog with OK.
''' </summary>
Public Class FormatNumberScreen

    Public Function ParseText(ByVal str As String) As String
        Try
            If str = "" Then
                Return ""
            End If
            ' Parsing and formatting both use the current culture, and percent signs are stripped
            ' from the result.
            Return CType(str, Double).ToString(FormatString.Text).Replace("%", "")
        Catch ex As Exception
            ' Any parse or format failure shows this message in the preview instead of throwing.
            Return "Zahl oder Konvertierung fehlerhaft"
        End Try
    End Function

    Private Sub TestWert_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TestWert.TextChanged
        PreviewWert.Text = ParseText(TestWert.Text)
    End Sub

    Private Sub FormatString_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FormatString.TextChanged
        PreviewWert.Text = ParseText(TestWert.Text)
    End Sub

    Private Sub FormatNumberScreen_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The sample uses a comma decimal separator, which parses correctly only under a matching
        ' culture.
        TestWert.Text = "123456789,12"
        FormatString.Text = "0.00"
    End Sub

    Private Sub Accept_Btn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Accept_Btn.Click
        DialogResult = Windows.Forms.DialogResult.OK
        Close()
    End Sub
End Class
