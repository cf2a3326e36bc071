' Builds, sends and decodes CANopen frames on the PCAN channel m_PcanHandle. SDO requests go to
' COB-ID &H600+node and replies are taken from &H580+node. Both SDO read and write send a request,
' start a timeout on FormBootLoader, then poll PCANBasic.Read until a matching reply arrives, the
' driver returns PCAN_ERROR_ILLPARAMVAL, or the shared flag Declaraciones.bTimerTimeout turns
' True. PrepareSDOMessageToSendCANOPEN packs the 8-byte SDO layout and DecodeRxMsgCANOPEN unpacks
' it. The status-register helpers and DCELL_CANOPEN_EntrarEnBootloader use bReadCANSDO and
' bWriteCANSDO to run a fixed sequence of reads and writes on object &H2A00, subindexes 1 and 2.
Imports BootloaderDC_190iD.Peak.Can.Basic

Module CAN_OPEN_Functions
    ''' <summary>
    ''' Lays out an expedited SDO frame: command byte, 16-bit index low byte first, subindex, then
    ''' four data bytes, so Data needs at least four elements.
    ''' </summary>
    Public Function PrepareSDOMessageToSendCANOPEN(COB_ID As Long, cmdByte As Integer, index As Long, subindex As Integer, Data As Byte()) As TPCANMsg
        Dim ff As TPCANMsg

        ff = New TPCANMsg
        ff.DATA = New Byte(7) {}

        ff.ID = COB_ID
        ff.MSGTYPE = TPCANMessageType.PCAN_MESSAGE_STANDARD
        ff.LEN = 8
        ff.DATA(0) = cmdByte
        ff.DATA(1) = index And 255
        ' The high byte must fit in a Byte, so index is limited to &HFFFF; for example &H2A00
        ' gives DATA(1)=0 and DATA(2)=&H2A.
        ff.DATA(2) = index \ 256
        ff.DATA(3) = subindex

        For x = 4 To 7
            ff.DATA(x) = Data(x - 4)
        Next

        Return (ff)

    End Function

    ''' <summary>
    ''' Reverses the SDO layout of PrepareSDOMessageToSendCANOPEN and copies the four payload bytes
    ''' into a fresh array, so the result does not share the received buffer.
    ''' </summary>
    Public Function DecodeRxMsgCANOPEN(CAN_RxFrame As TPCANMsg) As Declaraciones.CANopenFrame
        Dim f As Declaraciones.CANopenFrame
        f = New Declaraciones.CANopenFrame
        f.Data = New Byte(3) {}

        f.COB_ID = CAN_RxFrame.ID
        f.cmdByte = CAN_RxFrame.DATA(0)
        ' Rebuilds the little-endian index: DATA(2)=&H2A and DATA(1)=&H00 give &H2A00.
        f.index = CAN_RxFrame.DATA(2)
        f.index = f.index * 256
        f.index = f.index + CAN_RxFrame.DATA(1)
        f.subindex = CAN_RxFrame.DATA(3)


        For icount = 0 To 3
            f.Data(icount) = CAN_RxFrame.DATA(4 + icount)
        Next
        DecodeRxMsgCANOPEN = f

    End Function


    Public Function CAN_SendRPDOFunction(Node As Byte, NdataBytes As Integer, dataTx As Declaraciones.ByteBuffer8) As Boolean
        Dim Result As Long

        Dim tx_can_msg As TPCANMsg
        Dim COBID As Long

        ' 512 is &H200, the CANopen base COB-ID of the first receive PDO, so node 5 sends on
        ' &H205.
        COBID = 512 + Node


        tx_can_msg.ID = COBID
        ' LEN limits what goes on the bus, but all eight bytes are copied, so dataTx.Data must
        ' hold eight entries.
        tx_can_msg.LEN = NdataBytes
        tx_can_msg.MSGTYPE = TPCANMessageType.PCAN_MESSAGE_STANDARD
        tx_can_msg.DATA = New Byte(7) {}

        For i = 0 To 7
            tx_can_msg.DATA(i) = dataTx.Data(i)
        Next i

        Result = PCANBasic.Write(m_PcanHandle, tx_can_msg)


        If Result = TPCANStatus.PCAN_ERROR_OK Then
            CAN_SendRPDOFunction = True
        Else
            CAN_SendRPDOFunction = False
        End If

    End Function

    ''' <summary>
    ''' Sends one SDO request with a zero payload and, only when the driver accepts it, starts the
    ''' receive timeout that the callers' polling loops watch.
    ''' </summary>
    Public Function CAN_SendSDOFunction(timeout As Long, Node As Byte, cmdByte As Integer, index As Long, subindex As Integer) As Boolean
        Dim Result As Long
        ' Declares five zero bytes; the frame uses the first four.
        Dim Data(4) As Byte

        Dim tx_can_msg As TPCANMsg
        Dim COBID As Long

        ' 1536 is &H600, the client-to-server SDO COB-ID base.
        COBID = 1536 + Node

        tx_can_msg = PrepareSDOMessageToSendCANOPEN(COBID, cmdByte, index, subindex, Data)
        Result = PCANBasic.Write(m_PcanHandle, tx_can_msg)


        If Result = TPCANStatus.PCAN_ERROR_OK Then

            CAN_SendSDOFunction = True
            FormBootLoader.setTimeOut(timeout)
        Else
            CAN_SendSDOFunction = False
        End If

    End Function

    ''' <summary>
    ''' Performs an expedited SDO upload and leaves the decoded reply in RxFrame, returning True
    ''' only for a reply from &amp;H580+node echoing the requested index and subindex.
    ''' </summary>
    Public Function CANOPEN_SDO_Read(Node As Byte, index As Long, subindex As Integer, ByRef RxFrame As Declaraciones.CANopenFrame) As Boolean

        Dim cmdByte As Integer
        Dim Result As Long
        Dim rx_can_msg As TPCANMsg
        Dim NodeToCheck As Long


        Dim l_pCANTimeStamp As TPCANTimestamp

        Dim SalirPorTimeOut As Boolean
        Dim RecibidoCorrectemente As Boolean

        ' &H40 is the CANopen initiate-upload request.
        cmdByte = &H40

        If (CAN_SendSDOFunction(Declaraciones.READ_TIMEOUT_NORMAL, Node, cmdByte, index, subindex) = True) Then
            rx_can_msg = New TPCANMsg
            rx_can_msg.ID = 0
            SalirPorTimeOut = False
            RecibidoCorrectemente = False

            NodeToCheck = &H580 + Node
            Do

                Result = PCANBasic.Read(m_PcanHandle, rx_can_msg, l_pCANTimeStamp)


                ' Read also returns other codes, such as an empty queue; those keep the loop
                ' polling, and only this code ends it early.
                If Result = TPCANStatus.PCAN_ERROR_ILLPARAMVAL Then
                    SalirPorTimeOut = True
                    Exit Do
                End If

                ' Replies from other nodes, or from this node for another object, are skipped and
                ' polling continues.
                If rx_can_msg.ID = NodeToCheck Then
                    RxFrame = DecodeRxMsgCANOPEN(rx_can_msg)
                    If RxFrame.index = index And RxFrame.subindex = subindex Then
                        RecibidoCorrectemente = True
                    End If
                End If
                ' Lets the UI and timers run so that bTimerTimeout can change while this loop
                ' spins.
                Application.DoEvents()

                'si salta el timeout 
                If (Declaraciones.bTimerTimeout = True) Then
                    SalirPorTimeOut = True
                    Exit Do
                End If

            Loop While RecibidoCorrectemente = False

            If SalirPorTimeOut = True Then
                CANOPEN_SDO_Read = False
            Else
                ' The frame is decoded again from the last message read and its index and subindex
                ' are checked once more before success is reported.
                RxFrame = DecodeRxMsgCANOPEN(rx_can_msg)
                CANOPEN_SDO_Read = True
                If RxFrame.index <> index Then
                    CANOPEN_SDO_Read = False
                End If
                If RxFrame.subindex <> subindex Then
                    CANOPEN_SDO_Read = False
                End If
            End If
        Else
            CANOPEN_SDO_Read = False
        End If

    End Function

    ''' <summary>
    ''' Performs an expedited SDO download of Ndata bytes (1 to 4) and waits for the node's download
    ''' response.
    ''' </summary>
    Public Function CANOPEN_SDO_Write(timeout As Long, Node As Byte, index As Long, subindex As Integer, Ndata As Byte, ByRef dataTx() As Byte, ByRef RxFrame As Declaraciones.CANopenFrame) As Boolean
        Dim Result As Long
        Dim tx_can_msg As TPCANMsg
        Dim COBID As Long
        Dim NodeCheck As Long
        Dim l_pCANTimeStamp As TPCANTimestamp
        Dim SalirPorTimeOut As Boolean
        Dim RecibidoCorrectemente As Boolean
        Dim Data(3) As Byte
        Dim cmdByte As Integer

        COBID = 1536 + Node

        cmdByte = &H20
        ' number of data that will not be used (A partir de CiA se le manda una longitud en el comando) 
        Dim Shift As Integer
        ' Encodes the count of unused bytes in bits 2 and 3: Ndata=2 gives (4-2)*4=8, so the
        ' command is &H20 Or 8 Or 3 = &H2B; Ndata=4 gives &H23.
        Shift = (4 - Ndata)
        Shift = Shift * 4
        cmdByte = cmdByte Or Shift
        cmdByte = cmdByte Or &H3 'size indicated

        ' dataTx must hold at least four bytes even when Ndata is smaller; the unused ones are
        ' sent as they are.
        Data(0) = dataTx(0)
        Data(1) = dataTx(1)
        Data(2) = dataTx(2)
        Data(3) = dataTx(3)

        tx_can_msg = PrepareSDOMessageToSendCANOPEN(COBID, cmdByte, index, subindex, Data)
        Result = PCANBasic.Write(m_PcanHandle, tx_can_msg)

        If (Result = TPCANStatus.PCAN_ERROR_OK) Then

            CANOPEN_SDO_Write = True
            'Iniciamos el timeout de recepcion !!
            FormBootLoader.setTimeOut(timeout)
        Else
            CANOPEN_SDO_Write = False
            Exit Function
        End If

        ' The same message variable is reused to receive the reply.
        tx_can_msg.ID = 0

        SalirPorTimeOut = False
        RecibidoCorrectemente = False


        NodeCheck = &H580 + Node
        Do

            Result = PCANBasic.Read(m_PcanHandle, tx_can_msg, l_pCANTimeStamp)


            If Result = TPCANStatus.PCAN_ERROR_ILLPARAMVAL Then
                SalirPorTimeOut = True

                Exit Do
            End If

            ' Unlike the read loop, any frame from &H580+node ends the wait; the command, index
            ' and subindex are checked only afterwards.
            If tx_can_msg.ID = NodeCheck Then
                RecibidoCorrectemente = True
            End If
            Application.DoEvents()

            'si salta el timeout 
            If (Declaraciones.bTimerTimeout = True) Then
                SalirPorTimeOut = True
                Exit Do
            End If

        Loop While (RecibidoCorrectemente = False)

        If SalirPorTimeOut = True Then
            CANOPEN_SDO_Write = False
        Else

            RxFrame = DecodeRxMsgCANOPEN(tx_can_msg)

            CANOPEN_SDO_Write = True

            ' &H60 is the CANopen download-response command; anything else, including an abort,
            ' makes the write fail.
            If RxFrame.cmdByte <> &H60 Then
                CANOPEN_SDO_Write = False
            End If

            If RxFrame.index <> index Then
                CANOPEN_SDO_Write = False
            End If
            If RxFrame.subindex <> subindex Then
                CANOPEN_SDO_Write = False
            End If


        End If


    End Function

    ''' <summary>
    ''' NMT frames use COB-ID 0 with the command in byte 0 and the target node in byte 1; in
    ''' CANopen, node 0 addresses every node.
    ''' </summary>
    Public Function CANOPEN_NMT_Write(Node As Byte, cmd As Byte) As Boolean
        Dim Result As Long
        Dim tx_can_msg As TPCANMsg

        tx_can_msg.ID = 0
        tx_can_msg.LEN = 2
        tx_can_msg.DATA = New Byte(7) {}

        tx_can_msg.DATA(0) = cmd
        tx_can_msg.DATA(1) = Node

        Result = PCANBasic.Write(m_PcanHandle, tx_can_msg)

        If Result = TPCANStatus.PCAN_ERROR_OK Then
            CANOPEN_NMT_Write = True
        Else
            CANOPEN_NMT_Write = False
        End If


    End Function


    ''' <summary>
    ''' Makes at most two attempts to write value to &amp;H2A00 subindex 1 as UI32, stopping at the
    ''' first success.
    ''' </summary>
    Private Function bWriteMSStatusRegister(id As Integer, value As Integer) As Boolean

        Dim Cont1 As Integer
        Dim bWrite As Boolean

        Cont1 = 0
        bWrite = False

        Do
            If (bWriteCANSDO(id, &H2A00, 1, Declaraciones.TP_UI32, value.ToString, Declaraciones.WRITE_TIMEOUT_NORMAL) = True) Then
                bWrite = True
            End If
            Cont1 += 1
        Loop While (Cont1 < 2) And (bWrite = False)


        Return bWrite
    End Function

    ''' <summary>
    ''' Makes at most two attempts to read subindex 1 of &amp;H2A00, and gives -1 when both fail.
    ''' </summary>
    Private Function bReadMSStatusRegister(id As Integer) As Integer
        Dim ReadString As String
        Dim Cont1 As Integer
        Dim bRead As Boolean

        ReadString = ""

        Cont1 = 0
        bRead = False

        Do
            If (bReadCANSDO(id, &H2A00, 1, Declaraciones.TP_UI32, ReadString) = True) Then
                bRead = True
            End If
            Cont1 += 1
        Loop While (Cont1 < 2) And (bRead = False)

        'Lee el registro de estado
        If Not bRead Then Return -1
        ' Val turns the returned text into a number.
        Return Val(ReadString)

    End Function

    ''' <summary>
    ''' Runs a fixed handshake on &amp;H2A00: clear the status register, request unlock, answer the
    ''' value read from subindex 2 with a transformed value, then write 3 and 6 to the status
    ''' register.
    ''' </summary>
    Public Function DCELL_CANOPEN_EntrarEnBootloader(id As Integer) As Boolean

        Dim code() As Byte
        Dim frec As Long
        Dim Responsetimecount As Integer
        Dim ReadString As String
        Dim jj As Integer

        ReadString = ""

        code = New Byte(4) {}

        'Reset de registro de control
        jj = bReadMSStatusRegister(id)

        ' A failed read gives -1, which is also not 0, so a reset is attempted in that case too.
        If (jj <> 0) Then
            bWriteMSStatusRegister(id, 0)
            System.Threading.Thread.Sleep(50)
        End If

        'Se comprueba que el registro de estado está a 0 (reset)
        jj = bReadMSStatusRegister(id)

        ' Gives up unless the register reads exactly 0 after the reset.
        If (jj <> 0) Then Return False


        'Entra en modo desbloqueo para escritura.
        bWriteMSStatusRegister(id, 1)

        'Check if the unlock process is successful
        Responsetimecount = 0

        ' Polls at most twice, 5 ms apart, stopping early when the register reads 2; the code
        ' reads subindex 2 whatever the poll ends with.
        Do
            jj = bReadMSStatusRegister(id)
            System.Threading.Thread.Sleep(5)
            Responsetimecount += 1
        Loop While (Responsetimecount < 2) And (jj <> 2)

        ' Subindex 2 supplies the value that is transformed and written back below.
        If Not bReadCANSDO(id, &H2A00, 2, Declaraciones.TP_UI32, ReadString) Then

            Return (False)

        End If

        'KEY
        SDO_Functions.CopiaVariableNBytes(code, Val(ReadString), 4)
        ' Each of the four bytes is XORed with a fixed mask, and the second pass with &H80
        ' combines with the first into one fixed mask per byte.
        code(3) = code(3) Xor &H40
        code(2) = code(2) Xor &H58
        code(1) = code(1) Xor &H33
        code(0) = code(0) Xor &H6E

        code(3) = code(3) Xor &H80
        code(2) = code(2) Xor &H80
        code(1) = code(1) Xor &H80
        code(0) = code(0) Xor &H80

        ' Packs the four transformed bytes back into a number, which is sent as decimal text.
        SDO_Functions.CopiaMemoriaNBytes(frec, code, 4)

        'Envia el código para ejecutar la llave en la DC
        If Not bWriteCANSDO(id, &H2A00, 2, Declaraciones.TP_UI32, frec.ToString, 100) Then

            Return (False)

        End If

        ' The status is read 5 ms later, and only the value 5 counts as a failure.
        bWriteMSStatusRegister(id, 3)

        System.Threading.Thread.Sleep(5)
        jj = bReadMSStatusRegister(id)

        If jj = 5 Then

            Return (False)

        End If


        ' The final write is followed by a 100 ms pause before True is returned.
        bWriteMSStatusRegister(id, 6)
        System.Threading.Thread.Sleep(100)


        Return (True)

    End Function

End Module
