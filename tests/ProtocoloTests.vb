''' <summary>
''' Tests the byte-level helpers of the device protocol directly, with no window involved. One test
''' decodes an info reply: text fields are written from index 3, followed by a boot flag byte and a
''' sector count byte. The other test checks that byte copies to and from buffers run least
''' significant byte first.
''' </summary>
Public Class ProtocoloTests
    <Fact>
    Public Sub DecodeInfoCommandLeeElBloqueDesdeElIndice3()
        ' The 51-byte buffer leaves room for the 32 text characters at indexes 3 to 34, plus bytes
        ' 35 and 36.
        Dim buffer(50) As Byte
        ' The assertion below splits these 32 characters into fields of 4, 8, 8, 4, 4 and 4
        ' characters.
        Text.Encoding.ASCII.GetBytes("0256V1.2.3.4V1.2.0.00105CN000190").CopyTo(buffer, 3)
        buffer(35) = 1
        buffer(36) = 12
        Dim tamaño As String = "", version As String = "", aprobada As String = "", boot As String = "", hardware As String = "", software As String = ""
        Dim bootActivo As Boolean
        Dim sectores As Integer
        Assert.True(DecodeInfoCommand(buffer, tamaño, version, aprobada, boot, hardware, software, bootActivo, sectores))
        Assert.Equal({"0256", "V1.2.3.4", "V1.2.0.0", "0105", "CN00", "0190"}, {tamaño, version, aprobada, boot, hardware, software})
        Assert.True(bootActivo)
        Assert.Equal(12, sectores)
        ' Only the flag byte changes, so the second decode isolates how byte 35 maps to
        ' bootActivo.
        buffer(35) = 0
        DecodeInfoCommand(buffer, tamaño, version, aprobada, boot, hardware, software, bootActivo, sectores)
        Assert.False(bootActivo)
        ' A 21-byte buffer is too short to hold the block, and decoding it returns False.
        Assert.False(DecodeInfoCommand(New Byte(20) {}, tamaño, version, aprobada, boot, hardware, software, bootActivo, sectores))
    End Sub

    <Fact>
    Public Sub LasCopiasDeBytesVanDelMenosSignificativo()
        Dim code(4) As Byte
        code(4) = &H99
        ' Only the low 4 bytes are written, 55 first, so code(4) keeps its &H99.
        CopiaVariableNBytes(code, &H1122334455L, 4)
        Assert.Equal(New Byte() {&H55, &H44, &H33, &H22, &H99}, code)
        ' Starting from -1 shows that the read replaces every bit rather than merging into the old
        ' value.
        Dim frec As Long = -1
        CopiaMemoriaNBytes(frec, code, 4)
        Assert.Equal(&H22334455L, frec)
        CopiaMemoriaNBytes(frec, code, 2)
        Assert.Equal(&H4455L, frec)
    End Sub
End Class
