' Stand-in for the PCAN-Basic wrapper of the PCAN-USB adapter, which is hardware: only the members
' that the program calls. A frame written is handed to the simulated devices of
' SimulatedDevices.vb, and their answers queue for Read.
Namespace Peak.Can.Basic

    Public Enum TPCANStatus As UInteger
        PCAN_ERROR_OK = &H0
        PCAN_ERROR_BUSOFF = &H10
        PCAN_ERROR_QRCVEMPTY = &H20
        PCAN_ERROR_ILLPARAMVAL = &H8000
    End Enum

    Public Enum TPCANMessageType As Byte
        PCAN_MESSAGE_STANDARD = &H0
        PCAN_MESSAGE_EXTENDED = &H2
    End Enum

    Public Enum TPCANBaudrate As UShort
        PCAN_BAUD_125K = &H31C
    End Enum

    Public Enum TPCANType As Byte
        PCAN_TYPE_ISA = &H1
    End Enum

    Public Structure TPCANMsg
        Public ID As UInteger
        Public MSGTYPE As TPCANMessageType
        Public LEN As Byte
        Public DATA() As Byte
    End Structure

    Public Structure TPCANTimestamp
        Public millis As UInteger
    End Structure

    Public NotInheritable Class PCANBasic
        Public Const PCAN_USBBUS1 As UShort = &H51

        Private Shared Iniciado As Boolean
        Private Shared ReadOnly Cola As New Queue(Of TPCANMsg)
        Private Shared Bus As SimulatedBus

        ''' <summary>
        ''' Opens the channel. The devices on the bus are those of PCAN_STANDIN_DEVICES; they keep
        ''' their state while the variable stays the same.
        ''' </summary>
        Public Shared Function Initialize(ByVal Channel As UShort, ByVal Btr0Btr1 As TPCANBaudrate, ByVal HwType As TPCANType, ByVal IOPort As UInteger, ByVal Interrupt As UShort) As TPCANStatus
            If Channel <> PCAN_USBBUS1 Then Return TPCANStatus.PCAN_ERROR_ILLPARAMVAL
            Dim dispositivos As String = If(Environment.GetEnvironmentVariable("PCAN_STANDIN_DEVICES"), "")
            If Bus Is Nothing OrElse Bus.Lista <> dispositivos Then Bus = New SimulatedBus(dispositivos)
            Cola.Clear()
            Iniciado = True
            Return TPCANStatus.PCAN_ERROR_OK
        End Function

        Public Shared Function Uninitialize(ByVal Channel As UShort) As TPCANStatus
            If Channel <> PCAN_USBBUS1 Then Return TPCANStatus.PCAN_ERROR_ILLPARAMVAL
            Iniciado = False
            Cola.Clear()
            Return TPCANStatus.PCAN_ERROR_OK
        End Function

        ''' <summary>
        ''' Takes the oldest frame of the queue, with its 8 data bytes; an empty queue leaves
        ''' MessageBuffer as it was.
        ''' </summary>
        Public Shared Function Read(ByVal Channel As UShort, ByRef MessageBuffer As TPCANMsg, ByRef TimestampBuffer As TPCANTimestamp) As TPCANStatus
            If Channel <> PCAN_USBBUS1 OrElse Not Iniciado Then Return TPCANStatus.PCAN_ERROR_ILLPARAMVAL
            Bus.Entregar(Nothing, Cola)
            If Cola.Count = 0 Then Return TPCANStatus.PCAN_ERROR_QRCVEMPTY
            MessageBuffer = Cola.Dequeue()
            TimestampBuffer.millis = CUInt(Bus.Milisegundos And UInteger.MaxValue)
            Return TPCANStatus.PCAN_ERROR_OK
        End Function

        Public Shared Function Write(ByVal Channel As UShort, ByRef MessageBuffer As TPCANMsg) As TPCANStatus
            If Channel <> PCAN_USBBUS1 OrElse Not Iniciado Then Return TPCANStatus.PCAN_ERROR_ILLPARAMVAL
            If MessageBuffer.LEN > 8 OrElse (MessageBuffer.LEN > 0 AndAlso MessageBuffer.DATA Is Nothing) Then Return TPCANStatus.PCAN_ERROR_ILLPARAMVAL
            If MessageBuffer.MSGTYPE = TPCANMessageType.PCAN_MESSAGE_STANDARD AndAlso MessageBuffer.ID > &H7FF Then Return TPCANStatus.PCAN_ERROR_ILLPARAMVAL
            If MessageBuffer.ID > &H1FFFFFFF Then Return TPCANStatus.PCAN_ERROR_ILLPARAMVAL
            Dim trama As TPCANMsg = MessageBuffer
            trama.DATA = New Byte(7) {}
            For k As Integer = 0 To MessageBuffer.LEN - 1
                trama.DATA(k) = MessageBuffer.DATA(k)
            Next
            Bus.Entregar(trama, Cola)
            Return TPCANStatus.PCAN_ERROR_OK
        End Function
    End Class

End Namespace
