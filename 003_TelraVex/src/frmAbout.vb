Public Class frmAbout
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' WithEvents is what lets btnOK_Click handle this button's Click.
    ''' </summary>
    Private WithEvents btnOK As New Button With {.Text = "OK", .Dock = DockStyle.Bottom}
    Private lblAbout As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}

    Public Sub New()
        Me.Text = "About " & My.Application.Info.Title
        Me.Size = New Size(360, 200)
        Me.StartPosition = FormStartPosition.CenterScreen
        lblAbout.Text = My.Application.Info.ProductName & vbCrLf & "Version " & My.Application.Info.Version.ToString & vbCrLf & My.Application.Info.Copyright
        Me.Controls.Add(lblAbout)
        Me.Controls.Add(btnOK)
    End Sub

    ''' <summary>
    ''' Closing a form shown modelessly disposes it, so ShowForm makes a new one next time.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.Close()
    End Sub
End Class
