''' <summary>
''' Form whose Load and RichTextBox1 text-change handlers are empty, so showing it does no work.
''' </summary>
Public Class add_ai

    Private Sub add_ai_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub RichTextBox1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RichTextBox1.TextChanged

    End Sub

End Class
