''' <summary>
''' The About box: product name, version, copyright, company and description from
''' My.Application.Info, and an OK button.
''' </summary>
Public Class AboutBox
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblInfo As New Label
    Friend WithEvents butOK As New Button

    Public Sub New()
        Me.Text = My.Application.Info.Title
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(360, 150)
        lblInfo.Location = New Point(12, 12)
        lblInfo.Size = New Size(336, 90)
        lblInfo.Text = My.Application.Info.ProductName & vbCrLf &
            String.Format("Version {0}", My.Application.Info.Version.ToString) & vbCrLf &
            My.Application.Info.Copyright & vbCrLf &
            My.Application.Info.CompanyName & vbCrLf &
            My.Application.Info.Description
        butOK.Text = "OK"
        butOK.Location = New Point(273, 114)
        butOK.DialogResult = DialogResult.OK
        Me.Controls.Add(lblInfo)
        Me.Controls.Add(butOK)
        Me.AcceptButton = butOK
    End Sub
End Class

''' <summary>
''' The About box chosen when the description is "T"; it is the same box.
''' </summary>
Public Class AboutBoxTS
    Inherits AboutBox
End Class
