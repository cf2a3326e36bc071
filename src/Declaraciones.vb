Imports System.Threading.Thread
Imports System.io


Module Declaraciones


    Public Const NombreEquipo As String = "190iD " 'No cambiar porque si se tiene que actualizar no reconoce el archivo
    Public Const NombrePrograma As String = "190iD " 'No cambiar porque si se tiene que actualizar no reconoce el archivo

    '----------------------------------------------------------------------------
    'Canviar el nombre del fitxer destí on es carrega el programa al visor. (FW)
    Public DirectoriPrograma As String
    '----------------------------------------------------------------------------

    'Canviar ja que no es canvia el programa amb el bootloader. (DC).
    Public DireccionCargaPrograma As Long


    '-------------Declaracion de variables

    Public enComm_System As comTYPE 'Tipo de conexion

    '-------------Declaracion de Contantes de ID's, Prg Fijo y de Estados

    Public Const ID_KE04 As Integer = 1031


    ' ACK'S
    Public Const CnCommACK As String = "ACK"
    Public Const CnCommNACK As String = "NACK"
    Public Const CnCommRESP As String = "RESP"
    Public Const CnCommWAIT As String = "W"

    Public FallosRx As Integer

    'End of Frame Kinetis
    Public EndOfFrameKinetisBootMode As Boolean

    ' COMUNICACION

    Public Const CONEXION_CAN As String = "CAN"
    Public Const CONEXION_SERIAL As String = "SERIAL"

    Public strStringRx As String 'String de Rx objetos varios


    Public Response As String 'String Rx
    Public CntReintentosCom As Integer
    Public bFastModeCAN As Boolean

    'CANOPEN
    'Estructura to keep info of dcell found in the network
    Public Structure DCELL_INFO
        Dim ID As ULong
        Dim SNR As UInteger
        Dim Status As Byte
        Dim Selected As Boolean
    End Structure
    ''' <summary>
    ''' Sized with CAN_MULTIREAD_MAX (100), so each of these two arrays holds 101 entries, indexes 0
    ''' to 100. The heartbeat array holds 129 entries, indexes 0 to 128, so a node number up to 128
    ''' can index it directly.
    ''' </summary>
    Public DCell_Found() As DCELL_INFO = New DCELL_INFO(CAN_MULTIREAD_MAX) {}
    Public DCell_Checked() As Boolean = New Boolean(CAN_MULTIREAD_MAX) {}
    Public Dcell_Heartbeat_Rx() As Boolean = New Boolean(CAN_OPEN_MAX_NODES) {}

    Public bTimerTimeout As Boolean
    Public bTimerSearchTimeout As Boolean

    ''' <summary>
    ''' These enums start at 1, so a variable left at its default of 0 matches none of their
    ''' members. CAN_Status starts at 0, so its default is CANST_STOP.
    ''' </summary>
    Enum comErroresV
        VF_OK = 1
        VF_VERIF_FAIL
        VF_VISOR_ERROR
        VF_FILE_ERROR
    End Enum

    Enum comErroresR
        WF_OK = 1
        WF_FAIL
        WF_TIMEOUT
        WF_BAD_PARAM
    End Enum

    Enum comResp
        RX_ACK = 1
        RX_NAK
        RX_TIMEOUT
        RX_BADCHECKSUM
        RX_BADFORMAT
    End Enum

    Enum comTYPE
        CT_SERIAL = 1
        CT_CAN
    End Enum

    'Types of variables on the protocol
    Public Const TP_SINGLE As String = "FPS32"
    Public Const TP_I32 As String = "I32"
    Public Const TP_UI32 As String = "UI32"
    Public Const TP_I16 As String = "I16"
    Public Const TP_UI16 As String = "UI16"
    Public Const TP_UI8 As String = "UI8"
    'Constants for OBJECT ids
    Public Const ID_PARA_TEST As Integer = 32000064


    Enum CAN_Status
        CANST_STOP
        CANST_RUN
        CANST_BUSOFF
    End Enum

    Public enCanActive As CAN_Status

    ''' <summary>
    ''' Passed to every PCANBasic.Read and Write call of the CANopen functions.
    ''' </summary>
    Public Const m_PcanHandle As UShort = Peak.Can.Basic.PCANBasic.PCAN_USBBUS1

    Public Const CAN_TIMEOUT_RX As Integer = 200 'Tiempo de Espera maximo para una respuesta SDO
    Public Const CAN_TIMEOUT_BORRADO_FLASH As Integer = 6000 'Tiempo de Espera maximo para una respuesta SDO
    Public Const CAN_TIMEOUT_BORRADO_WRITE As Integer = 300 'Tiempo de Espera maximo para una respuesta SDO

    Public Const CAN_MULTIREAD_MAX As Integer = 100

    ''' <summary>
    ''' Decoded SDO frame: index is rebuilt from two little-endian bytes, and Data holds the last
    ''' four bytes of the frame.
    ''' </summary>
    Public Structure CANopenFrame
        Dim COB_ID As Long
        Dim cmdByte As Integer
        Dim index As Long
        Dim subindex As Integer
        Dim Data() As Byte


    End Structure

    Public Const CAN_OPEN_MAX_NODES As Integer = 128

    Public Const READ_TIMEOUT_NORMAL As Integer = 20
    Public Const WRITE_TIMEOUT_NORMAL As Integer = 200

    ''' <summary>
    ''' Data is not allocated by the structure. A ByteBuffer8 passed to CAN_SendRPDOFunction needs
    ''' at least 8 bytes, because all 8 are copied.
    ''' </summary>
    Structure ByteBuffer8
        Dim Data() As Byte
    End Structure

    Structure ByteBuffer4
        Dim Data() As Byte
    End Structure

End Module
