''' <summary>
''' Keeps TextBox1 scrolled to its end as text changes.
''' </summary>
Public Class Form3

	Private Sub TextBox1_TextChanged(sender As Object, e As EventArgs) Handles TextBox1.TextChanged
        ' Caret goes last so ScrollToCaret reveals the end.
        Me.TextBox1.SelectionStart = Me.TextBox1.Text.Length
		Me.TextBox1.Focus()
		Me.TextBox1.ScrollToCaret()
	End Sub
End Class
