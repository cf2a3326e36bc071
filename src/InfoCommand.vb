Module InfoCommand
    ''' <summary>
    ''' Decodes the info block of the "I" command, which starts at buffer index 3: 3-6 flash size
    ''' in KiB (four ASCII digits), 7-14 software version, 15-22 approved software version, 23-26
    ''' boot version, 27-30 hardware id, 31-34 software id, 35 boot running (1 = True), 36 size of
    ''' the bootloader in 2048-byte sectors. Returns False when the buffer can't hold the block.
    ''' </summary>
    Public Function DecodeInfoCommand(ByVal buffer() As Byte, ByRef txtSize As String, ByRef txtSoftVer As String, ByRef txtAprovedSoft As String, ByRef txtBootVer As String, ByRef txtHardID As String, ByRef txtIDSoft As String, ByRef bBootRunning As Boolean, ByRef BootSizeSectors As Integer) As Boolean
        If buffer Is Nothing OrElse buffer.Length < 37 Then Return False
        txtSize = InfoText(buffer, 3, 4)
        txtSoftVer = InfoText(buffer, 7, 8)
        txtAprovedSoft = InfoText(buffer, 15, 8)
        txtBootVer = InfoText(buffer, 23, 4)
        txtHardID = InfoText(buffer, 27, 4)
        txtIDSoft = InfoText(buffer, 31, 4)
        bBootRunning = (buffer(35) = 1)
        BootSizeSectors = buffer(36)
        Return True
    End Function

    Private Function InfoText(ByVal buffer() As Byte, ByVal start As Integer, ByVal length As Integer) As String
        Dim texto As String = ""
        For k As Integer = start To start + length - 1
            texto = texto + Chr(buffer(k))
        Next
        Return texto
    End Function
End Module
