''' <summary>
''' Shows a log text and a state line, taken from the shared values TextMessage and
''' TextMessageState, and refreshes them from a timer every two seconds unless PauseWork is set; the
''' log box is rewritten only when IsChangeTextMessage is raised, and ShowMess then clears that
''' flag.
''' </summary>
Public Class frmLog

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click

        Me.Close()

    End Sub
    Private Sub frmLog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        TimerShow.Interval = 2000
        Me.Text = Me.Text + "  ver." + System.Windows.Forms.Application.ProductVersion
        ShowMess()
    End Sub
    Sub ShowMess()
        TimerShow.Enabled = False
        txtLog.Text.Trim()
        TextMessage = TextMessage.Trim()
        TextBoxState.Text = TextMessageState.Trim()
        If IsChangeTextMessage Then
            txtLog.Text = TextMessage
            ' Putting the caret at the end and inserting a space scrolls the box down to the
            ' newest text.
            txtLog.SelectionStart = txtLog.TextLength 'Длинна тукста
            txtLog.SelectionLength = 0 'Автоскролинг
            txtLog.SelectedText = " "
            IsChangeTextMessage = False
        End If
        TimerShow.Enabled = True
    End Sub

    Private Sub TimerShow_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerShow.Tick
        ' While PauseWork is set, ticks pass without any refresh.
        If Not PauseWork Then ShowMess()
    End Sub

End Class
