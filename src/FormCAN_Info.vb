''' <summary>
''' The state of the CAN interface, opened from the status bar: channel, bit rate and whether
''' the channel runs (enCanActive).
''' </summary>
Public Class FormCAN_Info
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblInfo As New Label
    Friend WithEvents butOK As New Button

    Public Sub New()
        Me.Text = "CAN"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(260, 110)
        lblInfo.Location = New Point(12, 12)
        lblInfo.Size = New Size(236, 54)
        lblInfo.Text = "Channel: PCAN-USB 1" & vbCrLf & "Bit rate: 125 kbit/s" & vbCrLf & "State: " & enCanActive.ToString
        butOK.Text = "OK"
        butOK.Location = New Point(173, 74)
        butOK.DialogResult = DialogResult.OK
        Me.Controls.Add(lblInfo)
        Me.Controls.Add(butOK)
        Me.AcceptButton = butOK
    End Sub
End Class
