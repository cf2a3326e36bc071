' Updates a device's firmware from a .dat image over a serial port or a PCAN channel, and lists
' the devices found on the CAN bus. InfoArchivo first checks header fields at fixed file offsets.
' An update then reads the device info, checks that the image fits, erases flash, writes
' everything after the first 2048-byte sector, erases and writes that sector, verifies and resets
' the device. On the serial link each request is a pseudo-binary frame. PuertoSerie_DataReceived
' gathers the reply on another thread and signals the waiting sender through FlagLectura, while
' the sender polls with Application.DoEvents.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Text
Imports System.Windows.Forms
Imports System.IO
Imports BootloaderDC_190iD.Peak.Can.Basic
Imports System.Threading
Imports System.Math


Public Class FormBootLoader
    '--------------------------------------
    'Declaracioens serie
    '-------------------------------------
    '(SERIE) tamany del buffer de recepcio del uart
    Const MAX_BUF_RX As Integer = 2000
    Const MAX_BUF_FLASH_DATA As Integer = 2000
    ''' <summary>
    ''' Flash_Data holds one data chunk for ucSendFlashDataSERIAL, which ProgFlashBlockSERIAL fills
    ''' with at most 64 bytes. VB array bounds make each of these three arrays 2001 bytes long,
    ''' indexes 0 to 2000.
    ''' </summary>
    Dim Flash_Data(MAX_BUF_FLASH_DATA) As Byte
    ''' <summary>
    ''' BufRx holds the decoded reply: byte 0 is the start code, byte 1 is the status compared with
    ''' ACK, then come the payload and two checksum bytes. BufRxRAW holds the encoded bytes as
    ''' received, written by PuertoSerie_DataReceived from offset RxCounter.
    ''' </summary>
    Dim BufRx(MAX_BUF_RX) As Byte
    Dim BufRxRAW(MAX_BUF_RX) As Byte


    ''' <summary>
    ''' FlagLectura is the handshake between the receive handler and the senders. A sender sets it
    ''' to "WAIT" and polls. The handler changes it to ST_COM_OK when a terminated frame decodes, or
    ''' to ST_COM_TIMEOUT when it does not.
    ''' </summary>
    Dim FlagLectura As String = ""
    ''' <summary>
    ''' RxCounter counts raw bytes received since the last send and is the write offset into
    ''' BufRxRAW; every send resets it to 0 before transmitting.
    ''' </summary>
    Dim RxCounter As Integer
    Dim NumBytesRx As Integer
    ''' <summary>
    ''' Running byte count shown as progress. Both write passes add to it through their ByRef
    ''' disp_count argument, so each update resets it to 0 first.
    ''' </summary>
    Dim ContadorBytesGrabados As Long
    Dim bLabMode As Boolean = True
    Dim ST_COM_OK As String = "OK"
    Dim ST_COM_TIMEOUT As String = "TIMEOUT"
    ''' <summary>
    ''' Erase unit in bytes. Image lengths are rounded up to it to count sectors, and the first
    ''' sector of the image is written separately from the rest.
    ''' </summary>
    Dim FLASH_SECTOR_SIZE As Long = 2048
    Const FLASH_LAST_SECTOR As Integer = 127
    Dim archivo As GestionArchivos

    ''' <summary>
    ''' Lets the user pick an image and remembers its folder for the next dialog. The update button
    ''' is enabled only when InfoArchivo accepts the file; cancelling the dialog clears the
    ''' selection and the info box.
    ''' </summary>
    Private Sub butExaminar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butExaminar.Click
        OpenFile.Filter = My.Resources.textos.ArchivoBinario & " (*.dat)|*.dat"
        OpenFile.FilterIndex = 2
        OpenFile.FileName = ""

        If My.Settings.DirBootLoader <> "" Then
            OpenFile.InitialDirectory = My.Settings.DirBootLoader
        End If
        If OpenFile.ShowDialog = Windows.Forms.DialogResult.OK Then
            Dim dirA As DirectoryInfo
            ' OpenFile.FileName is a file path, so Parent of this DirectoryInfo is the folder that
            ' holds the file, and that folder becomes the next InitialDirectory.
            dirA = New DirectoryInfo(OpenFile.FileName)
            My.Settings.DirBootLoader = dirA.Parent.FullName
            My.Settings.Save()
            txtArchivo.Text = OpenFile.FileName
            If InfoArchivo() Then
                butActualizar.Enabled = True
                txtInfo.Text = ""
            Else
                txtArchivo.Text = ""
                butActualizar.Enabled = False
            End If

        Else
            txtArchivo.Text = ""
            txtInfo.Text = ""
            butActualizar.Enabled = False
        End If
    End Sub

    Private Sub FormBootLoader_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' Closing is refused while butExaminar is disabled, which DisableAllButtons keeps for the
        ' length of an update, so the form cannot close in the middle of a flash write.
        If Not butExaminar.Enabled Then e.Cancel = True
        ' The PCAN channel is released when it is running and the close goes ahead.
        If enCanActive = CAN_Status.CANST_RUN And Not e.Cancel Then
            PCANBasic.Uninitialize(PCANBasic.PCAN_USBBUS1)
            enCanActive = CAN_Status.CANST_STOP
        End If
    End Sub

    ''' <summary>
    ''' Builds the caption from the localized title resource and the assembly version. The resource
    ''' text follows the current UI culture, so SeleccionaNuevoIdioma calls this again after each
    ''' language change.
    ''' </summary>
    Private Sub PonerTituloProgBootloader(ByVal lang As String)
        Me.Text = My.Resources.textos.TituloProgBootloader & " 190iD  -  " & String.Format(My.Resources.textos.Version & " {0}", My.Application.Info.Version.ToString)
    End Sub

    ''' <summary>
    ''' Fills the port and language menus, chooses the connection type and opens the CAN channel at
    ''' 125 kbit/s when CAN is in use. Settings are saved as soon as they are first filled, so later
    ''' sessions reuse them.
    ''' </summary>
    Private Sub FormBootLoader_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim strIdioma As String

        archivo = New GestionArchivos("")

        If My.Settings.PuertoBL = "" Then
            ' An empty port setting defaults to COM1. The integer is stored as the string "1",
            ' which the menu loop below compares with k.ToString to check the matching entry.
            My.Settings.PuertoBL = 1
            My.Settings.Save()
        End If
        ' Sixteen entries, COM1 to COM16, share one click handler, which reads the port number
        ' back from the entry text.
        For k As Integer = 1 To 16
            Dim mnuPuerto As New ToolStripMenuItem("COM" & k)
            mnuPuerto.Checked = (My.Settings.PuertoBL = k.ToString)
            AddHandler mnuPuerto.Click, AddressOf GestionClickSeleccionPuerto
            PuertoSerieToolStripMenuItem.DropDownItems.Add(mnuPuerto)
        Next
        ' A stored marker that differs from this constant marks the first run. The language is
        ' then taken from the installed UI culture, Spanish for "es" and English otherwise, and
        ' the marker is saved so later starts use the saved language instead.
        If My.Settings.PrimerArranque <> 1199 Then
            'Primera Ejcución
            My.Settings.PrimerArranque = 1199
            strIdioma = My.Computer.Info.InstalledUICulture.TwoLetterISOLanguageName.ToString
            If strIdioma = "es" Then
                SeleccionaNuevoIdioma("es-ES")
                My.Settings.Idioma = "es-ES"
            Else
                SeleccionaNuevoIdioma("en")
                My.Settings.Idioma = "en"
            End If
            My.Settings.Save()
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(My.Settings.Idioma)
            System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(My.Settings.Idioma)
        Else
            SeleccionaNuevoIdioma(My.Settings.Idioma)
        End If
        ' Any saved language other than "en" or "zh-Hans" shows the Spanish entry as checked.
        If My.Settings.Idioma = "en" Then
            Idioma_en.Checked = True
        ElseIf My.Settings.Idioma = "zh-Hans" Then
            Idioma_cn.Checked = True
        Else
            Idioma_es.Checked = True
        End If
        PonerTituloProgBootloader(My.Settings.Idioma)
        'Gestion del protocolo utilizado
        My.Settings.Sistema = CONEXION_CAN
        If My.Settings.Sistema = CONEXION_SERIAL Then
            SERIALToolStripMenuItem.Checked = True
            enComm_System = comTYPE.CT_SERIAL
        Else
            CANToolStripMenuItem.Checked = True
            enComm_System = comTYPE.CT_CAN
        End If
        'set the EV CAN bus
        If My.Settings.Sistema = CONEXION_CAN Then
            Dim stsResult As TPCANStatus

            ' Connects a selected PCAN-USB device
            '
            stsResult = PCANBasic.Initialize(PCANBasic.PCAN_USBBUS1, TPCANBaudrate.PCAN_BAUD_125K, TPCANType.PCAN_TYPE_ISA, 256, 3)

            ' Only PCAN_ERROR_OK marks the channel as running. TryConnectCANInterface repeats the
            ' initialisation before each search or update anyway.
            If stsResult = TPCANStatus.PCAN_ERROR_OK Then
                enCanActive = CAN_Status.CANST_RUN
            End If
        End If
        vActualizaEstatusBar()
        bFastModeCAN = My.Settings.FastMode
        bFastModeCAN = True
        ActualizaMenuModoCAN()
    End Sub
    ''' <summary>
    ''' Shows the connection type. For CAN it also shows whether the channel is running, together
    ''' with the mode menu and the search controls; the port menu is shown only for serial. Passing
    ''' True also empties the found device list and its count, and bSeleccionaID then refuses to
    ''' update until a new search is done.
    ''' </summary>
    Private Sub vActualizaEstatusBar(Optional ByVal ClearDCellsFound As Boolean = False)
        SystemConection.Text = "???"
        If enComm_System = comTYPE.CT_SERIAL Then
            SystemConection.Text = "SERIAL"
            EstatusConexio.Text = ""
            PuertoSerieToolStripMenuItem.Visible = True
        Else
            PuertoSerieToolStripMenuItem.Visible = False
        End If
        If enComm_System = comTYPE.CT_CAN Then
            SystemConection.Text = "CAN"
            If enCanActive = CAN_Status.CANST_RUN Then
                EstatusConexio.Text = "OK"
            Else
                EstatusConexio.Text = "Fail"
            End If

            ModeToolStripMenuItem.Visible = True
            butSearch.Visible = True
            If ClearDCellsFound Then
                lblSearchStatus.Text = ""
                lstDCELLsList.Items.Clear()
            End If
            lstDCELLsList.Visible = True
            lblDCfounds.Visible = True
            lblSearchStatus.Visible = True
        Else
            ModeToolStripMenuItem.Visible = False
            butSearch.Visible = False
            lstDCELLsList.Visible = False
            lblDCfounds.Visible = False
            lblSearchStatus.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Keeps exactly one port entry checked and saves its number. The text after the three letters
    ''' "COM" is the number, e.g. "COM12" gives 12, and the update routines append it to "COM" when
    ''' they open the port.
    ''' </summary>
    Private Sub GestionClickSeleccionPuerto(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim mnuX As ToolStripMenuItem
        Dim Selector As System.Collections.IEnumerator
        Dim k As Integer
        Selector = PuertoSerieToolStripMenuItem.DropDownItems.GetEnumerator
        Do While Selector.MoveNext = True
            mnuX = Selector.Current
            mnuX.Checked = False
        Loop
        mnuX = sender
        mnuX.Checked = True
        k = sender.ToString.Substring(3)
        My.Settings.PuertoBL = k
        My.Settings.Save()
    End Sub
    ''' <summary>
    ''' Re-initialises the PCAN channel before each search or update. Any state other than stopped
    ''' is first marked bus-off, so a running channel is also released and opened again, while a
    ''' stopped one is simply opened. Afterwards enCanActive is CANST_RUN only if Initialize
    ''' succeeded, which the callers test.
    ''' </summary>
    Public Sub TryConnectCANInterface()
        'Si hay algún error de bus se pierde y hay que inicializar
        If enCanActive <> CAN_Status.CANST_STOP Then
            enCanActive = CAN_Status.CANST_BUSOFF
        End If
        If enCanActive <> CAN_Status.CANST_RUN Then

            If enCanActive <> CAN_Status.CANST_STOP Then
                PCANBasic.Uninitialize(PCANBasic.PCAN_USBBUS1)
                enCanActive = CAN_Status.CANST_STOP
            End If
            Dim stsResult As TPCANStatus

            ' Connects a selected PCAN-USB device
            '
            stsResult = PCANBasic.Initialize(PCANBasic.PCAN_USBBUS1, TPCANBaudrate.PCAN_BAUD_125K, TPCANType.PCAN_TYPE_ISA, 256, 3)

            If stsResult = TPCANStatus.PCAN_ERROR_OK Then
                enCanActive = CAN_Status.CANST_RUN
            End If
        End If
        vActualizaEstatusBar()
    End Sub
    ''' <summary>
    ''' Runs the update over the selected link. CAN needs a running channel and exactly one device
    ''' from the last search. A successful CAN update empties the list and sets the count to 0, so
    ''' the next update needs a new search.
    ''' </summary>
    Private Sub butActualizar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butActualizar.Click
        txtInfo.Text = ""
        If enComm_System = comTYPE.CT_SERIAL Then
            '20-12-2013 eliminem el protocol antic de talls del programa
            Me.Cursor = Cursors.WaitCursor
            Actualiza_Serie()
            Me.Cursor = Cursors.Default
        End If
        ' bSeleccionaID fills both variables. k receives the node number, or 0 for a device found
        ' by its 29-bit identifier, and k1 receives the identifier that every CAN helper is given.
        Dim k, k1 As UInt32
        If enComm_System = comTYPE.CT_CAN Then
            'Busquem el ID de la de la DCELL
            TryConnectCANInterface()
            If enCanActive <> CAN_Status.CANST_RUN Then
                MsgBox(My.Resources.textos.ErrCANnoActivo, MsgBoxStyle.Critical)
                Exit Sub
            End If
            If bSeleccionaID(k, k1) Then
                Me.Cursor = Cursors.WaitCursor
                If Actualiza_CAN(k, k1) Then
                    lstDCELLsList.Items.Clear()
                    lstDCELLsList.CheckBoxes = True
                    lblSearchStatus.Text = "0"
                End If
            End If
            Me.Cursor = Cursors.Default
        End If

    End Sub
    ''' <summary>
    ''' Turns the single device found by the last search into the two identifiers Actualiza_CAN
    ''' needs. The count comes from lblSearchStatus. With a count of 0 it returns False without a
    ''' message; with more than one it shows ErrMasDeUnaCelula and returns False.
    ''' </summary>
    Private Function bSeleccionaID(ByRef IdCan As UInt32, ByRef IdCan29 As UInt32) As Boolean
        Dim NDcellSel As Integer
        NDcellSel = CInt(Val(lblSearchStatus.Text))
        If NDcellSel = 0 Then
            Return False
        End If
        If NDcellSel = 1 Then
            Dim IDcanSel As Long
            'Obtenim l"identificador de la primera DCELL
            IDcanSel = CLng(Val(lstDCELLsList.Items.Item(0).Text))
            ' The first column holds the identifier. Above 2048 it is taken as a 29-bit identifier
            ' with node number 0, so Actualiza_CAN skips the bootloader entry request. Otherwise,
            ' 2048 included, it is a node number, and the second column multiplied by 64 gives the
            ' other identifier, e.g. 100 gives 6400.
            If IDcanSel > 2048 Then
                'ens trobem en buc 29...
                IdCan = 0
                IdCan29 = CType(IDcanSel, UInt32)
            Else
                IdCan = CType(IDcanSel, UInt32)
                IdCan29 = CType(Val(lstDCELLsList.Items.Item(0).SubItems(1).Text), UInt32)
                IdCan29 = CType(IdCan29 * 64, UInt32)
            End If
            ' Ticks the row so the list shows which device is being updated.
            lstDCELLsList.Items.Item(0).Checked = True
            Return True
        End If
        MsgBox(My.Resources.textos.ErrMasDeUnaCelula, MsgBoxStyle.Critical)
        Return False
    End Function
    ''' <summary>
    ''' Locks the file, update, exit, menu and status controls during an update.
    ''' FormBootLoader_FormClosing also reads butExaminar.Enabled to refuse closing meanwhile.
    ''' </summary>
    Private Sub DisableAllButtons()
        butExaminar.Enabled = False
        butActualizar.Enabled = False
        MenuStrip1.Enabled = False
        butExit.Enabled = False
        SystemConection.Enabled = False

    End Sub
    ''' <summary>
    ''' Undoes DisableAllButtons. Actualiza_Serie and Actualiza_CAN call it on each of their exit
    ''' paths, error exits included.
    ''' </summary>
    Private Sub EnableAllButtons()
        butExaminar.Enabled = True
        butActualizar.Enabled = True
        MenuStrip1.Enabled = True

        butExit.Enabled = True
        SystemConection.Enabled = True

    End Sub
    ''' <summary>
    ''' Programs the selected image over the serial port at 115200 baud, 8 data bits, no parity, 1
    ''' stop bit. It puts the device in update mode, reads its info and checks that boot sectors
    ''' plus image sectors fit the reported size. It then erases, writes and verifies, sends the
    ''' reset command and reports retries and elapsed time. Each failure shows a message, closes the
    ''' file and re-enables the buttons.
    ''' </summary>
    Private Sub Actualiza_Serie()
        Dim bBootRunning As Boolean
        Dim SizeBootSectors As Integer
        Dim m_length As Int64
        Dim j As Integer
        Dim LongBytesProgramables As Long
        Dim txtSize As String = ""
        Dim txtLegalVersion As String = ""
        Dim TextDevice As String = ""
        Dim txtBootVersion As String = ""
        Dim txtIdHard As String = ""
        Dim txtIDsoft As String = ""
        Dim SNR As Long
        Dim i As Integer
        Dim BlocksToGrabar As Long
        Dim FsLength As Long
        Dim EstatOperacio As Integer
        Dim Neraser As Long
        Dim EstatModeCodi As Integer
        Dim t1 As Integer
        Dim cntBytesLeer As Integer
        Dim DispStr As String

        ' Any runtime error, such as a port or file that cannot be opened, jumps to
        ' MalamentFitxer, which reports it and releases the file and the port.
        On Error GoTo MalamentFitxer
        DisableAllButtons()
        t1 = Environment.TickCount
        CntReintentosCom = 0

        If PuertoSerie.IsOpen Then PuertoSerie.Close()
        PuertoSerie.PortName = "COM" & My.Settings.PuertoBL
        PuertoSerie.BaudRate = 115200
        PuertoSerie.Parity = IO.Ports.Parity.None
        PuertoSerie.DataBits = 8
        PuertoSerie.StopBits = IO.Ports.StopBits.One
        PuertoSerie.WriteBufferSize = 512
        PuertoSerie.ReceivedBytesThreshold = 1
        ' Code page 1252 applies to string writes, such as the update-mode commands and the
        ' Chr(&H8D) string written between data retries; byte-array writes go out unchanged.
        PuertoSerie.Encoding = System.Text.Encoding.GetEncoding(1252)
        PuertoSerie.DiscardNull = False
        If txtArchivo.Text = "" Then

            MsgBox(My.Resources.textos.SeleccionaArchivoValido, MsgBoxStyle.Critical)
            EnableAllButtons()
            Exit Sub
        End If
        PuertoSerie.Open()

        '20-12-2013 la posem abans...
        Dim fs As New System.IO.FileStream(txtArchivo.Text, System.IO.FileMode.Open, System.IO.FileAccess.Read)

        FallosRx = 0
        ContadorBytesGrabados = 0
        txtInfo.Text = ""

        m_length = fs.Length

        fs.Seek(0, SeekOrigin.Begin)

        '(3685) parem el bootloader
        vPutAVinUpdateMode()
        ' The mode change comes first and the resynchronisation second, so the info request below
        ' starts after a closed frame.
        vSyncToCommandMode()
        ' Fills the size in kilobytes, the device text, the versions, the hardware mark and
        ' SizeBootSectors from the decoded info reply.
        If ReadSystemAVInfoSERIAL(txtSize, TextDevice, txtLegalVersion, txtBootVersion, txtIdHard, txtIDsoft, bBootRunning, SizeBootSectors) Then
            txtInfo.Text = My.Resources.textos.ConOk & vbCrLf

        Else
            MsgBox(My.Resources.textos.ConError, MsgBoxStyle.Critical, My.Resources.textos.AtenciónError)
            EnableAllButtons()
            fs.Close()
            PuertoSerie.Close()
            Exit Sub
        End If

        'Mirem quina capacitat de programa utilitzem
        LongBytesProgramables = CLng(1024 * Val(txtSize))
        ' Device capacity in sectors. txtSize is in kilobytes, e.g. "128" gives 131072 bytes and
        ' 64 sectors of 2048.
        BlocksToGrabar = LongBytesProgramables / FLASH_SECTOR_SIZE
        If (txtIdHard = "CN00") Then
            txtInfo.Text = txtInfo.Text & My.Resources.textos.IndSVersion & " " & TextDevice
        End If

        If ReadSNR(SNR) Then
            txtInfo.Text = txtInfo.Text & vbCrLf & "Serial number: " & SNR.ToString()
        End If

        txtInfo.Text = txtInfo.Text + vbCrLf

        txtInfo.Text = txtInfo.Text & My.Resources.textos.Erasingflash
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        ' Image size in sectors, rounded up by the next line: 7953 bytes gives 3 whole sectors,
        ' and the remainder of 1809 adds a fourth.
        FsLength = m_length \ (FLASH_SECTOR_SIZE)

        If m_length Mod FLASH_SECTOR_SIZE <> 0 Then FsLength += 1

        Neraser = FsLength
        i = SizeBootSectors
        ' The image is placed from sector i = SizeBootSectors onward, so i plus its sector count
        ' must not exceed the capacity. With 12 boot sectors and 64 in total, a 4-sector image
        ' needs 16 and passes.
        If ((i + Neraser) > BlocksToGrabar) Then
            txtInfo.Text = txtInfo.Text & My.Resources.textos._Fail
            MsgBox(My.Resources.textos.ProgramTooLarge, MsgBoxStyle.Critical)
            EnableAllButtons()
            fs.Close()
            Exit Sub
        End If
        ' Only sectors i+1 onward are erased here, e.g. 13 to 15 for a 4-sector image with i = 12.
        ' Sector i is erased later, after the rest of the image has been written.
        EstatOperacio = EraseFlashSectorsSERIAL(txtInfo, (i + 1), CInt(Neraser - 1))

        If EstatOperacio <> comResp.RX_ACK Then
            txtInfo.Text = txtInfo.Text & My.Resources.textos._Fail
            MsgBox(My.Resources.textos.ErrorEraseFlash, MsgBoxStyle.Critical)
            EnableAllButtons()
            fs.Close()
            Exit Sub
        End If

        txtInfo.Text = txtInfo.Text + vbCrLf
        txtInfo.Text = txtInfo.Text & My.Resources.textos.EraseOK
        txtInfo.Text = txtInfo.Text + vbCrLf
        txtInfo.Text = txtInfo.Text & My.Resources.textos.EscribiendoFlash

        EstatModeCodi = 0

        ' DispStr keeps the log up to the writing message, so the progress counter appended by the
        ' first pass can be dropped before the second pass appends its own.
        DispStr = txtInfo.Text

        Dim tamanyBloc As Integer
        tamanyBloc = FLASH_SECTOR_SIZE
        ' Everything after the first sector is written first, nothing for an image of one sector
        ' or less. The length is padded up to a multiple of 4, e.g. 7953 becomes 7956.
        ' ProgFlashBlockSERIAL rejects any length that is not a multiple of 4 with code 4.
        cntBytesLeer = Math.Max(m_length - FLASH_SECTOR_SIZE, 0)
        If m_length > 0 Then
            j = (4 - cntBytesLeer Mod 4) Mod 4
            cntBytesLeer = cntBytesLeer + j

            ' First pass: data is read from file offset 2048 and written to flash from
            ' DireccionCargaPrograma + 2048.
            EstatOperacio = ProgFlashBlockSERIAL(tamanyBloc, DireccionCargaPrograma + FLASH_SECTOR_SIZE, cntBytesLeer, CByte(EstatModeCodi), txtInfo, fs, ContadorBytesGrabados, m_length)
            ' The error code is shown as one character, Chr(code + 48), so codes 0 to 9 appear as
            ' their digit.
            If (EstatOperacio <> comErroresR.WF_OK) Then
                'Hay algun error de grabacion: avortamos
                MsgBox(My.Resources.textos.ErrGen & vbCrLf & My.Resources.textos.ErrorCode & Chr(EstatOperacio + 48) & vbCrLf, MsgBoxStyle.Critical)
                EnableAllButtons()
                fs.Close()
                If PuertoSerie.IsOpen Then PuertoSerie.Close()
                Exit Sub
            End If
            'primer segment fora el bucle...
            EstatOperacio = EraseFlashSectorsSERIAL(txtInfo, (i), 1)
            If EstatOperacio <> comResp.RX_ACK Then
                txtInfo.Text = txtInfo.Text & My.Resources.textos._Fail
                MsgBox(My.Resources.textos.ErrorEraseFlash, MsgBoxStyle.Critical)
                EnableAllButtons()
                fs.Close()
                Exit Sub
            End If
            txtInfo.Text = DispStr

            EstatModeCodi = 0
            ' Second pass: the first 2048 bytes of the file go to DireccionCargaPrograma. An image
            ' shorter than that is padded with &HFF here too, and the progress total keeps
            ' growing.
            EstatOperacio = ProgFlashBlockSERIAL(0, DireccionCargaPrograma, FLASH_SECTOR_SIZE, CByte(EstatModeCodi), txtInfo, fs, ContadorBytesGrabados, m_length)

            If (EstatOperacio <> comErroresR.WF_OK) Then
                'Hay algun error de grabacion: avortamos
                MsgBox(My.Resources.textos.ErrGen & vbCrLf & My.Resources.textos.ErrorCode & Chr(EstatOperacio + 48) & vbCrLf, MsgBoxStyle.Critical)


                'Finalizem la tasca
                EnableAllButtons()
                fs.Close()
                If PuertoSerie.IsOpen Then PuertoSerie.Close()
                Exit Sub
            End If
            EstatOperacio = VerifyDataWritedSERIE(fs, DireccionCargaPrograma, tamanyBloc, m_length)
            If EstatOperacio <> comErroresV.VF_OK Then
                txtInfo.Text = txtInfo.Text & My.Resources.textos.VerifError & vbCrLf
                MsgBox(GetVerificationErrorText(EstatOperacio), MsgBoxStyle.Critical)

                EnableAllButtons()
                fs.Close()
                Exit Sub
            End If
        End If
        txtInfo.Text = txtInfo.Text + vbCrLf
        txtInfo.Text = txtInfo.Text + My.Resources.textos.UpdateOK & vbCrLf & My.Resources.textos.Reseting & vbCrLf
        ' Reset request: command "S" with a fixed address argument, expecting a 5-byte reply
        ' within 300 ms. A failure only shows ResetError, and the file and port are still closed
        ' below.
        If ucSendCommand2("S", &H55A005A, 0, 5, 300, True) <> comResp.RX_ACK Then
            MsgBox(My.Resources.textos.ResetError, MsgBoxStyle.Critical)
        Else
            txtInfo.Text = txtInfo.Text + My.Resources.textos.UpdateFinished & vbCrLf
        End If
        fs.Close()
        If PuertoSerie.IsOpen Then PuertoSerie.Close()

        If CntReintentosCom > 0 Then
            txtInfo.Text = txtInfo.Text & My.Resources.textos.Reintentos & CntReintentosCom.ToString & vbCrLf
        End If


        ' Environment.TickCount counts milliseconds, so the difference is divided by 1000 and
        ' shown in seconds with one decimal.
        txtInfo.Text = txtInfo.Text & My.Resources.textos.TotalTime & " " & FormatNumber((Environment.TickCount - t1) / 1000, 1, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & " " & My.Resources.textos.Seconds
        EnableAllButtons()
        Exit Sub
MalamentFitxer:
        ' Error number 75 gets a short message of its own; any other error shows the runtime
        ' description.
        If Err().Number = 75 Then
            MsgBox("File not found")
        Else
            MsgBox(Err.Description, MsgBoxStyle.Critical, "Error")
        End If
        ' fs is Nothing when the error came before or from the FileStream constructor, e.g. when
        ' the port failed to open.
        If fs IsNot Nothing Then fs.Close()
        If PuertoSerie.IsOpen Then PuertoSerie.Close()
        EnableAllButtons()
    End Sub
    ''' <summary>
    ''' Programs the image over CAN with the same sequence as Actualiza_Serie, addressing the device
    ''' through IdCan29 in every CAN helper. A non-zero IDcan first asks that node to enter its
    ''' bootloader. The function returns True once the image is written and verified and the reset
    ''' has been attempted; a failed reset shows ResetError and still returns True.
    ''' </summary>
    Private Function Actualiza_CAN(ByVal IDcan As UInt32, ByVal IdCan29 As UInt64) As Boolean
        Dim bBootRunning As Boolean
        Dim SizeBootSectors As Integer
        Dim j As Integer
        Dim LongBytesProgramables As Long
        Dim txtSize As String = ""
        Dim txtLegalVersion As String = ""
        Dim TextDevice As String = ""
        Dim txtBootVersion As String = ""
        Dim txtIdHard As String = ""
        Dim txtIDsoft As String = ""
        Dim SNR As Long
        Dim SNRStatus As Byte
        Dim i As Integer
        Dim BlocksToGrabar As Long
        Dim FsLength As Long
        Dim EstatOperacio As Integer
        Dim Neraser As Long
        Dim EstatModeCodi As Integer
        Dim t1 As Integer
        Dim cntBytesLeer As Integer
        Dim DispStr As String
        Dim m_length As Int64
        Dim fs As System.IO.FileStream

        On Error GoTo MalamentFitxer
        Actualiza_CAN = False
        DisableAllButtons()
        If txtArchivo.Text = "" Then
            MsgBox(My.Resources.textos.SeleccionaArchivoValido, MsgBoxStyle.Critical)
            EnableAllButtons()
            Exit Function
        End If

        t1 = Environment.TickCount

        CntReintentosCom = 0
        ' These serial branches repeat the serial setup of Actualiza_Serie; butActualizar_Click
        ' calls this function only while CAN is selected.
        If enComm_System = comTYPE.CT_SERIAL Then
            If PuertoSerie.IsOpen Then PuertoSerie.Close()
            PuertoSerie.PortName = "COM" & My.Settings.PuertoBL
            PuertoSerie.BaudRate = 115200
            PuertoSerie.Parity = IO.Ports.Parity.None
            PuertoSerie.DataBits = 8
            PuertoSerie.StopBits = IO.Ports.StopBits.One
            PuertoSerie.WriteBufferSize = 512
            PuertoSerie.ReceivedBytesThreshold = 1
            PuertoSerie.Encoding = System.Text.Encoding.GetEncoding(1252)
            PuertoSerie.DiscardNull = False
            PuertoSerie.Open()
        End If
        '20-12-2013 la posem abans...
        fs = New System.IO.FileStream(txtArchivo.Text, System.IO.FileMode.Open, System.IO.FileAccess.Read)

        FallosRx = 0
        ContadorBytesGrabados = 0
        txtInfo.Text = ""

        m_length = fs.Length

        fs.Seek(0, System.IO.SeekOrigin.Begin)

        If enComm_System = comTYPE.CT_SERIAL Then
            '(3685) parem el bootloader
            vPutAVinUpdateMode()
            vSyncToCommandMode()
            If ReadSystemAVInfoSERIAL(txtSize, TextDevice, txtLegalVersion, txtBootVersion, txtIdHard, txtIDsoft, bBootRunning, SizeBootSectors) Then
                txtInfo.Text = My.Resources.textos.ConOk & vbCrLf

            Else
                MsgBox(My.Resources.textos.ConError, MsgBoxStyle.Critical, My.Resources.textos.AtenciónError)
                EnableAllButtons()
                fs.Close()
                PuertoSerie.Close()
                Exit Function
            End If
        Else
            'Posem la placa màigica en mode evolució. 
            If IDcan > 0 Then
                If Not DCELL_CANOPEN_EntrarEnBootloader(IDcan) Then

                    MsgBox(My.Resources.textos.ConError, MsgBoxStyle.Critical, My.Resources.textos.AtenciónError)
                    EnableAllButtons()
                    fs.Close()
                    Exit Function
                End If
            End If
            'Read the information from the device
            If ReadSystemAVInfoCAN(IdCan29, txtSize, TextDevice, txtLegalVersion, txtBootVersion, txtIdHard, txtIDsoft, bBootRunning, SizeBootSectors) Then
                txtInfo.Text = My.Resources.textos.ConOk & vbCrLf

            Else
                MsgBox(My.Resources.textos.ConError, MsgBoxStyle.Critical, My.Resources.textos.AtenciónError)
                EnableAllButtons()
                fs.Close()
                Exit Function
            End If
        End If

        'Mirem quina capacitat de programa utilitzem
        LongBytesProgramables = CLng(1024 * Val(txtSize))
        BlocksToGrabar = LongBytesProgramables / FLASH_SECTOR_SIZE
        If (txtIdHard = "CN00") Then
            txtInfo.Text = txtInfo.Text & My.Resources.textos.IndSVersion & " " & TextDevice
        End If
        ' The serial number line is added only when the read succeeds.
        If ReadSNR_CAN(IdCan29, SNR, SNRStatus) Then
            txtInfo.Text = txtInfo.Text & vbCrLf & "Serial number: " & SNR.ToString()
        End If

        txtInfo.Text = txtInfo.Text + vbCrLf

        txtInfo.Text = txtInfo.Text & My.Resources.textos.Erasingflash
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        FsLength = m_length \ (FLASH_SECTOR_SIZE)

        If m_length Mod FLASH_SECTOR_SIZE <> 0 Then FsLength += 1

        Neraser = FsLength
        i = SizeBootSectors
        ' The same fit test as the serial path: with 64 sectors of capacity and 12 boot sectors,
        ' images of up to 52 sectors, 106496 bytes, are accepted.
        If ((i + Neraser) > BlocksToGrabar) Then
            txtInfo.Text = txtInfo.Text & My.Resources.textos._Fail
            MsgBox(My.Resources.textos.ProgramTooLarge, MsgBoxStyle.Critical)
            EnableAllButtons()
            fs.Close()
            Exit Function
        End If
        ' EraseFlashSectorsCAN reports failure as 0, while the serial erase is compared with
        ' RX_ACK instead.
        EstatOperacio = EraseFlashSectorsCAN(IdCan29, txtInfo, (i + 1), CInt(Neraser - 1))
        If EstatOperacio = 0 Then
            txtInfo.Text = txtInfo.Text & My.Resources.textos._Fail
            MsgBox(My.Resources.textos.ErrorEraseFlash, MsgBoxStyle.Critical)
            EnableAllButtons()
            fs.Close()
            Exit Function
        End If

        txtInfo.Text = txtInfo.Text + vbCrLf
        txtInfo.Text = txtInfo.Text & My.Resources.textos.EraseOK
        txtInfo.Text = txtInfo.Text + vbCrLf
        txtInfo.Text = txtInfo.Text & My.Resources.textos.EscribiendoFlash

        EstatModeCodi = 0

        DispStr = txtInfo.Text

        Dim tamanyBloc As Integer
        tamanyBloc = FLASH_SECTOR_SIZE
        ' For a 5001-byte image this is 2953, padded by 3 to 2956 just below. For an image of 2048
        ' bytes or less it is 0, so the first pass has no data to write.
        cntBytesLeer = Math.Max(m_length - (FLASH_SECTOR_SIZE), 0)
        If m_length > 0 Then
            j = (4 - cntBytesLeer Mod 4) Mod 4
            cntBytesLeer = cntBytesLeer + j
            EstatOperacio = ProgFlashBlockCAN(IdCan29, tamanyBloc, DireccionCargaPrograma + FLASH_SECTOR_SIZE, cntBytesLeer, CByte(EstatModeCodi), txtInfo, fs, ContadorBytesGrabados, m_length)
            If (EstatOperacio <> comErroresR.WF_OK) Then
                'Hay algun error de grabacion: avortamos
                MsgBox(My.Resources.textos.ErrGen & vbCrLf & My.Resources.textos.ErrorCode & Chr(EstatOperacio + 48) & vbCrLf, MsgBoxStyle.Critical)
                EnableAllButtons()
                fs.Close()
                Exit Function
            End If

            'primer segment fora el bucle...
            EstatOperacio = EraseFlashSectorsCAN(IdCan29, txtInfo, (i), 1)
            If EstatOperacio = 0 Then
                txtInfo.Text = txtInfo.Text & My.Resources.textos._Fail
                MsgBox(My.Resources.textos.ErrorEraseFlash, MsgBoxStyle.Critical)
                EnableAllButtons()
                fs.Close()
                Exit Function
            End If
            ' Drops the first pass's progress counter from the log before the second pass appends
            ' its own.
            txtInfo.Text = DispStr

            EstatModeCodi = 0
            EstatOperacio = ProgFlashBlockCAN(IdCan29, 0, DireccionCargaPrograma, FLASH_SECTOR_SIZE, CByte(EstatModeCodi), txtInfo, fs, ContadorBytesGrabados, m_length)
            If (EstatOperacio <> comErroresR.WF_OK) Then
                'Hay algun error de grabacion: avortamos
                MsgBox(My.Resources.textos.ErrGen & vbCrLf & My.Resources.textos.ErrorCode & Chr(EstatOperacio + 48) & vbCrLf, MsgBoxStyle.Critical)


                'Finalizem la tasca
                EnableAllButtons()
                fs.Close()
                Exit Function
            End If
            EstatOperacio = VerifyDataWritedCAN(IdCan29, fs, DireccionCargaPrograma, tamanyBloc, m_length)
            If EstatOperacio <> comErroresV.VF_OK Then
                txtInfo.Text = txtInfo.Text & My.Resources.textos.VerifError & vbCrLf
                MsgBox(GetVerificationErrorText(EstatOperacio), MsgBoxStyle.Critical)

                EnableAllButtons()
                fs.Close()
                Exit Function
            End If
        End If
        txtInfo.Text = txtInfo.Text + vbCrLf
        txtInfo.Text = txtInfo.Text + My.Resources.textos.UpdateOK & vbCrLf & My.Resources.textos.Reseting & vbCrLf
        If Not bResetEquipoCAN(IdCan29) Then
            MsgBox(My.Resources.textos.ResetError, MsgBoxStyle.Critical)
        Else
            txtInfo.Text = txtInfo.Text & My.Resources.textos.UpdateFinished & vbCrLf
        End If
        fs.Close()

        If CntReintentosCom > 0 Then
            txtInfo.Text = txtInfo.Text & My.Resources.textos.Reintentos & CntReintentosCom.ToString & vbCrLf
        End If


        txtInfo.Text = txtInfo.Text & My.Resources.textos.TotalTime & " " & FormatNumber((Environment.TickCount - t1) / 1000, 1, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault) & " " & My.Resources.textos.Seconds
        EnableAllButtons()
        Return True

MalamentFitxer:
        If Err().Number = 75 Then
            MsgBox("File not found")
        Else
            MsgBox(Err.Description, MsgBoxStyle.Critical, "Error")
        End If
        If fs IsNot Nothing Then fs.Close()
        EnableAllButtons()
    End Function
    ''' <summary>
    ''' Checks the image header at fixed offsets and fills the file labels. The file is accepted
    ''' when the four characters at offset 200 read "CN00", the 16-bit value at 228 is at most 1,
    ''' and the 32-bit load address at 224 equals &amp;H8006000. That address is stored in
    ''' DireccionCargaPrograma. Inside, result = False marks the path where the first two checks
    ''' passed.
    ''' </summary>
    Private Function InfoArchivo() As Boolean
        Dim result As Boolean = True
        On Error GoTo ErrorEnArchivo

        Dim fs As System.IO.FileStream = New IO.FileStream(OpenFile.FileName, System.IO.FileMode.Open, System.IO.FileAccess.Read)

        Dim BootMark As Long
        If GetSwMark(fs) = "CN00" Then 'control del software 
            BootMark = GetBootMark(fs)
            ' The value at 228 is read little-endian: bytes 01 00 give 1 and pass, while 02 00
            ' give 2 and show CompatibleBootloader.
            If BootMark <= 1 Then 'Control de la versión de bootloader

                result = False

            Else
                MsgBox(My.Resources.textos.CompatibleBootloader, MsgBoxStyle.Critical)
            End If
        Else
            MsgBox(My.Resources.textos.CompatibleIndicator, MsgBoxStyle.Critical)
        End If


        If result = False Then
            ' With bLabMode False, a file carrying "LABT" at offset 208 is refused. With it True,
            ' lLabVersion only shows whether that mark is present.
            If bLabMode = False Then
                lLabVersion.Visible = False
                lTamaño.Text = "---"
                lVersion.Text = "----------"
                If bCheckIfLabVersion(fs) Then
                    InfoArchivo = False
                    MsgBox(My.Resources.textos.LoadError, MsgBoxStyle.Critical)
                    fs.Close()
                    Exit Function

                End If

            Else
                lLabVersion.Visible = bCheckIfLabVersion(fs)
            End If
            InfoArchivo = True
            lTamaño.Text = fs.Length & " bytes"
            lVersion.Text = GetFileVersion(fs)
            lLegalVersion.Text = GetLegalSwVersion(fs)
            DireccionCargaPrograma = GetFlashLoadStartAddres(fs)
            'Practicament posem una constant, en el que ha d'acabar
            If DireccionCargaPrograma <> &H8006000 Then
                InfoArchivo = False
                lTamaño.Text = "---"
                lVersion.Text = "----------"
                lLegalVersion.Text = "----------"
                lLabVersion.Visible = False
            End If

        Else
            InfoArchivo = False

            lTamaño.Text = "---"
            lVersion.Text = "----------"
            lLegalVersion.Text = "----------"
            lLabVersion.Visible = False
        End If
        fs.Close()
        Exit Function

ErrorEnArchivo:
        ' A file that cannot be opened or read is refused with the reason.
        InfoArchivo = False
        If fs IsNot Nothing Then fs.Close()
        MsgBox(Err.Description, MsgBoxStyle.Critical, "Error")
    End Function
    ''' <summary>
    ''' Reads four bytes at offset 200 as characters. A file shorter than that leaves zero bytes in
    ''' the array, which become Chr(0) and fail the "CN00" comparison.
    ''' </summary>
    Function GetSwMark(ByVal fs As System.IO.FileStream) As String
        Dim Mark(4) As Byte
        fs.Seek(200, System.IO.SeekOrigin.Begin)
        fs.Read(Mark, 0, 4)
        Return Chr(Mark(0)) + Chr(Mark(1)) + Chr(Mark(2)) + Chr(Mark(3))
    End Function
    ''' <summary>
    ''' Little-endian 16-bit value at offset 228: Mark(1) is the high byte, e.g. bytes 34 12 give
    ''' &amp;H1234.
    ''' </summary>
    Function GetBootMark(ByVal fs As System.IO.FileStream) As Long
        Dim Mark(2) As Byte
        fs.Seek(228, System.IO.SeekOrigin.Begin)
        fs.Read(Mark, 0, 2)
        GetBootMark = Mark(1)
        GetBootMark = GetBootMark * 256
        GetBootMark = GetBootMark + Mark(0)
    End Function
    ''' <summary>
    ''' Little-endian 32-bit value at offset 224, built from Mark(3) down to Mark(0): bytes 00 60 00
    ''' 08 give &amp;H8006000, the only address InfoArchivo accepts.
    ''' </summary>
    Function GetFlashLoadStartAddres(ByVal fs As System.IO.FileStream) As Long

        Dim Mark(4) As Byte
        fs.Seek(224, System.IO.SeekOrigin.Begin)
        fs.Read(Mark, 0, 4)
        GetFlashLoadStartAddres = 0
        Dim k As Integer
        For k = 3 To 0 Step -1
            GetFlashLoadStartAddres = GetFlashLoadStartAddres * 256
            GetFlashLoadStartAddres = GetFlashLoadStartAddres + Mark(k)
        Next

    End Function
    ''' <summary>
    ''' True only when the four characters at offset 208 are exactly "LABT".
    ''' </summary>
    Function bCheckIfLabVersion(ByVal fs As System.IO.FileStream) As Boolean
        If GetswLabMark(fs) = "LABT" Then
            bCheckIfLabVersion = True
        Else
            bCheckIfLabVersion = False
        End If
    End Function
    Function GetswLabMark(ByVal fs As System.IO.FileStream) As String
        Dim Mark(4) As Byte
        fs.Seek(208, System.IO.SeekOrigin.Begin)
        fs.Read(Mark, 0, 4)
        GetswLabMark = Chr(Mark(0)) + Chr(Mark(1)) + Chr(Mark(2)) + Chr(Mark(3))
    End Function
    ''' <summary>
    ''' Eight characters from offset 192, shown as they are, including any zero bytes.
    ''' </summary>
    Function GetFileVersion(ByVal fs As System.IO.FileStream) As String
        Dim Mark(8) As Byte
        Dim title As String
        Dim k As Integer
        fs.Seek(192, System.IO.SeekOrigin.Begin)
        fs.Read(Mark, 0, 8)

        title = ""
        For k = 0 To 7

            title = title + Chr(Mark(k))
        Next k
        Return title

    End Function
    ''' <summary>
    ''' Eight characters from offset 212, read the same way as GetFileVersion.
    ''' </summary>
    Function GetLegalSwVersion(ByVal fs As System.IO.FileStream) As String
        Dim Mark(8) As Byte
        Dim title As String
        Dim k As Integer
        fs.Seek(212, System.IO.SeekOrigin.Begin)
        fs.Read(Mark, 0, 8)
        title = ""
        For k = 0 To 7
            title = title + Chr(Mark(k))
        Next k
        Return title
    End Function
    Public Sub vPutAVinUpdateMode()
        Dim Command As String
        Dim i As Integer
        Command = "@" + "CB" + vbCr
        For i = 1 To 2
            PuertoSerie.Write(Command)
            System.Threading.Thread.Sleep(10)
        Next
        System.Threading.Thread.Sleep(50)

        Command = "BLSM" + vbCr
        For i = 1 To 3
            PuertoSerie.Write(Command)
            System.Threading.Thread.Sleep(20)
        Next
        System.Threading.Thread.Sleep(100)

    End Sub
    ''' <summary>
    ''' Sends 140 (&amp;H8C) end-of-frame bytes (&amp;H8D), one empty data frame with a single
    ''' attempt, then 140 more end bytes. This closes whatever frame the device may have been
    ''' receiving. The result of the empty frame is not checked.
    ''' </summary>
    Public Sub vSyncToCommandMode()
        Dim Contador As Integer
        Dim bufferRxCMD(1) As Byte
        Dim bufferTxCMD(2) As Byte
        bufferRxCMD(0) = &H8D
        For Contador = 1 To &H8C
            PuertoSerie.Write(bufferRxCMD, 0, 1)
        Next
        ' The empty frame waits up to 200 ms for a reply, which is the only delay between the two
        ' bursts.
        ucSendFlashDataSERIAL(bufferTxCMD, 0, 0, 200, False, True)

        For Contador = 1 To &H8C
            PuertoSerie.Write(bufferRxCMD, 0, 1)
        Next
    End Sub
    ''' <summary>
    ''' Sends "I" with address and length 0 and expects a 42-byte (&amp;H2A) reply within 200 ms.
    ''' DecodeInfoCommand then parses BufRx into the ByRef fields, and its result is returned as it
    ''' is.
    ''' </summary>
    Public Function ReadSystemAVInfoSERIAL(ByRef txtSize As String, ByRef txtSoftVer As String, ByRef txtAprovedSoft As String, ByRef txtBootVer As String, ByRef txtHardID As String, ByRef txtIDSoft As String, ByRef bBootRunning As Boolean, ByRef BootSizeSectors As Integer) As Boolean
        Dim RetEstado As Byte
        'Execute the info command and decode the results
        RetEstado = ucSendCommand2("I", 0, 0, &H2A, 200, True)
        If RetEstado <> comResp.RX_ACK Then
            ReadSystemAVInfoSERIAL = False
            Exit Function
        End If
        ReadSystemAVInfoSERIAL = DecodeInfoCommand(BufRx, txtSize, txtSoftVer, txtAprovedSoft, txtBootVer, txtHardID, txtIDSoft, bBootRunning, BootSizeSectors)
    End Function
    ''' <summary>
    ''' Requests LongToRead bytes from AddressToRead with "R" and expects LongToRead + 8 reply
    ''' bytes; the data is left in BufRx and txtSize is not written.
    ''' </summary>
    Public Function ReadFlashData(ByRef txtSize As String, ByVal AddressToRead As Integer, ByVal LongToRead As Integer) As Boolean
        Dim RetEstado As Byte
        'Execute the info command and decode the results
        RetEstado = ucSendCommand2("R", AddressToRead, LongToRead, LongToRead + 8, 100, True)
        If RetEstado <> comResp.RX_ACK Then
            ReadFlashData = False
            Exit Function
        End If
        ReadFlashData = True



    End Function
    ''' <summary>
    ''' Sends "D" and expects 29 bytes (&amp;H1D). It turns the low nibbles of BufRx(2) to BufRx(25)
    ''' into 24 hex digits; values above 9 are moved up by 7, so a byte &amp;H3C gives "C".
    ''' </summary>
    Public Function ReadExtraInfo(ByRef UID As String) As Boolean
        Dim RetEstado As Byte
        RetEstado = ucSendCommand2("D", 0, 0, &H1D, 100, True)
        If RetEstado <> comResp.RX_ACK Then
            ReadExtraInfo = False
            Exit Function
        End If
        Dim ByteHex As Byte

        Dim pos As Integer
        UID = ""
        For pos = 2 To 25
            ByteHex = BufRx(pos) And &HF

            If ByteHex > 9 Then
                ByteHex = CByte(ByteHex + 7)
            End If
            UID = UID + Chr(ByteHex + &H30)
        Next
        ReadExtraInfo = True

    End Function
    ''' <summary>
    ''' Sends "Z" and expects 17 bytes (&amp;H11). The serial number is built from the low nibbles
    ''' of BufRx(2) to BufRx(9), most significant first, so "00001234" gives &amp;H1234 = 4660.
    ''' </summary>
    Public Function ReadSNR(ByRef SNR As Long) As Boolean
        Dim pos As Integer
        Dim RetEstado As Byte
        RetEstado = ucSendCommand2("Z", 0, 0, &H11, 100, True)
        If RetEstado <> comResp.RX_ACK Then
            ReadSNR = False
            Exit Function
        End If
        SNR = 0
        For pos = 2 To 9
            SNR = SNR * 16
            SNR = SNR + (BufRx(pos) And &HF)
        Next
        ReadSNR = True
    End Function

    ''' <summary>
    ''' String form of the SendPeudoBinFormatFrame encoding. The first and last characters of
    ''' TramaOriginal are replaced by &amp;H82 and &amp;H8D, and each character in between becomes
    ''' two bytes, each &amp;HC0 Or a nibble.
    ''' </summary>
    Public Sub SendPeudoBinFormatFrame_original_SMART(ByRef TramaOriginal As String)
        Dim Code As Byte
        Dim CodeLSB As Byte
        Dim CodeMsb As Byte
        Dim str As String
        Dim k As Long
        str = Chr(&H82)
        For k = 2 To TramaOriginal.Length - 1
            Code = CByte(Asc(Mid(TramaOriginal, k, 1)))
            CodeMsb = CByte(Code \ 16)
            CodeLSB = CByte(Code And &HF)
            str = str + Chr(&HC0 Or CodeMsb)
            str = str + Chr(&HC0 Or CodeLSB)
        Next
        str = str + Chr(&H8D)
        PuertoSerie.Write(str)


    End Sub
    ''' <summary>
    ''' Encodes a frame for the wire. Byte 0 becomes &amp;H82, the last byte becomes &amp;H8D, and
    ''' each byte in between becomes &amp;HC0 Or its high nibble followed by &amp;HC0 Or its low
    ''' nibble, e.g. &amp;H5A gives &amp;HC5 &amp;HCA. Every encoded data byte is &amp;HC0 or more,
    ''' so &amp;H8D can only be the end marker, which the receive handler relies on. A 15-byte
    ''' command goes out as 28 bytes, and bufferUs fits a longTrama of up to 301.
    ''' </summary>
    Public Sub SendPeudoBinFormatFrame(ByRef TramaOriginalBIN() As Byte, ByVal longTrama As Integer)
        Dim Code As Byte
        Dim CodeLSB As Byte
        Dim CodeMsb As Byte
        Dim k As Long
        Dim Offset As Integer
        Dim bufferUs(600) As Byte
        bufferUs(0) = &H82
        Offset = 1

        For k = 1 To longTrama - 2
            Code = TramaOriginalBIN(k)
            CodeMsb = CByte(Code \ 16)
            CodeLSB = CByte(Code And &HF)
            bufferUs(Offset) = &HC0 Or CodeMsb
            Offset = Offset + 1
            bufferUs(Offset) = &HC0 Or CodeLSB
            Offset = Offset + 1
        Next
        bufferUs(Offset) = &H8D
        PuertoSerie.Write(bufferUs, 0, Offset + 1)

    End Sub

    ''' <summary>
    ''' Sends one command frame and waits for its reply, with up to three attempts. The 15-byte
    ''' frame is 2, the command letter, the address as eight characters, Longitud as two binary
    ''' bytes with the high byte first, two checksum characters, and 13. The result is RX_ACK,
    ''' RX_NAK, RX_BADCHECKSUM or RX_TIMEOUT from the last attempt. With Espera False it sends once
    ''' and returns RX_ACK.
    ''' </summary>
    Public Function ucSendCommand2(ByVal cmd As String, ByVal adr As Long, ByVal Longitud As Long, ByVal LongRespuesta As Integer, ByVal timeout As Long, ByVal Espera As Boolean, Optional ByVal PseudoBin As Boolean = True) As Byte

        'PEQUEÑA MODIFICACION PARA MAS ROBUSTEZ 
        '-El timeout es superior que antes.
        '-El métoudo de recepción es el adecuado.
        Dim tpc0 As Long
        Dim j As Integer
        Dim bufferout(600) As Byte

        Dim bufferRxCMD(1) As Byte

        If Not PuertoSerie.IsOpen Then PuertoSerie.Open()
        ' Response and EndOfFrameKinetisBootMode are shared with PuertoSerie_DataReceived and are
        ' cleared here so leftovers from earlier traffic cannot complete this exchange.
        Response = CnCommWAIT

        PuertoSerie.DiscardInBuffer()
        EndOfFrameKinetisBootMode = False

        bufferout(0) = 2
        bufferout(1) = CByte(Asc(Mid(cmd, 1, 1)))

        ' Bytes 2 to 9 hold the address as eight characters, e.g. &H8006000 as "08006000".
        LongToStringHexaBin(adr, bufferout, 2)

        ' Longitud must be below 65536, because CByte throws an OverflowException for a high byte
        ' above 255.
        bufferout(10) = CByte(Longitud \ 256)
        bufferout(11) = CByte(Longitud And 255)
        ' The checksum over the first 12 bytes goes into bytes 12 and 13. For "I" with address and
        ' length 0, the sum is 2 + 73 + 8 × 48 = 459; adding 12 gives 471, which is &HD7 masked to
        ' 8 bits and is written as "=" and "7".
        AddCheckSumBuffer(bufferout, 12)
        bufferout(14) = 13
        bufferRxCMD(0) = &H8D
        Dim i As Integer
        i = 0
        Do
            i = i + 1
            ' Before a retry the line is flushed: "W" gets the full resynchronisation, and any
            ' other command gets 91 end-of-frame bytes.
            If i > 1 Then
                'contador de reintentos
                CntReintentosCom = CntReintentosCom + 1
                If (cmd = "W") Then
                    vSyncToCommandMode()
                Else

                    For j = 0 To &H5A
                        PuertoSerie.Write(bufferRxCMD, 0, 1)
                    Next
                End If
            End If
            ' The receive state is reset on each attempt before sending, so the reply is written
            ' from BufRxRAW(0) and FlagLectura changes only for this attempt.
            RxCounter = 0
            NumBytesRx = LongRespuesta
            Response = CnCommWAIT
            PuertoSerie.DiscardInBuffer()
            EndOfFrameKinetisBootMode = False
            FlagLectura = "WAIT"
            tpc0 = Environment.TickCount

            If PseudoBin Then
                SendPeudoBinFormatFrame(bufferout, 15)
            Else
                PuertoSerie.Write(bufferout, 0, 15)
            End If
            If Espera Then
                ' Busy wait on the UI thread: DoEvents keeps the form responsive while the
                ' DataReceived handler, raised on a separate thread, sets FlagLectura.
                ' Environment.TickCount gives the limit in milliseconds.
                Do While FlagLectura = "WAIT" And tpc0 + timeout > Environment.TickCount

                    Application.DoEvents()
                Loop
                If FlagLectura = ST_COM_OK Then
                    'procesar la trama?...

                    If bTestCheckRx(LongRespuesta) Then
                        ' A decoded reply with a valid checksum is ACK only when its status byte
                        ' BufRx(1) is 6; 21 and any other status give NAK.
                        ucSendCommand2 = comResp.RX_NAK
                        If BufRx(1) = comEstado.ACK Then ucSendCommand2 = comResp.RX_ACK
                        If BufRx(1) = 21 Then ucSendCommand2 = comResp.RX_NAK
                    Else
                        ucSendCommand2 = comResp.RX_BADCHECKSUM
                    End If
                Else
                    ucSendCommand2 = comResp.RX_TIMEOUT
                End If
            Else
                ' Without waiting there is no reply to check, so the send counts as acknowledged
                ' and the loop stops after one attempt.
                ucSendCommand2 = comResp.RX_ACK
            End If
        Loop While (Not ucSendCommand2 = comResp.RX_ACK) And (i < 3)


    End Function
    ''' <summary>
    ''' Erases NumSectors sectors from InitialSector with "F". Its address argument is a fixed base
    ''' plus the first sector number, e.g. sector 13 adds 13. It allows 5000 ms per reply and makes
    ''' two rounds of ucSendCommand2's three attempts, up to six sends. Any outcome other than
    ''' RX_ACK is returned as RX_TIMEOUT.
    ''' </summary>
    Public Function EraseFlashSectorsSERIAL(ByVal txtMsg As TextBox, ByVal InitialSector As Integer, ByVal NumSectors As Integer) As Integer
        Dim Direccio As Long
        Dim RetEstado As comResp
        Dim j As Integer
        Direccio = &H689AA900
        Direccio = Direccio + InitialSector

        EraseFlashSectorsSERIAL = comResp.RX_TIMEOUT
        j = 0
        RetEstado = comResp.RX_TIMEOUT
        While (j < 2) And Not RetEstado = comResp.RX_ACK
            RetEstado = ucSendCommand2("F", Direccio, NumSectors, 5, 5000, True)

            If RetEstado = comResp.RX_ACK Then
                If FlagLectura = ST_COM_OK Then
                    'procesar la trama?...

                    If bTestCheckRx(5) Then
                        EraseFlashSectorsSERIAL = comResp.RX_NAK
                        If BufRx(1) = comEstado.ACK Then EraseFlashSectorsSERIAL = comResp.RX_ACK
                        If BufRx(1) = 21 Then EraseFlashSectorsSERIAL = comResp.RX_NAK
                    Else
                        EraseFlashSectorsSERIAL = comResp.RX_BADCHECKSUM
                    End If
                End If
            End If
            j = j + 1
        End While

    End Function

    ''' <summary>
    ''' Rebuilds BufRx from the encoded bytes in BufRxRAW. It finds the first &amp;H8D and needs an
    ''' even length up to it and a leading &amp;H82, then joins each following pair by their low
    ''' nibbles. A 5-byte reply 2, 6, 0, 10, 13 arrives as 8 bytes: &amp;H82, six nibble bytes and
    ''' &amp;H8D. Any other layout returns False, which the handler reports as a timeout.
    ''' </summary>
    Private Function DecodeRxCodedFrameKinetis(ByVal BytesRebuts As Integer) As Boolean
        Dim N As Integer
        Dim MsbCode As Byte
        Dim LsbCode As Byte
        Dim k2, k1 As Integer
        For N = 0 To BytesRebuts
            If BufRxRAW(N) = &H8D Then
                N = N + 1
                Exit For
            End If
        Next
        ' A frame is &H82, two bytes per decoded byte and &H8D, so its length N including the
        ' marker is even; an odd N means a byte was lost or added.
        If N Mod 2 Then
            Return False
        End If
        ' BufRx(0) is given the plain start code 2, because bTestCheckRx includes it in the
        ' checksum.
        If BufRxRAW(0) = &H82 Then
            BufRx(0) = 2
        Else
            Return False
        End If
        k2 = 1
        ' k1 walks the odd indexes 1, 3, …, N-3 and stops at N-1, the position of &H8D, which the
        ' test below checks.
        For k1 = 1 To N - 2 Step 2
            MsbCode = CByte(BufRxRAW(k1) And &HF)
            LsbCode = CByte(BufRxRAW(k1 + 1) And &HF)
            BufRx(k2) = CByte(MsbCode * 16)
            BufRx(k2) = CByte(BufRx(k2) + LsbCode)
            k2 = k2 + 1

        Next


        If BufRxRAW(k1) = &H8D Then
            BufRx(k1) = 13

        Else
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Runs on the serial port's event thread whenever bytes arrive. It appends them to BufRxRAW at
    ''' RxCounter and ignores anything past MAX_BUF_RX. Once an &amp;H8D has arrived, it decodes the
    ''' whole buffer after each arrival and sets FlagLectura for the waiting sender. It also keeps
    ''' strStringRx, a text copy that classifies text replies into Response.
    ''' </summary>
    Private Sub PuertoSerie_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles PuertoSerie.DataReceived
        Dim j As Integer
        Dim k As Integer
        Dim NumBytesRxCrides As Integer
        Dim Buffer() As Byte
        Try
            ' A dynamic variable size buffer
            NumBytesRxCrides = PuertoSerie.BytesToRead
            ' If BytesToRead is 0, ReDim to -1 gives an empty array, and the read and the loop do
            ' nothing.
            ReDim Buffer(NumBytesRxCrides - 1)
            PuertoSerie.Read(Buffer, 0, NumBytesRxCrides)
            For j = 0 To NumBytesRxCrides - 1
                k = RxCounter + j
                If k < MAX_BUF_RX Then
                    BufRxRAW(k) = Buffer(j)
                End If
                If Buffer(j) = &H8D Then
                    EndOfFrameKinetisBootMode = True

                End If
                strStringRx = strStringRx + Chr(Buffer(j))
            Next
            ' RxCounter is the number of bytes received since the sender reset it, and it is the
            ' length handed to the decoder.
            RxCounter = RxCounter + NumBytesRxCrides

            ' Response is set only from the first CR-terminated text after ucSendCommand2 resets
            ' it to CnCommWAIT.
            If InStr(strStringRx, vbCr) Then
                If Response = CnCommWAIT Then
                    'Ninguna respuesta recibida 
                    If InStr(strStringRx, Chr(comEstado.ACK)) Then
                        Response = CnCommACK
                    ElseIf InStr(strStringRx, Chr(&H15)) Then
                        Response = CnCommNACK
                    Else
                        Response = CnCommRESP
                    End If
                End If
                strStringRx = ""
            End If
            If EndOfFrameKinetisBootMode Then
                'Mirem si s'ha rebut alguna trama 
                If DecodeRxCodedFrameKinetis(RxCounter) Then
                    'hemos recibido 
                    FlagLectura = ST_COM_OK
                Else
                    FlagLectura = ST_COM_TIMEOUT
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Turns each byte into the character with that code, e.g. 72, 73 gives "HI".
    ''' </summary>
    Private Function Byte2String(ByVal values() As Byte) As String
        Dim k As Integer
        Byte2String = ""
        For k = 0 To values.Length - 1
            Byte2String = Byte2String + Chr(values(k))
        Next
    End Function
    ''' <summary>
    ''' Checks a decoded reply of Length bytes laid out as data, two checksum bytes and a final 13.
    ''' The sum of the Length-3 bytes before the checksum, plus that count, must equal the
    ''' big-endian value in BufRx(Length-3) and BufRx(Length-2). For a 5-byte ACK reply, 2 + 6 + 2 =
    ''' 10, so the checksum bytes must be 0 and 10.
    ''' </summary>
    Function bTestCheckRx(ByVal Length As Integer) As Boolean
        Dim suma1 As Long
        Dim SumResp As Long
        Dim CheckSumResp As Long
        Dim k As Integer
        suma1 = 0
        For k = 0 To (Length - 4)
            SumResp = BufRx(k)
            suma1 = suma1 + SumResp
        Next
        suma1 = suma1 + (Length - 3)

        CheckSumResp = BufRx(Length - 3)
        CheckSumResp = CheckSumResp * 256
        CheckSumResp = CheckSumResp + BufRx(Length - 2)
        If suma1 = CheckSumResp Then
            bTestCheckRx = True
        Else
            bTestCheckRx = False
        End If

    End Function
    ''' <summary>
    ''' Writes Longitud bytes from file offset Origen to flash address Destino; both Destino and
    ''' Longitud must be multiples of 4. A "W" command opens the write at Destino, and the data
    ''' follows in 64-byte chunks numbered by SeqCounter, with an empty data frame at the end. It
    ''' returns WF_OK, WF_BAD_PARAM, WF_TIMEOUT if the opening command fails, or WF_FAIL if a chunk
    ''' fails.
    ''' </summary>
    Public Function ProgFlashBlockSERIAL(ByVal Origen As Long, ByVal Destino As Long, ByVal Longitud As Long, ByVal SeqCounter As Byte, ByVal txt1 As System.Windows.Forms.TextBox, ByVal fs As System.IO.FileStream, ByRef disp_count As Long, ByVal disp_end As Long) As Integer
        ' Procedimiento para grabar un bloque de memoria en la cola (FLASH) de programa del PIC
        ' Este procedimiento se junta toda la informacion que hay que enviar y la prepara para hacerla 
        ' pasar dentro del los paquetes con el mision protocolo
        ' El procedimiento separa la informacion en paquetes de 64 bytes (que es el tamaño debuffer de la cola)
        'y le va pasando a la funcion Subir los 64 bytes para que realizen la grabacion
        Dim count As Long
        Dim disp_counter As Integer
        Dim Final As Long
        Dim N As Long
        Dim k As Long
        Dim Reintentos As Byte
        If Destino Mod 4 Then
            ProgFlashBlockSERIAL = comErroresR.WF_BAD_PARAM
            Exit Function
        End If
        If Longitud Mod 4 Then
            ProgFlashBlockSERIAL = comErroresR.WF_BAD_PARAM
            Exit Function
        End If
        count = Destino
        Final = count + Longitud
        N = Origen
        Dim RetEstado As Byte
        Dim bytesToUploadFinal As Long
        'Provar Synchro consegueix capgirar-li la truita per poder grabar...
        RetEstado = ucSendCommand2("W", count, 0, 5, 200, True)
        Dim strMsgAux As String = txt1.Text
        If RetEstado <> comResp.RX_ACK Then
            MsgBox(My.Resources.textos.ConError, MsgBoxStyle.Critical)
            ProgFlashBlockSERIAL = comErroresR.WF_TIMEOUT
            Exit Function

        End If
        If Not PuertoSerie.IsOpen Then PuertoSerie.Open()
        ' The file is read sequentially from Origen on, so each chunk continues where the previous
        ' one stopped.
        fs.Seek(N, System.IO.SeekOrigin.Begin)
        disp_counter = 0
        Do While count < Final
            'Traspasamos la informacion del disco a la memoria del ordenador
            If disp_counter = 0 Then
                txt1.Text = strMsgAux & "(" & Str(disp_count) & "/" & Str(disp_end) & ")"
                disp_counter = 10
            Else
                disp_counter = disp_counter - 1
            End If
            ' Chunk size: 5908 bytes go as 92 chunks of 64 and a final chunk of 20.
            If count + 64 <= Final Then
                bytesToUploadFinal = 64
            Else
                bytesToUploadFinal = Final - count
            End If
            ' Past the end of the file ReadByte gives -1, which pads with &HFF.
            For k = 0 To bytesToUploadFinal - 1
                Flash_Data(k) = CByte(fs.ReadByte() And &HFF)
            Next

            Reintentos = 0
            RetEstado = comResp.RX_NAK
            ' Three tries here, each of which may make three attempts inside
            ' ucSendFlashDataSERIAL, so one chunk can be sent up to nine times; FallosRx counts
            ' the failed tries.
            While (Not RetEstado = comResp.RX_ACK) And Reintentos < 3

                RetEstado = ucSendFlashDataSERIAL(Flash_Data, bytesToUploadFinal, SeqCounter, 1000, True)
                If RetEstado <> comResp.RX_ACK Then
                    FallosRx = FallosRx + 1
                End If
                Reintentos = Reintentos + 1
            End While
            ' The sequence number advances once per chunk, however many sends the chunk took, and
            ' wraps from 255 to 0.
            If SeqCounter = 255 Then
                SeqCounter = 0
            Else
                SeqCounter = SeqCounter + 1
            End If
            ' On a failed chunk, the file is closed and the link resynchronised, and an empty data
            ' frame is sent to leave write mode before WF_FAIL is returned.
            If RetEstado <> comResp.RX_ACK Then
                txt1.Text = strMsgAux & "(" & Str(disp_count) & "/" & Str(disp_end) & ")"
                MsgBox(My.Resources.textos.ErrorWriteFlash)
                fs.Close()
                txt1.Text = txt1.Text & vbCrLf
                txt1.Text = txt1.Text & My.Resources.textos.WriteFail & vbCrLf
                vSyncToCommandMode()
                If ucSendFlashDataSERIAL(Flash_Data, 0, 0, 300, True) <> comResp.RX_ACK Then
                    MsgBox(My.Resources.textos.ErrorExitWriteMode)

                End If
                EnableAllButtons()

                ProgFlashBlockSERIAL = comErroresR.WF_FAIL
                Exit Function
            End If
            count = count + bytesToUploadFinal
            disp_count = disp_count + bytesToUploadFinal
        Loop
        txt1.Text = strMsgAux & "(" & Str(disp_count) & "/" & Str(disp_end) & ")"
        ' The empty data frame with counter 0 ends the write; a failure here only shows a message,
        ' and WF_OK is still returned.
        If ucSendFlashDataSERIAL(Flash_Data, 0, 0, 300, True) <> comResp.RX_ACK Then
            MsgBox(My.Resources.textos.ErrorExitWriteMode)

        End If

        ProgFlashBlockSERIAL = comErroresR.WF_OK
    End Function

    ''' <summary>
    ''' Erases one sector with "F", using a fixed base plus the sector number as the address
    ''' argument and a 500 ms reply limit.
    ''' </summary>
    Public Function EraseFlashSector(ByVal Sector As Integer) As Byte
        EraseFlashSector = ucSendCommand2("F", &H55AA516 + Sector, 1, 5, 500, True)
    End Function
    ''' <summary>
    ''' "G" command with a fixed address argument, no length and a 900 ms reply limit; returns the
    ''' ucSendCommand2 result.
    ''' </summary>
    Public Function EraseFlashInstalBootLoader() As Byte 'Borra el sector de instalación
        EraseFlashInstalBootLoader = ucSendCommand2("G", &H55A755A, 0, 5, 900, True)
    End Function
    'boot manager
    Public Function ucSendFlashDataSERIAL(ByVal DataBuffer() As Byte, ByVal Longitud As Long, ByVal Counter As Byte, ByVal timeout As Long, Optional ByVal Reintentar As Boolean = True, Optional ByVal PseudoBin As Boolean = True) As Byte

        ' Sends one data frame of Longitud + 7 bytes: 2, &H41, the length byte, Counter, the data,
        ' a 16-bit checksum with the high byte first, and 13. The checksum is the sum of every
        ' byte before it plus their count; an empty frame with counter 0 gives 2 + 65 + 0 + 0 + 4
        ' = 71. The 5-byte reply is checked as in ucSendCommand2, and with Reintentar False only
        ' one attempt is made.
        Dim bufferout(600) As Byte
        Dim tps As Long
        Dim suma1 As Long

        Dim j As Integer

        On Error GoTo MalamentFitxer

        If Not PuertoSerie.IsOpen Then PuertoSerie.Open()

        PuertoSerie.DiscardInBuffer()

        RxCounter = 0
        NumBytesRx = 5
        FlagLectura = "WAIT"

        bufferout(0) = 2
        bufferout(1) = &H41
        ' Only Longitud And &HFF fits in the length byte; ProgFlashBlockSERIAL sends at most 64
        ' bytes per frame.
        bufferout(2) = CByte(Longitud And &HFF)
        bufferout(3) = Counter
        suma1 = 0
        For j = 0 To 3
            suma1 = suma1 + bufferout(j)
        Next

        For j = 0 To Longitud - 1
            bufferout(4 + j) = DataBuffer(j)
            suma1 = suma1 + DataBuffer(j)
        Next
        suma1 = suma1 + Longitud + 4

        ' High byte first. 64 data bytes plus 4 header bytes sum to at most 68 × 255 + 68 = 17408,
        ' well within 16 bits.
        bufferout(Longitud + 4) = (suma1 And &HFF00) \ &H100
        bufferout(Longitud + 5) = suma1 And &HFF
        bufferout(Longitud + 6) = &HD
        Dim i As Integer
        i = 0
        Do
            i = i + 1
            If i > 1 Then
                'contador de reintentos
                CntReintentosCom = CntReintentosCom + 1


                ' Before a retry, 145 (&H91) &H8D characters are written, one Write call each.
                For j = 1 To &H91
                    PuertoSerie.Write(Chr(&H8D))
                Next
            End If


            PuertoSerie.DiscardInBuffer()
            EndOfFrameKinetisBootMode = False
            RxCounter = 0
            NumBytesRx = 5
            FlagLectura = "WAIT"
            If PseudoBin Then
                SendPeudoBinFormatFrame(bufferout, Longitud + 7)
            Else
                PuertoSerie.Write(bufferout, 0, Longitud + 7)
            End If
            tps = Environment.TickCount
            Do While FlagLectura = "WAIT" And tps + timeout > Environment.TickCount
                Application.DoEvents()
            Loop

            If FlagLectura = ST_COM_OK Then
                'procesar la trama?...
                If bTestCheckRx(5) Then
                    ucSendFlashDataSERIAL = comResp.RX_NAK
                    If BufRx(1) = comEstado.ACK Then ucSendFlashDataSERIAL = comResp.RX_ACK
                    If BufRx(1) = 21 Then ucSendFlashDataSERIAL = comResp.RX_NAK
                Else
                    ucSendFlashDataSERIAL = comResp.RX_BADCHECKSUM
                End If
            Else
                ucSendFlashDataSERIAL = comResp.RX_TIMEOUT
            End If
        Loop While (Not ucSendFlashDataSERIAL = comResp.RX_ACK) And (i < 3) And Reintentar
        Exit Function

' Any runtime error, such as a port that cannot be opened, lands here, and the function returns
' its last assigned result, 0 if none was assigned.
MalamentFitxer:



    End Function


    ''' <summary>
    ''' Two characters, the high byte then the low byte of Val, e.g. 258 gives Chr(1) and Chr(2).
    ''' </summary>
    Public Function IntToString(ByVal Val As Integer) As String
        Dim parte1 As Integer
        Dim parte2 As Byte
        Dim texte As String
        texte = ""
        parte1 = Int(Val \ 256)
        parte2 = CByte(Val And 255)
        texte = Chr(parte1) + Chr(parte2)
        Return texte
    End Function

    ''' <summary>
    ''' Asks the device for a checksum over a flash range in two steps: "C" sends the start address,
    ''' and "L" sends the end address and gets a 9-byte reply. The value is the low nibbles of
    ''' BufRx(2) to BufRx(5), most significant first, so "1", "2", ":" and "?" give &amp;H12AF. On
    ''' any failure check_recibido is 0 and the failing status is returned.
    ''' </summary>
    Public Function ReadFlashBlockChecksum(ByVal Initial_adr As Long, ByVal End_adr As Long, ByRef check_recibido As Long) As Byte
        Dim long_lectura As Integer
        Dim Estado As Byte
        Dim j As Integer

        long_lectura = 0
        Estado = ucSendCommand2("C", Initial_adr, long_lectura, 5, 500, True)
        If Estado <> comResp.RX_ACK Then
            check_recibido = 0
            ReadFlashBlockChecksum = Estado
            Exit Function
        End If
        'leemos el siguiente bloque del mismo sector o un sector diferente...
        Estado = ucSendCommand2("L", End_adr, long_lectura, 9, 1000, True)
        If Estado <> comResp.RX_ACK Then
            check_recibido = 0
            ReadFlashBlockChecksum = Estado
            Exit Function
        End If

        check_recibido = 0
        For j = 2 To 5
            check_recibido = check_recibido * 16
            check_recibido = check_recibido + (BufRx(j) And &HF)
        Next

        'Final de la lectura.
        ReadFlashBlockChecksum = Estado
    End Function
    ''' <summary>
    ''' Compares the device checksum of Longitud bytes from Adr_IniciFlash with what
    ''' CRC16.ReadFileBinBlockCRC16 returns for Longitud bytes of the file from Adr_IniciFitxer.
    ''' Both ranges end at start + Longitud - 1, e.g. 2048 bytes from &amp;H8006000 end at
    ''' &amp;H80067FF. A device read failure gives VF_VISOR_ERROR, a file failure VF_FILE_ERROR, and
    ''' unequal values VF_VERIF_FAIL.
    ''' </summary>
    Public Function VerifyDataWritedSERIE(ByVal fs As System.IO.FileStream, ByVal Adr_IniciFlash As Long, ByVal Adr_IniciFitxer As Long, ByVal Longitud As Long) As Byte
        Dim FinalAdrReadFlash As Long
        Dim RetCode As Byte
        Dim FinalAdrReadFile As Long
        Dim check_fichero, check_Flash As Long

        FinalAdrReadFlash = Adr_IniciFlash + Longitud - 1
        FinalAdrReadFile = Adr_IniciFitxer + Longitud - 1
        RetCode = ReadFlashBlockChecksum(Adr_IniciFlash, FinalAdrReadFlash, check_Flash)
        If RetCode <> comResp.RX_ACK Then
            'Error leyendo??? 
            VerifyDataWritedSERIE = comErroresV.VF_VISOR_ERROR
            Exit Function

        End If
        If Not CRC16.ReadFileBinBlockCRC16(fs, Adr_IniciFitxer, FinalAdrReadFile, check_fichero) Then
            'Error leyendo??? 
            VerifyDataWritedSERIE = comErroresV.VF_FILE_ERROR
            Exit Function

        End If

        If check_fichero <> check_Flash Then
            'Error checksum erroneo
            VerifyDataWritedSERIE = comErroresV.VF_VERIF_FAIL
            Exit Function

        End If
        VerifyDataWritedSERIE = comErroresV.VF_OK
    End Function
    ''' <summary>
    ''' Sums the file range as little-endian 16-bit words, keeping 16 bits, e.g. bytes 01 02 03 04
    ''' give &amp;H0201 + &amp;H0403 = &amp;H0604. Bytes are read in pairs, so an odd-length range
    ''' reads one byte past End_adr. At the end of the file ReadByte returns -1 and CByte fails, so
    ''' the function returns False with check_fichero 0.
    ''' </summary>
    Public Function ReadFileBinBlockChecksum(ByVal fs As System.IO.FileStream, ByVal Initial_adr As Long, ByVal End_adr As Long, ByRef check_fichero As Long) As Boolean

        On Error GoTo fallo_lectura
        fs.Seek(Initial_adr, System.IO.SeekOrigin.Begin)

        Dim cont_addr As Long
        Dim count As Long
        Dim msb, lsb As Byte
        Dim Valor As Long

        cont_addr = 0


        For count = Initial_adr To End_adr Step 2

            lsb = CByte(fs.ReadByte())
            msb = CByte(fs.ReadByte())

            Valor = msb
            Valor = Valor * 256
            Valor = Valor + lsb
            cont_addr = cont_addr + Valor
            cont_addr = cont_addr And &HFFFF
        Next
        check_fichero = cont_addr
        ReadFileBinBlockChecksum = True
        Exit Function
fallo_lectura:
        check_fichero = 0
        ReadFileBinBlockChecksum = False
    End Function
    ''' <summary>
    ''' Maps a comErroresV code to its name for the error box; any other code gives "???".
    ''' </summary>
    Public Function GetVerificationErrorText(ByVal codi As Integer) As String
        Select Case codi
            Case comErroresV.VF_OK
                GetVerificationErrorText = "VF_OK"
            Case comErroresV.VF_VERIF_FAIL
                GetVerificationErrorText = "VF_VERIF_FAIL"
            Case comErroresV.VF_VISOR_ERROR
                GetVerificationErrorText = "VF_VISOR_ERROR"
            Case comErroresV.VF_FILE_ERROR
                GetVerificationErrorText = "VF_FILE_ERROR"
            Case Else
                GetVerificationErrorText = "???"
        End Select
    End Function
    ''' <summary>
    ''' Moves every character above "9" up by 7. This turns the ":" to "?" that LongToStringHexa
    ''' produces for 10 to 15 into "A" to "F", e.g. "0:3?" becomes "0A3F".
    ''' </summary>
    Function ConvertToRealASCII(ByVal strhex As String) As String
        Dim i As Long
        Dim CharToConvert As String
        Dim StrResult As String
        StrResult = ""
        For i = 1 To Len(strhex)
            CharToConvert = Mid(strhex, i, 1)
            If CharToConvert > "9" Then
                CharToConvert = Chr(Asc(CharToConvert) + 7)
            End If
            StrResult = StrResult + CharToConvert
        Next
        ConvertToRealASCII = StrResult
    End Function
    ''' <summary>
    ''' Parses hex text in either digit form. After upper-casing, letters move down by 7, so "A" and
    ''' ":" both mean 10. Any other character returns 999999, e.g. "1F" gives 31 and "1G" gives
    ''' 999999.
    ''' </summary>
    Public Function StringHexToLong(ByVal value As String) As Long

        Dim b As Byte
        Dim valueLen As Integer
        Dim k As Integer
        StringHexToLong = 0
        value = UCase(value)
        valueLen = Len(value)
        For k = 1 To valueLen
            b = CByte(Asc(Mid(value, k, 1)))
            If b > 64 Then b = CByte(b - 7)
            If b < &H30 Or b > &H3F Then
                StringHexToLong = 999999
                Exit Function
            End If
            b = CByte(b And &HF)
            StringHexToLong = StringHexToLong * 16
            StringHexToLong = StringHexToLong + b
        Next


    End Function

    ''' <summary>
    ''' Writes the low 32 bits of Val as eight characters, two per byte from the most significant,
    ''' with each nibble added to "0". Nibbles 10 to 15 therefore come out as ":" to "?", e.g.
    ''' &amp;H1A2B3C4D gives "1:2;3&lt;4=".
    ''' </summary>
    Public Function LongToStringHexa(ByVal Val As Long) As String
        Dim parte1 As Long
        Dim parte2 As Byte
        Dim texte As String
        texte = ""

        parte1 = Int(Val \ 2 ^ 24)
        parte2 = CByte(parte1 And &HF)
        parte1 = (parte1 And &HF0) \ &H10
        texte = texte + Chr((parte1) + Asc("0")) + Chr(parte2 + Asc("0"))

        parte1 = Int(Val \ 2 ^ 16)
        parte2 = CByte(parte1 And &HF)
        parte1 = (parte1 And &HF0) \ &H10
        texte = texte + Chr((parte1) + Asc("0")) + Chr(parte2 + Asc("0"))

        parte1 = Int(Val \ 2 ^ 8)
        parte2 = CByte(parte1 And &HF)
        parte1 = (parte1 And &HF0) \ &H10
        texte = texte + Chr((parte1) + Asc("0")) + Chr(parte2 + Asc("0"))

        parte1 = Int(Val)
        parte2 = CByte(parte1 And &HF)
        parte1 = (parte1 And &HF0) \ &H10
        texte = texte + Chr((parte1) + Asc("0")) + Chr(parte2 + Asc("0"))


        LongToStringHexa = texte
    End Function
    ''' <summary>
    ''' Byte form of LongToStringHexa, written into buf from pos; ucSendCommand2 uses it for the
    ''' address in bytes 2 to 9.
    ''' </summary>
    Public Sub LongToStringHexaBin(ByVal Val As Long, ByRef buf() As Byte, ByVal pos As Integer)
        Dim parte1 As Long
        Dim parte2 As Byte
        parte1 = Int(Val \ 2 ^ 24)
        parte2 = CByte(parte1 And &HF)
        parte1 = (parte1 And &HF0) \ &H10
        buf(pos + 0) = CByte(parte1 + Asc("0"))
        buf(pos + 1) = CByte(parte2 + Asc("0"))

        parte1 = Int(Val \ 2 ^ 16)
        parte2 = CByte(parte1 And &HF)
        parte1 = (parte1 And &HF0) \ &H10
        buf(pos + 2) = CByte(parte1 + Asc("0"))
        buf(pos + 3) = CByte(parte2 + Asc("0"))


        parte1 = Int(Val \ 2 ^ 8)
        parte2 = CByte(parte1 And &HF)
        parte1 = (parte1 And &HF0) \ &H10
        buf(pos + 4) = CByte(parte1 + Asc("0"))
        buf(pos + 5) = CByte(parte2 + Asc("0"))

        parte1 = Int(Val)
        parte2 = CByte(parte1 And &HF)
        parte1 = (parte1 And &HF0) \ &H10
        buf(pos + 6) = CByte(parte1 + Asc("0"))
        buf(pos + 7) = CByte(parte2 + Asc("0"))
        Return

    End Sub
    ''' <summary>
    ''' Appends two checksum characters: the sum of the character codes plus the length, kept to 8
    ''' bits, written as two nibbles added to "0". "AB" gives 65 + 66 + 2 = 133 = &amp;H85, so the
    ''' result is "AB85".
    ''' </summary>
    Public Function AddCheckSum(ByVal Instring As String) As String
        Dim Longitud As Integer
        Dim Msg As String
        Dim longitud_trama As Long
        Dim Parte1 As Byte
        Dim Parte2 As Byte
        Dim k As Integer
        Longitud = Len(Instring)
        longitud_trama = 0
        For k = 1 To Longitud
            longitud_trama = longitud_trama + Asc(Mid(Instring, k, 1))
        Next
        longitud_trama = (longitud_trama + Longitud) And &HFF
        Parte2 = CByte(longitud_trama And &HF)
        Parte1 = CByte((longitud_trama And &HF0) \ &H10)
        Msg = Instring + Chr(Parte1 + Asc("0")) + Chr(Parte2 + Asc("0"))
        AddCheckSum = Msg

    End Function
    ''' <summary>
    ''' Byte form of AddCheckSum. The checksum of buf(0) to buf(longBuffer - 1) goes into
    ''' buf(longBuffer) and buf(longBuffer + 1), so buf needs two spare places after the data.
    ''' </summary>
    Public Sub AddCheckSumBuffer(ByRef buf() As Byte, ByVal longBuffer As Integer)
        Dim Longitud As Integer
        Dim longitud_trama As Long
        Dim Parte1 As Byte
        Dim Parte2 As Byte
        Dim k As Integer
        Longitud = longBuffer
        longitud_trama = 0
        For k = 0 To Longitud - 1
            longitud_trama = longitud_trama + buf(k)
        Next
        longitud_trama = (longitud_trama + Longitud) And &HFF
        Parte2 = CByte(longitud_trama And &HF)
        Parte1 = CByte((longitud_trama And &HF0) \ &H10)
        buf(Longitud) = CByte(Parte1 + Asc("0"))
        buf(Longitud + 1) = CByte(Parte2 + Asc("0"))

    End Sub
    Private Sub PuertoSerie_ErrorReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialErrorReceivedEventArgs) Handles PuertoSerie.ErrorReceived

    End Sub
    Private Sub butExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Configures the port without opening it, because ucSendCommand2 inside ReadExtraInfo opens a
    ''' closed port; the port is left open afterwards.
    ''' </summary>
    Private Sub cmdTestRead_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdTestRead.Click
        If PuertoSerie.IsOpen Then PuertoSerie.Close()
        PuertoSerie.PortName = "COM" & My.Settings.PuertoBL
        PuertoSerie.BaudRate = 115200
        PuertoSerie.Parity = IO.Ports.Parity.None
        PuertoSerie.DataBits = 8
        PuertoSerie.StopBits = IO.Ports.StopBits.One
        PuertoSerie.WriteBufferSize = 512
        PuertoSerie.ReceivedBytesThreshold = 1
        PuertoSerie.Encoding = System.Text.Encoding.GetEncoding(1252)
        PuertoSerie.DiscardNull = False
        Dim UID As String
        If ReadExtraInfo(UID) Then

            MsgBox("Lectura correcta : " & UID)
        Else
            MsgBox("Fallo lectura")
        End If
    End Sub

    ''' <summary>
    ''' Each language entry unchecks its siblings, checks itself, applies and saves the culture, and
    ''' here also empties the device list.
    ''' </summary>
    Private Sub Idioma_es_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Idioma_es.Click
        Dim mnuX As ToolStripMenuItem
        Dim mnuItem As ToolStripMenuItem
        Dim Selector As System.Collections.IEnumerator
        mnuX = sender
        Selector = IdiomaToolStripMenuItem.DropDownItems.GetEnumerator
        Do While Selector.MoveNext = True
            mnuItem = Selector.Current
            mnuItem.Checked = False
        Loop
        mnuX.Checked = True

        SeleccionaNuevoIdioma("es-ES")
        My.Settings.Idioma = "es-ES"
        My.Settings.Save()
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(My.Settings.Idioma)
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(My.Settings.Idioma)

        lstDCELLsList.Items.Clear()
    End Sub
    Private Sub Idioma_en_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Idioma_en.Click
        Dim mnuX As ToolStripMenuItem
        Dim mnuItem As ToolStripMenuItem
        Dim Selector As System.Collections.IEnumerator
        mnuX = sender
        Selector = IdiomaToolStripMenuItem.DropDownItems.GetEnumerator
        Do While Selector.MoveNext = True
            mnuItem = Selector.Current
            mnuItem.Checked = False
        Loop
        mnuX.Checked = True

        SeleccionaNuevoIdioma("en")
        My.Settings.Idioma = "en"
        My.Settings.Save()
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(My.Settings.Idioma)
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(My.Settings.Idioma)


        lstDCELLsList.Items.Clear()


    End Sub
    ''' <summary>
    ''' Sets both cultures first, because ChangeLanguage reads CurrentCulture and the caption reads
    ''' localized resources.
    ''' </summary>
    Private Sub SeleccionaNuevoIdioma(ByVal lang As String)

        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(lang)
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(lang)

        Call ChangeLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.ToString)

        PonerTituloProgBootloader(lang)

    End Sub
    ''' <summary>
    ''' Reapplies the form's localized resources for lang to every control, through CambiaControles
    ''' recursively, and then to the listed menu items one by one, since menu items are not in the
    ''' Controls collection. It also clears txtArchivo.
    ''' </summary>
    Private Sub ChangeLanguage(ByVal lang As String)
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormBootLoader))

        Dim ctlX As Control
        For Each ctlX In Me.Controls
            Call CambiaControles(ctlX, lang)
        Next


        txtArchivo.Text = ""

        resources.ApplyResources(Idioma_en, Idioma_en.Name, New System.Globalization.CultureInfo(lang))
        resources.ApplyResources(Idioma_es, Idioma_es.Name, New System.Globalization.CultureInfo(lang))
        resources.ApplyResources(IdiomaToolStripMenuItem, IdiomaToolStripMenuItem.Name, New System.Globalization.CultureInfo(lang))
        resources.ApplyResources(PuertoSerieToolStripMenuItem, PuertoSerieToolStripMenuItem.Name, New System.Globalization.CultureInfo(lang))
        resources.ApplyResources(AcercaDeToolStripMenuItem, AcercaDeToolStripMenuItem.Name, New System.Globalization.CultureInfo(lang))
        resources.ApplyResources(AyudaToolStripMenuItem, AyudaToolStripMenuItem.Name, New System.Globalization.CultureInfo(lang))

        resources.ApplyResources(SistemaToolStripMenuItem, SistemaToolStripMenuItem.Name, New System.Globalization.CultureInfo(lang))

        resources.ApplyResources(ModeToolStripMenuItem, ModeToolStripMenuItem.Name, New System.Globalization.CultureInfo(lang))
        resources.ApplyResources(NormalToolStripMenuItem, NormalToolStripMenuItem.Name, New System.Globalization.CultureInfo(lang))
        resources.ApplyResources(FastToolStripMenuItem, FastToolStripMenuItem.Name, New System.Globalization.CultureInfo(lang))


    End Sub
    ''' <summary>
    ''' Applies the resources named after cont.Name, then recurses into its child controls; each
    ''' call creates its own resource manager.
    ''' </summary>
    Public Sub CambiaControles(ByVal cont As Control, ByVal lang As String)
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormBootLoader))
        Dim ctl As Control
        resources.ApplyResources(cont, cont.Name, New System.Globalization.CultureInfo(lang))
        For Each ctl In cont.Controls
            CambiaControles(ctl, lang)
        Next
    End Sub
    ''' <summary>
    ''' An application description of exactly "T" opens AboutBoxTS; any other description opens
    ''' AboutBox.
    ''' </summary>
    Private Sub AcercaDeToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AcercaDeToolStripMenuItem.Click
        If My.Application.Info.Description <> "T" Then
            AboutBox.ShowDialog()
        Else
            AboutBoxTS.ShowDialog()
        End If
    End Sub


    Private Sub Idioma_cn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Idioma_cn.Click
        Dim mnuX As ToolStripMenuItem
        Dim mnuItem As ToolStripMenuItem
        Dim Selector As System.Collections.IEnumerator
        mnuX = sender
        Selector = IdiomaToolStripMenuItem.DropDownItems.GetEnumerator
        Do While Selector.MoveNext = True
            mnuItem = Selector.Current
            mnuItem.Checked = False
        Loop
        mnuX.Checked = True
        SeleccionaNuevoIdioma("zh-Hans")
        My.Settings.Idioma = "zh-Hans"
        My.Settings.Save()
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(My.Settings.Idioma)
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo(My.Settings.Idioma)
    End Sub
    ''' <summary>
    ''' Switches to the serial link, saves the choice and releases the PCAN channel unless it is
    ''' already stopped.
    ''' </summary>
    Private Sub SERIALToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SERIALToolStripMenuItem.Click
        Dim mnuX As ToolStripMenuItem
        Dim mnuItem As ToolStripMenuItem
        Dim Selector As System.Collections.IEnumerator
        mnuX = sender
        Selector = SistemaToolStripMenuItem.DropDownItems.GetEnumerator
        Do While Selector.MoveNext = True
            mnuItem = Selector.Current
            mnuItem.Checked = False
        Loop
        mnuX.Checked = True
        My.Settings.Sistema = CONEXION_SERIAL
        My.Settings.Save()
        enComm_System = comTYPE.CT_SERIAL
        'El sistema va propiament apagat
        If enCanActive <> CAN_Status.CANST_STOP Then

            PCANBasic.Uninitialize(PCANBasic.PCAN_USBBUS1)
            enCanActive = CAN_Status.CANST_STOP
        End If
        vActualizaEstatusBar()
    End Sub
    ''' <summary>
    ''' Switches to CAN. A bus-off channel is released first, so that it, like a stopped one, is
    ''' initialised again at 125 kbit/s; a running channel is kept. The status bar refresh also
    ''' clears the found device list.
    ''' </summary>
    Private Sub CANToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CANToolStripMenuItem.Click
        Dim mnuX As ToolStripMenuItem
        Dim mnuItem As ToolStripMenuItem
        Dim Selector As System.Collections.IEnumerator
        mnuX = sender
        Selector = SistemaToolStripMenuItem.DropDownItems.GetEnumerator
        Do While Selector.MoveNext = True
            mnuItem = Selector.Current
            mnuItem.Checked = False
        Loop
        mnuX.Checked = True
        My.Settings.Sistema = CONEXION_CAN
        My.Settings.Save()
        enComm_System = comTYPE.CT_CAN
        'set the EV CAN bus
        If enCanActive = CAN_Status.CANST_BUSOFF Then
            PCANBasic.Uninitialize(PCANBasic.PCAN_USBBUS1)
            enCanActive = CAN_Status.CANST_STOP
        End If
        If enCanActive = CAN_Status.CANST_STOP Then
            Dim stsResult As TPCANStatus

            ' Connects a selected PCAN-USB device
            '
            stsResult = PCANBasic.Initialize(PCANBasic.PCAN_USBBUS1, TPCANBaudrate.PCAN_BAUD_125K, TPCANType.PCAN_TYPE_ISA, 256, 3)

            If stsResult = TPCANStatus.PCAN_ERROR_OK Then
                enCanActive = CAN_Status.CANST_RUN
            End If
        End If
        vActualizaEstatusBar(True)
    End Sub
    ''' <summary>
    ''' ACK is the ASCII acknowledge code 6 compared with the reply status byte; the receive code
    ''' also tests 21, the ASCII negative acknowledge.
    ''' </summary>
    Public Enum comEstado
        ACK = &H6
        MAX_BUF_RX = 2000
        MAX_BUF_FLASH_DATA = 2000

    End Enum

    ''' <summary>
    ''' Restarts tmrTimeOut as a one-shot timer. It clears bTimerTimeout, and the Tick handler sets
    ''' it and stops the timer, so callers can poll the flag for intTimerInterval milliseconds.
    ''' </summary>
    Public Sub setTimeOut(ByVal intTimerInterval As Integer)
        tmrTimeOut.Enabled = False
        bTimerTimeout = False
        tmrTimeOut.Interval = intTimerInterval
        tmrTimeOut.Enabled = True
    End Sub
    Private Sub tmrTimeOut_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrTimeOut.Tick
        bTimerTimeout = True
        tmrTimeOut.Enabled = False
    End Sub
    Private Sub SystemConection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SystemConection.Click
        Dim frmcanIn As New FormCAN_Info
        frmcanIn.ShowDialog()
    End Sub
    ''' <summary>
    ''' Keeps exactly one of the Normal and Fast entries checked to match bFastModeCAN.
    ''' </summary>
    Private Sub ActualizaMenuModoCAN()
        If Not bFastModeCAN Then
            NormalToolStripMenuItem.Checked = True
            FastToolStripMenuItem.Checked = False
        Else
            NormalToolStripMenuItem.Checked = False
            FastToolStripMenuItem.Checked = True
        End If
    End Sub
    ''' <summary>
    ''' Each mode choice is saved to settings and reflected in the menu.
    ''' </summary>
    Private Sub NormalToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NormalToolStripMenuItem.Click
        bFastModeCAN = False
        My.Settings.FastMode = False
        My.Settings.Save()
        ActualizaMenuModoCAN()
    End Sub
    Private Sub FastToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FastToolStripMenuItem.Click
        bFastModeCAN = True
        My.Settings.FastMode = True
        My.Settings.Save()
        ActualizaMenuModoCAN()

    End Sub
    ''' <summary>
    ''' Turns a numeric SDO value into version text. The value becomes eight hex digits, each byte
    ''' from the most significant is taken as one character, and "V1." is put in front, e.g.
    ''' &amp;H30313233 gives "V1.0123".
    ''' </summary>
    Private Function DecodeWSVer_CANOPEN(ByVal VerInput As String) As String
        Dim key As String
        Dim Val1 As Byte
        Dim texte As String
        Dim VerTemp As String
        Dim Contador As Integer

        VerTemp = ConvertToRealASCII(LongToStringHexa(Val(VerInput)))

        texte = "V1."
        For Contador = 0 To 3
            key = "&H" + Mid(VerTemp, 1 + 2 * Contador, 2)
            Val1 = CByte(Val(key))
            texte = texte + Chr(Val1)
        Next
        Return texte
    End Function

    ''' <summary>
    ''' Searches the CAN bus and fills lstDCELLsList. Devices returned by uiBuscarCelulasCAN get
    ''' their identifier, serial number and device text. Nodes 1 to 127 whose heartbeat was seen
    ''' after uiBuscarCelulaCANOPEN get their node number plus SDO index &amp;H2100 subindex 1, and
    ''' subindex 3 decoded as a version, or "???" on a failed read. The total goes to
    ''' lblSearchStatus for bSeleccionaID.
    ''' </summary>
    Private Sub butSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butSearch.Click
        Dim txtSize As String = ""
        Dim TextDevice As String = ""
        Dim txtLegalVersion As String = ""
        Dim txtBootVersion As String = ""
        Dim txtIdHard As String = ""
        Dim txtIDsoft As String = ""
        Dim bBootRunning As Boolean = False
        Dim PrevActBut As Boolean
        Dim i As Integer
        Dim itmX As ListViewItem
        Dim SizeBootSectors As Integer
        Dim NumDCells As Integer

        Dim strSDOuns As String

        bBootRunning = False
        SizeBootSectors = 0
        NumDCells = 0
        strSDOuns = ""

        butSearch.Enabled = False
        ' Remembered so the update button gets back its earlier state at the end.
        PrevActBut = butActualizar.Enabled
        butActualizar.Enabled = False
        butExit.Enabled = False
        Me.Cursor = Cursors.WaitCursor


        lstDCELLsList.Items.Clear()
        lstDCELLsList.CheckBoxes = True
        lblSearchStatus.Text = "0"
        ' Reopens the channel first; the search runs only when that leaves it running.
        TryConnectCANInterface()
        If enCanActive = CAN_Status.CANST_RUN Then
            NumDCells = uiBuscarCelulasCAN(DCell_Found)
            If NumDCells > 0 Then
                For i = 0 To NumDCells - 1
                    itmX = lstDCELLsList.Items.Add(DCell_Found(i).ID)
                    itmX.SubItems.Add(DCell_Found(i).SNR)
                    ReadSystemAVInfoCAN(CType(DCell_Found(i).ID, UInt32), txtSize, TextDevice, txtLegalVersion, txtBootVersion, txtIdHard, txtIDsoft, bBootRunning, SizeBootSectors)
                    itmX.SubItems.Add(TextDevice)
                Next
            End If
            uiBuscarCelulaCANOPEN()
            For i = 1 To 127

                If Dcell_Heartbeat_Rx(i) Then
                    itmX = lstDCELLsList.Items.Add(i)
                    If bReadCANSDO(i, &H2100, 1, TP_UI32, strSDOuns) Then
                        itmX.SubItems.Add(strSDOuns)
                    Else
                        itmX.SubItems.Add("???")
                    End If
                    If bReadCANSDO(i, &H2100, 3, TP_UI32, strSDOuns) Then
                        itmX.SubItems.Add(DecodeWSVer_CANOPEN(strSDOuns))
                    Else
                        itmX.SubItems.Add("???")
                    End If
                    NumDCells = NumDCells + 1
                End If
            Next
            lblSearchStatus.Text = NumDCells.ToString()
        Else
            MsgBox(My.Resources.textos.ErrCANnoActivo, MsgBoxStyle.Critical)
        End If
        butSearch.Enabled = True
        Me.Cursor = Cursors.Default
        butActualizar.Enabled = PrevActBut
        butExit.Enabled = True
    End Sub

    ''' <summary>
    ''' One-shot like tmrTimeOut: the first tick stops the timer and sets bTimerSearchTimeout for
    ''' whoever polls it.
    ''' </summary>
    Private Sub tmrSearch_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrSearch.Tick
        tmrSearch.Enabled = False
        bTimerSearchTimeout = True
    End Sub
End Class
