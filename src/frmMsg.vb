Option Compare Text

''' <summary>
''' A small message window, used through its default instance: frmMsg.ShowMsg(text).
''' </summary>
Public Class frmMsg
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblMsg As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}

    Public Sub New()
        Me.Text = App.Title
        Me.ClientSize = New Size(400, 120)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Controls.Add(lblMsg)
    End Sub

    ''' <summary>
    ''' Shows psMsg with psTitle as the caption (the program's title when empty); pbWait shows it
    ''' modally and returns when it is closed.
    ''' </summary>
    Public Sub ShowMsg(ByVal psMsg As String, Optional ByVal psTitle As String = "", Optional ByVal pbWait As Boolean = False)
        lblMsg.Text = psMsg
        If psTitle <> "" Then Me.Text = psTitle
        If pbWait Then
            Me.ShowDialog()
        Else
            Me.Show()
        End If
    End Sub
End Class
