' Builds and exchanges extended CAN frames with bootloader devices over the first PCAN USB
' channel, using the PCANBasic Write and Read calls. Command frames carry a one-letter command, a
' 32-bit address and a 16-bit length. Flash data is split into numbered data frames at ID + &H20 +
' index and is closed by an end frame at index 30. Requests that wait for a reply first drain the
' receive queue, then poll for a frame whose ID shares the sender's 64-ID block, stopping on a
' timer started through FormBootLoader.setTimeOut. Higher functions chain these calls into info
' reads, erase, block programming with checksum verification, reset and device searches.
Imports System.IO
Imports BootloaderDC_190iD.Peak.Can.Basic
Imports BootloaderDC_190iD.Peak.Can.Basic.TPCANStatus
Imports BootloaderDC_190iD.Peak.Can.Basic.TPCANMessageType

Module CAN_Functions
    ''' <summary>
    ''' Sends one fixed eight-byte frame to extended ID &amp;H1FFFFFC7 and returns the raw PCANBasic
    ''' status, with no queue drain and no reply wait.
    ''' </summary>
    Public Function WriteFrame()

        Dim msg As TPCANMsg = New TPCANMsg()

        'Instantiate and initialize the TPCANMsg structure for setting filter
        msg.DATA = New Byte(7) {}
        msg.ID = &H1FFFFFC7
        msg.LEN = 8
        msg.DATA(0) = 83
        msg.DATA(1) = 90
        msg.DATA(2) = 0
        msg.DATA(3) = 90
        msg.DATA(4) = 5
        msg.DATA(5) = 0
        msg.DATA(6) = 0
        msg.DATA(7) = 0
        msg.MSGTYPE = PCAN_MESSAGE_EXTENDED
        Return Peak.Can.Basic.PCANBasic.Write(Peak.Can.Basic.PCANBasic.PCAN_USBBUS1, msg)
    End Function

    ''' <summary>
    ''' Packs a command frame. Byte 0 is the first character of cmd, or 0 when cmd is empty. Bytes
    ''' 1–4 hold the address low byte first, bytes 5–6 hold the length low byte first, and byte 7 is
    ''' zero. For example, adr &amp;H08001234 and length 300 give 34 12 00 08 2C 01. Returns True
    ''' only when Write reports PCAN_ERROR_OK.
    ''' </summary>
    Public Function CAN_WriteCMD_Frame(ID As UInt32, cmd As String, adr As Int64, length As UInt32) As Boolean
        Dim msg As TPCANMsg = New TPCANMsg()

        'Instantiate and initialize the TPCANMsg structure for setting filter
        msg.DATA = New Byte(7) {}

        ' Command frames go out with the three low ID bits set, so base &H100 is sent as &H107.
        ' The reply filter clears the low six bits, so this stays inside the accepted block.
        msg.ID = ID Or &H7
        msg.LEN = 8

        If (cmd <> "") Then msg.DATA(0) = Asc(Mid(cmd, 1, 1)) Else msg.DATA(0) = 0
        ' Address bits above bit 31 are dropped, since only four bytes are sent.
        msg.DATA(1) = adr And &HFF
        msg.DATA(2) = (adr >> 8) And &HFF
        msg.DATA(3) = (adr >> 16) And &HFF
        msg.DATA(4) = (adr >> 24) And &HFF
        ' Only the low 16 bits of length are sent, so 300 becomes &H2C then &H01.
        msg.DATA(5) = (length) And &HFFUI
        msg.DATA(6) = (length >> 8) And &HFFUI
        msg.DATA(7) = 0
        msg.MSGTYPE = PCAN_MESSAGE_EXTENDED
        Dim st As Peak.Can.Basic.TPCANStatus
        st = Peak.Can.Basic.PCANBasic.Write(Peak.Can.Basic.PCANBasic.PCAN_USBBUS1, msg)
        If st = PCAN_ERROR_OK Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Sends up to eight payload bytes at ID + &amp;H20 + Position, so base &amp;H100 with frame
    ''' index 3 uses &amp;H123. DataTx needs at least length elements. LEN equals length, so a short
    ''' final frame is sent at its real size.
    ''' </summary>
    Public Function CAN_WriteDATA_Frame(ID As UInt32, Position As UInt32, length As UInt32, ByRef DataTx() As Byte) As Boolean
        Dim msg As New TPCANMsg

        'Instantiate and initialize the TPCANMsg structure for setting filter
        msg.DATA = New Byte(7) {}

        msg.ID = ID + &H20 + (Position)
        msg.LEN = length
        For i As Integer = 0 To length - 1
            msg.DATA(i) = DataTx(i)
        Next
        msg.MSGTYPE = PCAN_MESSAGE_EXTENDED
        Dim st As Peak.Can.Basic.TPCANStatus
        st = Peak.Can.Basic.PCANBasic.Write(Peak.Can.Basic.PCANBasic.PCAN_USBBUS1, msg)
        If st = PCAN_ERROR_OK Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Reads one frame from the USB channel, discards the timestamp and passes back the status (OK,
    ''' queue empty, bus-off and so on) unchanged.
    ''' </summary>
    Private Function ReadCANMessage(ByRef CANMsg As TPCANMsg) As Peak.Can.Basic.TPCANStatus
        Dim rslt As Peak.Can.Basic.TPCANStatus
        Dim tstp As Peak.Can.Basic.TPCANTimestamp

        rslt = Peak.Can.Basic.PCANBasic.Read(Peak.Can.Basic.PCANBasic.PCAN_USBBUS1, CANMsg, tstp)
        Return rslt
    End Function

    ''' <summary>
    ''' Drains stale frames so that an earlier reply is not taken for the next one. Reading stops
    ''' when the queue reports empty, when the bus is off, or when the 2000 ms timer set here
    ''' expires. Callers treat any result other than PCAN_ERROR_QRCVEMPTY as a busy or broken bus.
    ''' </summary>
    Private Function WaitCAN_Bus_Empty() As Peak.Can.Basic.TPCANStatus
        Dim CANMsg As New TPCANMsg

        Dim st As Peak.Can.Basic.TPCANStatus
        FormBootLoader.setTimeOut(2000)
        Do
            ' DoEvents lets window messages, timer ticks included, run during this busy poll. On a
            ' flooded bus the loop ends only when Declaraciones.bTimerTimeout changes.
            Application.DoEvents()
            st = ReadCANMessage(CANMsg)
        Loop Until ((st = PCAN_ERROR_QRCVEMPTY) Or (st = PCAN_ERROR_BUSOFF) Or Declaraciones.bTimerTimeout)
        Return st
    End Function

    ''' <summary>
    ''' Polls the queue until a matching reply arrives, the bus goes off or the timer expires. A
    ''' frame matches when its ID with the low six bits cleared equals ID, so for ID &amp;H100 any
    ''' reply from &amp;H100 to &amp;H13F is taken. For IDs in &amp;H1FFFFFC0..&amp;H1FFFFFFF the ID
    ''' test is skipped and every frame read counts. Non-matching frames are read and dropped.
    ''' </summary>
    Private Function WaitCAN_Bus_Reply(ID As UInt32, ByRef CANMsg As TPCANMsg, Timeout As Int64) As Peak.Can.Basic.TPCANStatus
        Dim st As Peak.Can.Basic.TPCANStatus
        Dim rID As UInt32
        Dim bResponseID As Boolean = False
        Dim bDSID_reply As Boolean

        FormBootLoader.setTimeOut(Timeout)

        If (ID >= &H1FFFFFC0 And ID <= &H1FFFFFFF) Then
            bDSID_reply = True
        Else
            bDSID_reply = False
        End If

        'Filter  CAN packet accourding the ResponseID
        Do
            Application.DoEvents()
            st = ReadCANMessage(CANMsg)
            If st = PCAN_ERROR_OK Then
                rID = CANMsg.ID
                rID = rID And &HFFFFFFC0
                If ID = rID Or bDSID_reply Then bResponseID = True
            End If
        Loop Until (((st = PCAN_ERROR_OK) And bResponseID) Or (st = PCAN_ERROR_BUSOFF) Or Declaraciones.bTimerTimeout)

        ' If the timer expires right after a non-matching frame, this reports "no reply" instead
        ' of OK. The multi-device search stops collecting on any status but OK.
        If ((st = PCAN_ERROR_OK) And Not (bResponseID)) Then st = PCAN_ERROR_QRCVEMPTY

        Return st
    End Function

    ''' <summary>
    ''' Drains the queue once, sends a command frame and copies the eight reply bytes into
    ''' RxDataBytes, which must have at least eight elements. If no reply arrives, RxDataBytes is
    ''' zeroed; if the write fails, it is left as it was. With Reintentar the send-and-wait cycle
    ''' runs up to three times, otherwise once.
    ''' </summary>
    Public Function CAN_SendCAN_Command(ID As UInt32, cmd As String, adr As Int64, length As UInt32, ByRef RxDataBytes() As Byte, Timeout As Int64, Optional Reintentar As Boolean = False) As Boolean
        Dim st As Peak.Can.Basic.TPCANStatus
        Dim CANMsg As New TPCANMsg
        Dim retorno As Boolean
        Dim i As Integer
        Dim intentos As Integer = 0
        ' A busy or bus-off receive queue fails the command before anything is sent.
        If WaitCAN_Bus_Empty() <> PCAN_ERROR_QRCVEMPTY Then Return False

        Do
            If CAN_WriteCMD_Frame(ID, cmd, adr, length) Then
                st = WaitCAN_Bus_Reply(ID, CANMsg, Timeout)
                If st = PCAN_ERROR_OK Then
                    For i = 0 To 7
                        RxDataBytes(i) = CANMsg.DATA(i)
                    Next
                    retorno = True
                Else
                    For i = 0 To 7
                        RxDataBytes(i) = 0
                    Next
                    retorno = False
                End If
            Else
                retorno = False
            End If
            intentos = intentos + 1
        Loop Until (retorno Or (Reintentar = False) Or (intentos >= 3))

        Return retorno
    End Function

    ''' <summary>
    ''' Collects one reply per device answering a single command until the reply wait ends without
    ''' one (empty, bus-off or any other error) or 100 replies arrive; True when one came. CANMsg
    ''' must have room for them.
    ''' </summary>
    Public Function CAN_SendCAN_Command_MultiCell(ID As UInt32, cmd As String, adr As Int64, length As UInt32, ByRef CANMsg() As TPCANMsg, ByRef NumDCells As Integer, Timeout As Int64) As Boolean
        Dim st As Peak.Can.Basic.TPCANStatus

        ' If the first drain ends in bus-off, the interface is reconnected. The second drain must
        ' then find the queue empty, or the search gives up.
        st = WaitCAN_Bus_Empty()
        If (st = PCAN_ERROR_BUSOFF) Then FormBootLoader.TryConnectCANInterface()
        If WaitCAN_Bus_Empty() <> PCAN_ERROR_QRCVEMPTY Then Return False

        NumDCells = 0

        If (CAN_WriteCMD_Frame(ID, cmd, adr, length)) Then
            Do
                ' Each reply lands in the next free slot of CANMsg. Every wait restarts the timer
                ' with Timeout, so collection ends after one Timeout-long silence rather than
                ' after a fixed total time.
                st = WaitCAN_Bus_Reply(ID, CANMsg(NumDCells), Timeout)
                If st = PCAN_ERROR_OK Then
                    NumDCells = NumDCells + 1
                    CAN_SendCAN_Command_MultiCell = True
                Else
                    CAN_SendCAN_Command_MultiCell = (NumDCells > 0)
                End If
                'Trobat dispositiu
            Loop Until (st <> PCAN_ERROR_OK) Or NumDCells >= CAN_MULTIREAD_MAX
        Else
            CAN_SendCAN_Command_MultiCell = False
        End If
    End Function

    ''' <summary>
    ''' Sends one data frame through CAN_WriteDATA_Frame, with Timeout also acting as a switch. When
    ''' Timeout is zero there is no drain and no reply wait, and a successful write alone returns
    ''' True. Any other value drains the queue first, waits that long for a filtered reply, and
    ''' fills or zeroes RxDataBytes as CAN_SendCAN_Command does.
    ''' </summary>
    Public Function CAN_SendCAN_Data(ID As UInt32, Position As Byte, length As UInt32, ByRef TxDataBytes() As Byte, ByRef RxDataBytes() As Byte, Timeout As Int64) As Boolean
        Dim st As Peak.Can.Basic.TPCANStatus
        Dim CANMsg As New TPCANMsg
        Dim i As Integer
        If Timeout Then If WaitCAN_Bus_Empty() <> PCAN_ERROR_QRCVEMPTY Then Return False


        If CAN_WriteDATA_Frame(ID, Position, length, TxDataBytes) Then
            If Timeout Then 'Esperar respuesta
                st = WaitCAN_Bus_Reply(ID, CANMsg, Timeout)
                If st = PCAN_ERROR_OK Then
                    For i = 0 To 7
                        RxDataBytes(i) = CANMsg.DATA(i)
                    Next
                    CAN_SendCAN_Data = True
                Else
                    For i = 0 To 7
                        RxDataBytes(i) = 0
                    Next
                    CAN_SendCAN_Data = False
                End If
            Else
                CAN_SendCAN_Data = True
            End If
        Else
            CAN_SendCAN_Data = False
        End If
    End Function

    ''' <summary>
    ''' Reads the information block with eight "I" commands whose length field carries the sequence
    ''' number 0 to 7, each tried up to three times. Bytes 3–7 of every reply are appended to
    ''' ucBufferComando from index 3, so the eight replies fill indices 3 to 42. DecodeInfoCommand
    ''' then fills the ByRef outputs from that buffer. Any failed step returns False at once.
    ''' </summary>
    Public Function ReadSystemAVInfoCAN(ID As UInt32, ByRef txtSize As String, ByRef txtSoftVer As String, ByRef txtAprovedSoft As String, ByRef txtBootVer As String, ByRef txtHardID As String, ByRef txtIDSoft As String, ByRef bBootRunning As Boolean, ByRef BootSizeSectors As Integer) As Boolean
        Dim i, n As Integer
        Dim CAN_RxData(8) As Byte
        Dim ucBufferComando(50) As Byte
        Dim retorno As Boolean
        Dim BufferSeq As Integer

        'Enviar comando "ReadCMD"
        n = 3
        BufferSeq = 0
        Do
            retorno = CAN_SendCAN_Command(ID, "I", 0, BufferSeq, CAN_RxData, CAN_TIMEOUT_RX, True)
            If retorno = False Then Return False
            For i = 3 To 7
                ucBufferComando(n) = CAN_RxData(i)
                n = n + 1
            Next i
            BufferSeq = BufferSeq + 1
        Loop Until BufferSeq > 7

        ReadSystemAVInfoCAN = DecodeInfoCommand(ucBufferComando, txtSize, txtSoftVer, txtAprovedSoft, txtBootVer, txtHardID, txtIDSoft, bBootRunning, BootSizeSectors)
    End Function

    ''' <summary>
    ''' Sends "F" with address field &amp;H689AA900 + InitialSector and length field NumSectors,
    ''' using the erase timeout. At most two attempts are made. Success needs a reply with "F" in
    ''' byte 0 and 6 in byte 1.
    ''' </summary>
    Public Function EraseFlashSectorsCAN(ID As UInt32, txtMsg As TextBox, InitialSector As Integer, NumSectors As Integer) As Boolean
        Dim cmdstate As Boolean
        Dim cnt As Integer
        Dim bOK As Boolean

        Dim uladreca As Int64
        Dim CAN_RxData(8) As Byte

        uladreca = &H689AA900
        uladreca = uladreca + InitialSector


        cnt = 0
        cmdstate = False
        bOK = False
        While ((cnt < 2) And Not (bOK))
            cmdstate = CAN_SendCAN_Command(ID, "F", uladreca, NumSectors, CAN_RxData, CAN_TIMEOUT_BORRADO_FLASH, False)
            If (cmdstate) Then
                If (CAN_RxData(0) = Asc("F") And CAN_RxData(1) = 6) Then bOK = True
            End If
            cnt = cnt + 1
        End While
        EraseFlashSectorsCAN = bOK
    End Function

    ''' <summary>
    ''' Sends "Z" and builds SNR from reply bytes 2–5, with byte 2 least significant, so bytes 01 02
    ''' 03 04 give &amp;H04030201. Byte 6 becomes DCellSt. Both outputs stay untouched when the
    ''' command fails.
    ''' </summary>
    Public Function ReadSNR_CAN(IDcan As UInt32, ByRef SNR As Int64, ByRef DCellSt As Byte) As Boolean
        Dim ucCanReadBuffer(8) As Byte
        Dim varCnt As Integer
        Dim st As Boolean

        st = CAN_SendCAN_Command(IDcan, "Z", 0, 0, ucCanReadBuffer, CAN_TIMEOUT_RX, False)
        If st = False Then Return False

        SNR = 0

        For varCnt = 5 To 2 Step -1
            SNR = SNR * &H100&
            SNR = SNR + ucCanReadBuffer(varCnt)
        Next varCnt
        DCellSt = ucCanReadBuffer(6)
        ReadSNR_CAN = True
    End Function

    ''' <summary>
    ''' Writes Longitud bytes from file offset Origen to flash address Destino; both values must be
    ''' multiples of 4. A "W" command opens the write, with length field 1 in fast mode and 0
    ''' otherwise. The data then goes in 64-byte chunks through ucSendFlashDataCAN, each chunk tried
    ''' up to three times with a rolling sequence counter. A zero-length block ends write mode.
    ''' disp_count grows with every chunk for the progress shown in txt1.
    ''' </summary>
    Public Function ProgFlashBlockCAN(ID As UInt32, Origen As Int64, Destino As Int64, Longitud As Int64, SeqCounter As Byte, txt1 As TextBox, fs As FileStream, ByRef disp_count As Int64, disp_end As Int64) As comErroresR
        Dim varAdrInici As Int64
        Dim varAdrFi As Int64
        Dim varAdrFitx As Int64
        Dim CAN_RxData(8) As Byte
        Dim msg2 As String
        Dim varCant As Int32
        Dim varCntLect As Int64
        Dim varBuffer1(65) As Byte
        Dim d As Boolean
        Dim i As Integer
        Dim cntr As Integer
        Dim varCm142_longitud As Int64

        On Error GoTo fail
        If Destino Mod 4 Then Return comErroresR.WF_BAD_PARAM
        If Longitud Mod 4 Then Return comErroresR.WF_BAD_PARAM

        varAdrInici = Destino
        varAdrFi = varAdrInici + Longitud
        varAdrFitx = Origen
        If (bFastModeCAN = False) Then
            d = CAN_SendCAN_Command(ID, "W", varAdrInici, 0, CAN_RxData, CAN_TIMEOUT_RX)
        Else
            d = CAN_SendCAN_Command(ID, "W", varAdrInici, 1, CAN_RxData, CAN_TIMEOUT_RX)
        End If
        msg2 = txt1.Text
        If (d) Then
            fs.Seek(varAdrFitx, SeekOrigin.Begin)
            cntr = 0
            While (varAdrInici < varAdrFi)
                ' The progress text is rewritten on the first chunk and then on every eleventh, as
                ' cntr counts down from 10.
                If (cntr = 0) Then
                    txt1.Text = msg2 + "(" + Str(disp_count) + "/" + Str(disp_end) + ")"
                    cntr = 10
                Else
                    cntr = cntr - 1
                End If
                ' The last chunk takes whatever remains, so Longitud 200 gives chunks of 64, 64,
                ' 64 and 8.
                If (varAdrInici + 64 <= varAdrFi) Then
                    varCm142_longitud = 64
                Else
                    varCm142_longitud = varAdrFi - varAdrInici
                End If
                ' Past the end of the file ReadByte gives -1, which pads with &HFF.
                For varCntLect = 0 To varCm142_longitud - 1
                    varBuffer1(varCntLect) = fs.ReadByte And &HFF
                Next varCntLect
                i = 0
                varCant = comResp.RX_NAK
                While (varCant <> comResp.RX_ACK) And (i < 3)
                    i = i + 1
                    varCant = ucSendFlashDataCAN(ID, varBuffer1, varCm142_longitud, SeqCounter, CAN_TIMEOUT_RX)
                    If (varCant <> comResp.RX_ACK) Then FallosRx = FallosRx + 1
                End While

                ' The explicit wrap keeps the Byte counter from overflowing, so 255 is followed by
                ' 0. SeqCounter is passed by value, so only the local copy changes.
                If SeqCounter = 255 Then
                    SeqCounter = 0
                Else
                    SeqCounter = SeqCounter + 1
                End If

                ' After three refused tries the file is closed here, so callers must not read fs
                ' after WF_FAIL.
                If (varCant <> comResp.RX_ACK) Then
                    txt1.Text = msg2 + "(" + Str(disp_count) + "/" + Str(disp_end) + ")"
                    MsgBox(My.Resources.textos.ErrorWriteFlash)
                    fs.Close()
                    txt1.Text = txt1.Text + vbCrLf
                    txt1.Text = txt1.Text + My.Resources.textos.WriteFail + vbCrLf
                    Return comErroresR.WF_FAIL
                End If
                varAdrInici = varAdrInici + varCm142_longitud
                disp_count = disp_count + varCm142_longitud
            End While

            txt1.Text = msg2 + "(" + Str(disp_count) + "/" + Str(disp_end) + ")"
            ' A refused end block only shows a message; the function still reports WF_OK.
            If ucSendFlashDataCAN(ID, varBuffer1, 0, 0, CAN_TIMEOUT_BORRADO_WRITE) <> comResp.RX_ACK Then MsgBox(My.Resources.textos.ErrorExitWriteMode)
            Return comErroresR.WF_OK

        Else
            MsgBox(My.Resources.textos.ConError, MsgBoxStyle.Critical)
            Return comErroresR.WF_TIMEOUT
        End If

        Exit Function

