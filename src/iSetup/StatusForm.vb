Namespace iSetup
''' <summary>
''' The small window that tells what the installer waits on, such as the connection to the server.
''' </summary>
Public Class StatusForm
    Inherits System.Windows.Forms.Form
    Private lblStatus As New Label

    Public Sub New()
        MyBase.New()
        lblStatus.Dock = DockStyle.Fill
        lblStatus.TextAlign = ContentAlignment.MiddleCenter
        Me.Controls.Add(lblStatus)
        Me.FormBorderStyle = FormBorderStyle.FixedToolWindow
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(240, 60)
    End Sub

    Public Overloads Sub Show(ByVal sMessage As String)
        lblStatus.Text = sMessage
        MyBase.Show()
        Me.Refresh()
    End Sub
End Class
End Namespace
