Imports System.Globalization

Module SDO_Functions
    ''' <summary>
    ''' The n low bytes of value into code(0) to code(n - 1), least significant first.
    ''' </summary>
    Public Sub CopiaVariableNBytes(ByRef code() As Byte, ByVal value As Long, ByVal n As Integer)
        For k As Integer = 0 To n - 1
            code(k) = CByte((value >> (8 * k)) And &HFF)
        Next
    End Sub

    ''' <summary>
    ''' The reverse of CopiaVariableNBytes: code(0) to code(n - 1), least significant first, into
    ''' frec.
    ''' </summary>
    Public Sub CopiaMemoriaNBytes(ByRef frec As Long, ByVal code() As Byte, ByVal n As Integer)
        frec = 0
        For k As Integer = n - 1 To 0 Step -1
            frec = frec * 256 + code(k)
        Next
    End Sub

    ''' <summary>
    ''' Reads an object of the node by SDO upload and gives its value as decimal text, the four
    ''' data bytes taken least significant first as the type (Declaraciones' TP_*) says.
    ''' </summary>
    Public Function bReadCANSDO(ByVal node As Byte, ByVal index As Long, ByVal subindex As Integer, ByVal tipo As String, ByRef texto As String) As Boolean
        Dim frame As Declaraciones.CANopenFrame
        If Not CANOPEN_SDO_Read(node, index, subindex, frame) Then Return False
        Dim d() As Byte = frame.Data
        Select Case tipo
            Case TP_UI8
                texto = d(0).ToString(CultureInfo.InvariantCulture)
            Case TP_UI16
                texto = BitConverter.ToUInt16(d, 0).ToString(CultureInfo.InvariantCulture)
            Case TP_I16
                texto = BitConverter.ToInt16(d, 0).ToString(CultureInfo.InvariantCulture)
            Case TP_I32
                texto = BitConverter.ToInt32(d, 0).ToString(CultureInfo.InvariantCulture)
            Case TP_SINGLE
                texto = BitConverter.ToSingle(d, 0).ToString(CultureInfo.InvariantCulture)
            Case Else
                texto = BitConverter.ToUInt32(d, 0).ToString(CultureInfo.InvariantCulture)
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Writes decimal text to an object of the node by SDO download: 1, 2 or 4 bytes as the type
    ''' says, least significant first.
    ''' </summary>
    Public Function bWriteCANSDO(ByVal node As Byte, ByVal index As Long, ByVal subindex As Integer, ByVal tipo As String, ByVal texto As String, ByVal timeout As Long) As Boolean
        Dim frame As Declaraciones.CANopenFrame
        Dim datos(3) As Byte
        Dim n As Byte
        Select Case tipo
            Case TP_UI8
                n = 1
                datos(0) = Byte.Parse(texto, CultureInfo.InvariantCulture)
            Case TP_UI16, TP_I16
                n = 2
                CopiaVariableNBytes(datos, Long.Parse(texto, CultureInfo.InvariantCulture), 2)
            Case TP_SINGLE
                n = 4
                datos = BitConverter.GetBytes(Single.Parse(texto, CultureInfo.InvariantCulture))
            Case Else
                n = 4
                CopiaVariableNBytes(datos, Long.Parse(texto, CultureInfo.InvariantCulture), 4)
        End Select
        Return CANOPEN_SDO_Write(timeout, node, index, subindex, n, datos, frame)
    End Function
End Module