' Any runtime error lands here, shows its text and returns the default value of comErroresR.
fail:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "Error")
    End Function

    ''' <summary>
    ''' Sends a block of up to 240 bytes as a packet. The packet holds a header of 2, &amp;H41, the
    ''' length byte and Counter, then the data, then a 16-bit checksum, high byte first. The packet
    ''' is split into data frames numbered from 0, followed by an end frame at index 30 that must be
    ''' answered with 30 and 6. In normal mode every frame must be answered with its own index and
    ''' 6. In fast mode only the end frame is checked.
    ''' </summary>
    Public Function ucSendFlashDataCAN(ID As UInt32, DataBuffer() As Byte, Longitud As Int64, Counter As Byte, timeout As Int64, Optional Reintentar As Boolean = True) As comResp
        Dim buff_Tx2(250) As Byte
        Dim StructData_Tx(8) As Byte
        Dim StructData_Rx(8) As Byte
        Dim AddrCntr As Int64
        Dim b_OK As Boolean
        Dim BufferCanCnt As Integer
        Dim FrameCnt As Integer
        Dim BytesPendents As Int64
        Dim BytesTras As Integer
        Dim reintentos As Integer
        Dim retorno As comResp
        Dim timeout_CAN As Int64

        On Error GoTo Fail
        If (Longitud > 240) Then Return comResp.RX_BADFORMAT

        ' A zero timeout makes CAN_SendCAN_Data skip both the queue drain and the reply wait.
        If (bFastModeCAN = False) Then timeout_CAN = CAN_TIMEOUT_RX Else timeout_CAN = 0

        buff_Tx2(0) = 2
        buff_Tx2(1) = &H41
        buff_Tx2(2) = Longitud And &HFF&
        buff_Tx2(3) = Counter

        AddrCntr = 0
        For BufferCanCnt = 0 To 3
            AddrCntr = AddrCntr + buff_Tx2(BufferCanCnt)
        Next BufferCanCnt
        For BufferCanCnt = 0 To Longitud - 1
            buff_Tx2(4 + BufferCanCnt) = DataBuffer(BufferCanCnt)
            AddrCntr = AddrCntr + DataBuffer(BufferCanCnt)

        Next BufferCanCnt
        ' The checksum is the sum of header and data bytes plus Longitud + 4. For Longitud 4,
        ' Counter 1 and data 1 2 3 4, the header sums to 72 and the data to 10; adding 8 gives 90,
        ' stored as 00 5A.
        AddrCntr = AddrCntr + Longitud + 4
        buff_Tx2(Longitud + 4) = (AddrCntr And &HFF00) \ 256
        buff_Tx2(Longitud + 5) = AddrCntr And &HFF

        ' Header and checksum add six bytes. Four data bytes therefore make a 10-byte packet sent
        ' as frames of 8 and 2, and 240 bytes make 246, sent as frames 0 to 30.
        BytesPendents = Longitud + 6
        FrameCnt = 0
        Do
            ' Each frame may be sent up to three times when Reintentar is True, and every repeat
            ' adds to CntReintentosCom. FrameCnt and BytesPendents advance only on an accepted
            ' frame, so a repeat resends the same bytes.
            reintentos = 0
            Do
                reintentos = reintentos + 1
                If (reintentos > 1) Then
                    CntReintentosCom = CntReintentosCom + 1
                End If
                If (BytesPendents > 8) Then
                    For BufferCanCnt = 0 To 7
                        StructData_Tx(BufferCanCnt) = buff_Tx2(BufferCanCnt + (8 * FrameCnt))
                    Next BufferCanCnt
                    b_OK = CAN_SendCAN_Data(ID, CByte(FrameCnt), 8, StructData_Tx, StructData_Rx, timeout_CAN)
                    BytesTras = 8
                Else
                    For BufferCanCnt = 0 To BytesPendents - 1
                        StructData_Tx(BufferCanCnt) = buff_Tx2(BufferCanCnt + (8 * FrameCnt))
                    Next BufferCanCnt
                    b_OK = CAN_SendCAN_Data(ID, CByte(FrameCnt), CUInt(BytesPendents), StructData_Tx, StructData_Rx, timeout_CAN)
                    BytesTras = BytesPendents
                End If
                If (b_OK = True) Then
                    If (bFastModeCAN = False) Then
                        If StructData_Rx(0) = FrameCnt And StructData_Rx(1) = 6 Then
                            FrameCnt = FrameCnt + 1
                            BytesPendents = BytesPendents - BytesTras
                            retorno = comResp.RX_ACK
                        Else
                            retorno = comResp.RX_NAK
                        End If
                    Else
                        FrameCnt = FrameCnt + 1
                        BytesPendents = BytesPendents - BytesTras
                        retorno = comResp.RX_ACK
                    End If
                Else
                    retorno = comResp.RX_NAK
                End If
            Loop Until Not (retorno <> comResp.RX_ACK) Or (reintentos >= 3) Or (Not Reintentar)
        Loop Until Not (BytesPendents > 0) Or retorno <> comResp.RX_ACK

        If (BytesPendents = 0) And (retorno = comResp.RX_ACK) Then
            ' The end frame starts with these four fixed bytes; bytes 4–7 keep what the last data
            ' frame left in StructData_Tx.
            StructData_Tx(0) = &HAA
            StructData_Tx(1) = &H55
            StructData_Tx(2) = &H3F
            StructData_Tx(3) = &HF3
            b_OK = CAN_SendCAN_Data(ID, 30, 8, StructData_Tx, StructData_Rx, CAN_TIMEOUT_RX)
            If (b_OK) Then
                If (StructData_Rx(0) = 30) And (StructData_Rx(1) = 6) Then Return comResp.RX_ACK Else Return comResp.RX_NAK
            Else
                Return comResp.RX_NAK
            End If
        Else
            Return comResp.RX_NAK
        End If
        Exit Function
' On a runtime error the last frame result is returned, which can be RX_ACK if the error followed
' an accepted frame.
Fail:
        Return retorno
    End Function

    ''' <summary>
    ''' Reads a device checksum over a flash range in two steps. "C" sends the start address, then
    ''' "L" sends the end address. The checksum comes from the "L" reply, byte 3 high and byte 2
    ''' low, so bytes 34 12 give &amp;H1234. check_recibido is set to 0 on any failed step.
    ''' </summary>
    Public Function ReadFlashBlockChecksumCAN(ID As UInt32, Initial_adr As Int64, End_adr As Int64, ByRef check_recibido As Int64) As Boolean
        Dim BytesRawCmd(8) As Byte
        Dim b_OK As Boolean

        b_OK = CAN_SendCAN_Command(ID, "C", Initial_adr, 0, BytesRawCmd, CAN_TIMEOUT_RX, False)
        If b_OK = False Then
            check_recibido = 0
            Return False
        End If
        b_OK = CAN_SendCAN_Command(ID, "L", End_adr, 0, BytesRawCmd, CAN_TIMEOUT_RX, False)
        If b_OK = False Then
            check_recibido = 0
            Return False
        End If
        Dim check_Calculat As Int64
        check_Calculat = BytesRawCmd(3)
        check_Calculat = check_Calculat * &H100&
        check_Calculat = check_Calculat + BytesRawCmd(2)
        check_recibido = check_Calculat
        Return True
    End Function

    ''' <summary>
    ''' Compares the device checksum of Longitud flash bytes with the CRC16 of the same span of the
    ''' file. Both end addresses are inclusive, so a start of &amp;H1000 with Longitud &amp;H100
    ''' ends at &amp;H10FF. The result is a comErroresV value: a device read failure, a file read
    ''' failure, a mismatch, or OK.
    ''' </summary>
    Public Function VerifyDataWritedCAN(ID As UInt32, fs As FileStream, Adr_IniciFlash As Int64, Adr_IniciFitxer As Int64, Longitud As Int64) As Byte
        Dim FinalAdrReadFlash, FinalAdrReadFile, checkcalculado, check_flash As Int64
        Dim st As Boolean
        FinalAdrReadFlash = (Adr_IniciFlash + Longitud) - 1
        FinalAdrReadFile = (Adr_IniciFitxer + Longitud) - 1
        st = ReadFlashBlockChecksumCAN(ID, Adr_IniciFlash, FinalAdrReadFlash, check_flash)
        If st = False Then Return comErroresV.VF_VISOR_ERROR
        st = CRC16.ReadFileBinBlockCRC16(fs, Adr_IniciFitxer, FinalAdrReadFile, checkcalculado)
        If st = False Then Return comErroresV.VF_FILE_ERROR

        If checkcalculado <> check_flash Then Return comErroresV.VF_VERIF_FAIL

        Return comErroresV.VF_OK
    End Function

    ''' <summary>
    ''' Sends "S" with a fixed address field. Returns True only when the reply has "S" in byte 0 and
    ''' 6 in byte 1.
    ''' </summary>
    Public Function bResetEquipoCAN(ID As UInt32) As Boolean
        Dim BytesRawCmd(8) As Byte
        Dim b_OK As Boolean

        b_OK = CAN_SendCAN_Command(ID, "S", &H55A005A, 0, BytesRawCmd, CAN_TIMEOUT_RX, False)
        If b_OK = False Then Return False
        If BytesRawCmd(0) = Asc("S") And BytesRawCmd(1) = 6 Then Return True Else Return False
    End Function

    ''' <summary>
    ''' Broadcasts an empty command to &amp;H1FFFFFFF, which lies in the top block, so every frame
    ''' received counts as a reply. Replies with an ID above &amp;H800 are stored in DCell_Found
    ''' with the serial from bytes 2–5 and the status from byte 6, decoded as in ReadSNR_CAN.
    ''' Returns the number of replies stored.
    ''' </summary>
    Public Function uiBuscarCelulasCAN(ByRef dcell() As DCELL_INFO) As Integer
        Dim TxMsgR(CAN_MULTIREAD_MAX) As TPCANMsg
        Dim NumDCells As Integer
        Dim i As Integer
        'Enviar comando "ReadCMD"
        CAN_SendCAN_Command_MultiCell(&H1FFFFFFF, "", 0, 0, TxMsgR, NumDCells, CAN_TIMEOUT_RX)
        Dim pos As Integer = 0
        If NumDCells > 0 Then
            For i = 0 To NumDCells
                If TxMsgR(i).ID > &H800 Then
                    DCell_Found(pos).ID = TxMsgR(i).ID
                    DCell_Found(pos).Status = TxMsgR(i).DATA(6)
                    Dim n As Integer
                    Dim valor As UInt32 = 0
                    For n = 5 To 2 Step -1
                        valor = valor * 256
                        valor = valor + TxMsgR(i).DATA(n)
                    Next n
                    DCell_Found(pos).SNR = valor
                    pos = pos + 1
                End If
            Next i
        End If
        Return pos
    End Function

    ''' <summary>
    ''' Clears the heartbeat flags, listens for 2000 ms and counts the nodes marked as heard.
    ''' </summary>
    Public Function uiBuscarCelulaCANOPEN() As Integer
        Dim NumDCells As Integer
        Dim i As Integer

        For i = 1 To CAN_OPEN_MAX_NODES
            Dcell_Heartbeat_Rx(i) = False
        Next i

        WaitCAN_Heartbeat(2000)
        ' Counts the nodes 1 to 127 heard, as the search lists them.
        For i = 1 To 127
            If Dcell_Heartbeat_Rx(i) Then NumDCells = NumDCells + 1
        Next i
        Return NumDCells

    End Function

    ''' <summary>
    ''' Listens for the whole Timeout, using tmrSearch and bTimerSearchTimeout rather than the reply
    ''' timer. Each frame read marks its node number, the low byte of its ID, in Dcell_Heartbeat_Rx
    ''' when that number is below CAN_OPEN_MAX_NODES. Returns True when any frame arrived.
    ''' </summary>
    Private Function WaitCAN_Heartbeat(Timeout As Int64) As Boolean
        Dim st As Peak.Can.Basic.TPCANStatus
        Dim rID As UInt32
        Dim dcellid As Integer
        Dim bPeerHeartbeat As Boolean = False

        Dim CANMsg As New TPCANMsg

        CANMsg.DATA = New Byte(7) {}

        FormBootLoader.setTimeOut(Timeout)
        bTimerSearchTimeout = False
        ' Disabling the timer before setting Interval and enabling it again restarts the search
        ' timer from zero.
        FormBootLoader.tmrSearch.Enabled = False
        FormBootLoader.tmrSearch.Interval = Timeout
        FormBootLoader.tmrSearch.Enabled = True

        Do
            Application.DoEvents()
            st = ReadCANMessage(CANMsg)
            If st = PCAN_ERROR_OK Then
                rID = CANMsg.ID
                dcellid = rID And &HFF
                If dcellid < CAN_OPEN_MAX_NODES Then Dcell_Heartbeat_Rx(dcellid) = True

                bPeerHeartbeat = True
            End If
        Loop Until (bTimerSearchTimeout = True)
        Return bPeerHeartbeat
    End Function

End Module
