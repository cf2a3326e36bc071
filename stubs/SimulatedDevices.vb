' Stand-in for the 190iD devices on the CAN bus, which are hardware. PCAN_STANDIN_DEVICES lists
' them, comma-separated: "SNR" is a device whose bootloader runs, "SNR@NODE" one that runs its
' application as CANopen node NODE. Each answers, from its own flash and registers, what the
' program's CAN code sends: the bootloader's commands and data frames on its 29-bit ids, and
' CANopen heartbeats and SDOs on the standard ids.
Namespace Peak.Can.Basic

    Friend Class SimulatedBus
        Friend ReadOnly Lista As String
        Private ReadOnly Dispositivos As New List(Of SimulatedDevice)
        Private Shared ReadOnly Reloj As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()

        Friend Sub New(ByVal lista As String)
            Me.Lista = lista
            For Each elemento As String In lista.Split(","c)
                If elemento.Trim() = "" Then Continue For
                Dim partes() As String = elemento.Trim().Split("@"c)
                Dim nodo As Integer = If(partes.Length > 1, Integer.Parse(partes(1)), 0)
                Dispositivos.Add(New SimulatedDevice(UInteger.Parse(partes(0)), nodo))
            Next
        End Sub

        Friend ReadOnly Property Milisegundos() As Long
            Get
                Return Reloj.ElapsedMilliseconds
            End Get
        End Property

        ''' <summary>
        ''' Queues the heartbeats that are due, then hands the frame (if any) to every device and
        ''' queues their answers.
        ''' </summary>
        Friend Sub Entregar(ByVal trama As TPCANMsg?, ByVal cola As Queue(Of TPCANMsg))
            For Each dispositivo As SimulatedDevice In Dispositivos
                dispositivo.Heartbeat(Milisegundos, cola)
            Next
            If trama.HasValue Then
                For Each dispositivo As SimulatedDevice In Dispositivos
                    dispositivo.Recibir(trama.Value, cola)
                Next
            End If
        End Sub
    End Class

    Friend Class SimulatedDevice
        Private Const InicioFlash As Long = &H8000000
        Private Const TamañoSector As Integer = 2048
        Private Const Sectores As Integer = 128
        Private Const SectoresBoot As Integer = 12
        Private Const ACK As Byte = 6
        Private Const NAK As Byte = 21

        Private ReadOnly Snr As UInteger
        Private ReadOnly Nodo As Integer
        Private ReadOnly IdBase As UInteger
        Private ReadOnly Flash(Sectores * TamañoSector - 1) As Byte
        Private ReadOnly Info(39) As Byte
        Private ReadOnly Paquete(255) As Byte
        Private BootloaderActivo As Boolean
        Private ProximoHeartbeat As Long
        Private InicioRango As Long
        Private DireccionEscritura As Long
        Private EscrituraAbierta As Boolean
        Private EscrituraRapida As Boolean
        Private LongitudPaquete As Integer
        Private Estado As UInteger
        Private Reto As UInteger
        Private Clave As UInteger
        Private Shared ReadOnly Azar As New Random()

        Friend Sub New(ByVal snr As UInteger, ByVal nodo As Integer)
            Me.Snr = snr
            Me.Nodo = nodo
            IdBase = snr * 64UI
            BootloaderActivo = (nodo = 0)
            For k As Integer = 0 To Flash.Length - 1
                Flash(k) = &HFF
            Next
            ' The info block of the "I" command, from buffer index 3 on: size in KiB, software
            ' version, approved version, boot version, hardware id, software id, boot running and
            ' the bootloader's size in sectors.
            Dim textos As String = (Flash.Length \ 1024).ToString("0000") & "01.02.03" & "01.02.00" & "0105" & "CN00" & "0190"
            For k As Integer = 0 To textos.Length - 1
                Info(k) = CByte(AscW(textos(k)))
            Next
            Info(32) = 1
            Info(33) = SectoresBoot
        End Sub

        Friend Sub Heartbeat(ByVal ahora As Long, ByVal cola As Queue(Of TPCANMsg))
            If BootloaderActivo OrElse ahora < ProximoHeartbeat Then Return
            ProximoHeartbeat = ahora + 500
            ' Byte 5 is the CANopen operational state. This stub sends it every 500 ms and never
            ' changes it, because it takes no NMT frames on id 0. A CANopen node, which this
            ' device is when it runs its application, first sends a boot-up heartbeat of 0 and
            ' then follows NMT start, stop and pre-operational commands.
            Dim trama As New TPCANMsg With {.ID = CUInt(&H700 + Nodo), .MSGTYPE = TPCANMessageType.PCAN_MESSAGE_STANDARD, .LEN = 1, .DATA = New Byte(7) {}}
            trama.DATA(0) = 5
            cola.Enqueue(trama)
        End Sub

        Friend Sub Recibir(ByVal trama As TPCANMsg, ByVal cola As Queue(Of TPCANMsg))
            If trama.MSGTYPE = TPCANMessageType.PCAN_MESSAGE_EXTENDED Then
                If Not BootloaderActivo Then Return
                If trama.ID = &H1FFFFFFFUI OrElse trama.ID = IdBase + 7 Then
                    Comando(trama, cola)
                ElseIf trama.ID >= IdBase + &H20 AndAlso trama.ID <= IdBase + &H20 + 30 Then
                    DatosFlash(CInt(trama.ID - IdBase - &H20), trama, cola)
                End If
            ElseIf Not BootloaderActivo AndAlso trama.ID = &H600 + Nodo Then
                Sdo(trama, cola)
            End If
        End Sub

        Private Sub Responder(ByVal cola As Queue(Of TPCANMsg), ByVal ParamArray datos() As Byte)
            Dim trama As New TPCANMsg With {.ID = IdBase, .MSGTYPE = TPCANMessageType.PCAN_MESSAGE_EXTENDED, .LEN = 8, .DATA = New Byte(7) {}}
            Array.Copy(datos, trama.DATA, datos.Length)
            cola.Enqueue(trama)
        End Sub

        Private Sub Comando(ByVal trama As TPCANMsg, ByVal cola As Queue(Of TPCANMsg))
            Dim letra As Byte = trama.DATA(0)
            Dim direccion As Long = BitConverter.ToUInt32(trama.DATA, 1)
            Dim longitud As Integer = trama.DATA(5) + 256 * trama.DATA(6)
            Dim s() As Byte = BitConverter.GetBytes(Snr)
            Select Case Chr(letra)
                Case Chr(0), "Z"
                    Responder(cola, letra, ACK, s(0), s(1), s(2), s(3), 1)
                Case "I"
                    If longitud > 7 Then
                        Responder(cola, letra, NAK)
                    Else
                        Dim k As Integer = 5 * longitud
                        Responder(cola, letra, ACK, 0, Info(k), Info(k + 1), Info(k + 2), Info(k + 3), Info(k + 4))
                    End If
                Case "F"
                    Dim sector As Long = direccion - &H689AA900
                    If sector < SectoresBoot OrElse sector + longitud > Sectores Then
                        Responder(cola, letra, NAK)
                    Else
                        For k As Long = sector * TamañoSector To (sector + longitud) * TamañoSector - 1
                            Flash(CInt(k)) = &HFF
                        Next
                        Responder(cola, letra, ACK)
                    End If
                Case "W"
                    EscrituraAbierta = EnFlash(direccion)
                    DireccionEscritura = direccion
                    EscrituraRapida = (longitud = 1)
                    Responder(cola, letra, If(EscrituraAbierta, ACK, NAK))
                Case "C"
                    InicioRango = direccion
                    Responder(cola, letra, If(EnFlash(direccion), ACK, NAK))
                Case "L"
                    If Not EnFlash(InicioRango) OrElse Not EnFlash(direccion) OrElse direccion < InicioRango Then
                        Responder(cola, letra, NAK)
                    Else
                        Dim crc As Integer = Crc16(CInt(InicioRango - InicioFlash), CInt(direccion - InicioFlash))
                        Responder(cola, letra, ACK, CByte(crc And &HFF), CByte(crc >> 8))
                    End If
                Case "S"
                    If direccion <> &H55A005A Then
                        Responder(cola, letra, NAK)
                    Else
                        Responder(cola, letra, ACK)
                        EscrituraAbierta = False
                        If Nodo > 0 Then
                            BootloaderActivo = False
                            Estado = 0
                            ProximoHeartbeat = 0
                        End If
                    End If
                Case Else
                    Responder(cola, letra, NAK)
            End Select
        End Sub

        Private Function EnFlash(ByVal direccion As Long) As Boolean
            Return direccion >= InicioFlash AndAlso direccion < InicioFlash + Flash.Length
        End Function

        ''' <summary>
        ''' CRC-16 of the flash bytes from primero to ultimo: start &amp;HFFFF, reflected polynomial
        ''' &amp;HA001.
        ''' </summary>
        Private Function Crc16(ByVal primero As Integer, ByVal ultimo As Integer) As Integer
            Dim crc As Integer = &HFFFF
            For k As Integer = primero To ultimo
                crc = crc Xor Flash(k)
                For bit As Integer = 1 To 8
                    If (crc And 1) <> 0 Then crc = (crc >> 1) Xor &HA001 Else crc >>= 1
                Next
            Next
            Return crc
        End Function

        ''' <summary>
        ''' Frames 0 to 29 carry a packet: 2, &amp;H41, length, counter, data, 16-bit sum high byte
        ''' first. Frame 30 closes it: the data are written at the write address when the sum is
        ''' right and the flash there is erased; a length of 0 ends the write.
        ''' </summary>
        Private Sub DatosFlash(ByVal posicion As Integer, ByVal trama As TPCANMsg, ByVal cola As Queue(Of TPCANMsg))
            If posicion < 30 Then
                If posicion = 0 Then LongitudPaquete = 0
                Array.Copy(trama.DATA, 0, Paquete, 8 * posicion, trama.LEN)
                LongitudPaquete = Math.Max(LongitudPaquete, 8 * posicion + trama.LEN)
                If Not EscrituraRapida Then Responder(cola, CByte(posicion), ACK)
            Else
                Responder(cola, 30, If(EscribirPaquete(), ACK, NAK))
            End If
        End Sub

        Private Function EscribirPaquete() As Boolean
            Dim n As Integer = Paquete(2)
            If Not EscrituraAbierta OrElse LongitudPaquete < n + 6 OrElse Paquete(0) <> 2 OrElse Paquete(1) <> &H41 Then Return False
            Dim suma As Integer = n + 4
            For k As Integer = 0 To n + 3
                suma += Paquete(k)
            Next
            If (suma And &HFFFF) <> Paquete(n + 4) * 256 + Paquete(n + 5) Then Return False
            If n = 0 Then
                EscrituraAbierta = False
                Return True
            End If
            Dim inicio As Long = DireccionEscritura - InicioFlash
            If inicio < SectoresBoot * TamañoSector OrElse inicio + n > Flash.Length Then Return False
            For k As Integer = 0 To n - 1
                If Flash(CInt(inicio) + k) <> &HFF Then Return False
            Next
            Array.Copy(Paquete, 4, Flash, inicio, n)
            DireccionEscritura += n
            Return True
        End Function

        ''' <summary>
        ''' Expedited SDOs: &amp;H2100 subindex 1 the SNR and 3 the software version; &amp;H2A00
        ''' subindex 1 the status of the unlock and 2 its challenge and answer.
        ''' </summary>
        Private Sub Sdo(ByVal trama As TPCANMsg, ByVal cola As Queue(Of TPCANMsg))
            Dim indice As Integer = trama.DATA(1) + 256 * trama.DATA(2)
            Dim subindice As Byte = trama.DATA(3)
            Dim valor As UInteger = BitConverter.ToUInt32(trama.DATA, 4)
            Dim descarga As Boolean = (trama.DATA(0) = &H23 OrElse trama.DATA(0) = &H2B OrElse trama.DATA(0) = &H2F) AndAlso indice = &H2A00
            Dim respuesta As Byte = &H60
            If trama.DATA(0) = &H40 Then
                respuesta = &H43
                If indice = &H2100 AndAlso subindice = 1 Then
                    valor = Snr
                ElseIf indice = &H2100 AndAlso subindice = 3 Then
                    valor = &H30313032UI
                ElseIf indice = &H2A00 AndAlso subindice = 1 Then
                    valor = Estado
                ElseIf indice = &H2A00 AndAlso subindice = 2 Then
                    valor = Clave
                Else
                    respuesta = &H80
                End If
            ElseIf descarga AndAlso subindice = 1 Then
                Select Case valor
                    Case 0
                        Estado = 0
                    Case 1
                        Reto = CUInt(Azar.Next(0, Integer.MaxValue))
                        Clave = Reto
                        Estado = 2
                    Case 3
                        Estado = If(Estado = 2 AndAlso Clave = (Reto Xor &HC0D8B3EEUI), 4UI, 5UI)
                    Case 6
                        If Estado = 4 Then BootloaderActivo = True
                End Select
            ElseIf descarga AndAlso subindice = 2 Then
                Clave = valor
            Else
                respuesta = &H80
            End If
            If respuesta = &H60 Then valor = 0
            ' &H6020000 is the CANopen abort code for an object that does not exist. This stub
            ' sends it for every refused request, including unknown command bytes and writes to
            ' other objects. A CANopen node answers those with their own abort codes.
            If respuesta = &H80 Then valor = &H6020000
            Dim v() As Byte = BitConverter.GetBytes(valor)
            Dim r As New TPCANMsg With {.ID = CUInt(&H580 + Nodo), .MSGTYPE = TPCANMessageType.PCAN_MESSAGE_STANDARD, .LEN = 8, .DATA = New Byte(7) {}}
            r.DATA(0) = respuesta
            r.DATA(1) = trama.DATA(1)
            r.DATA(2) = trama.DATA(2)
            r.DATA(3) = subindice
            Array.Copy(v, 0, r.DATA, 4, 4)
            cola.Enqueue(r)
        End Sub
    End Class

End Namespace
