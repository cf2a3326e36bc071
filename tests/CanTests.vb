Imports textos = BootloaderDC_190iD.My.Resources.textos

Public Class CanTests
    ''' <summary>
    ''' Sets the device list that the stub's PCANBasic.Initialize reads. A new SimulatedBus is built
    ''' only when the list differs from the last one, so tests that pass the same list can meet
    ''' devices whose flash and state earlier steps have changed.
    ''' </summary>
    Private Shared Sub Bus(ByVal dispositivos As String)
        Environment.SetEnvironmentVariable("PCAN_STANDIN_DEVICES", dispositivos)
    End Sub

    ''' <summary>
    ''' Turns each row of the device list into "first column|second|third", so a whole list can be
    ''' compared in one Assert.Equal.
    ''' </summary>
    Private Shared Function Lista(ByVal f As FormBootLoader) As String()
        Dim lineas As New List(Of String)
        For Each item As ListViewItem In CType(f.Controls("lstDCELLsList"), ListView).Items
            lineas.Add(item.Text & "|" & item.SubItems(1).Text & "|" & item.SubItems(2).Text)
        Next
        Return lineas.ToArray()
    End Function

    <Fact>
    Public Sub LaBusquedaEncuentraLosDosTiposDeEquipo()
        Bus("1500@5,1600")
        EnVentana(Sub(f)
                      f.butSearch.PerformClick()
                      ' The first column is 102400 (1600 × 64, the base id of the device that runs
                      ' its bootloader) for SNR 1600, and node number 5 for SNR 1500, which runs
                      ' its application.
                      Assert.Equal({"102400|1600|01.02.03", "5|1500|V1.0102"}, Lista(f))
                      Assert.Equal("2", f.lblSearchStatus.Text)
                      Assert.True(Elegir(f, Imagen(4096)))
                      f.butActualizar.PerformClick()
                      Assert.Equal({textos.ErrMasDeUnaCelula}, Mensajes.ToArray())
                      Assert.Equal("", f.txtInfo.Text)
                      Assert.Equal(1, uiBuscarCelulaCANOPEN())
                      ' SNR 20 answers from id &H500, which the search leaves out; the device answering after it is kept.
                      Bus("20,1600")
                      f.butSearch.PerformClick()
                      Assert.Equal({"102400|1600|01.02.03"}, Lista(f))
                  End Sub)
    End Sub

    <Fact>
    Public Sub UnaActualizacionRapidaSeVerifica()
        Bus("1600")
        Dim ruta As String = Imagen(6000)
        EnVentana(Sub(f)
                      f.butSearch.PerformClick()
                      Assert.Equal("1", f.lblSearchStatus.Text)
                      Assert.True(Elegir(f, ruta))
                      Assert.True(f.FastToolStripMenuItem.Checked)
                      f.butActualizar.PerformClick()
                      Assert.Empty(Mensajes)
                      Assert.Contains(textos.UpdateOK, f.txtInfo.Text)
                      Assert.Contains(textos.UpdateFinished, f.txtInfo.Text)
                      ' The update leaves the status at 0, so the second update below begins with
                      ' a new search.
                      Assert.Equal("0", f.lblSearchStatus.Text)
                      Using escrito As New FileStream(ruta, FileMode.Open, FileAccess.Read), otro As New FileStream(Imagen(6000, semilla:=3), FileMode.Open, FileAccess.Read)
                          ' &H8006000 is flash start &H8000000 plus the 12 boot sectors of 2048
                          ' bytes (24576 = &H6000), which is the first address where the device
                          ' accepts a packet. The written file is expected to give 1 and a file
                          ' made with another seed 2, so the check tells the two apart.
                          Assert.Equal(1, VerifyDataWritedCAN(1600 * 64, escrito, &H8006000, 2048, 6000))
                          Assert.Equal(2, VerifyDataWritedCAN(1600 * 64, otro, &H8006000, 2048, 6000))
                      End Using
                      ' A length past the first sector that is not a multiple of 4 is padded past the end of the file.
                      ruta = Imagen(6001)
                      ' The device keeps the first image's bytes, and it refuses any packet over
                      ' bytes that are not &HFF, so this update succeeds only if it erases the
                      ' area first.
                      f.butSearch.PerformClick()
                      Assert.True(Elegir(f, ruta))
                      f.butActualizar.PerformClick()
                      Assert.Empty(Mensajes)
                      Assert.Contains(textos.UpdateFinished, f.txtInfo.Text)
                      Using escrito As New FileStream(ruta, FileMode.Open, FileAccess.Read)
                          Assert.Equal(1, VerifyDataWritedCAN(1600 * 64, escrito, &H8006000, 2048, 6001))
                      End Using
                  End Sub)
    End Sub

    <Fact>
    Public Sub ElegirSerieDuranteLaBusquedaNoLaCuelga()
        ' With no devices on the bus, the search gets no replies and advances only on its timers.
        Bus("")
        EnVentana(Sub(f)
                      Dim colgada As Boolean = False
                      ' Windows Forms timers tick only while messages are pumped, so both timers
                      ' fire during butSearch.PerformClick only as long as the search keeps
                      ' pumping.
                      Dim serie As New Windows.Forms.Timer With {.Interval = 10}
                      Dim rescate As New Windows.Forms.Timer With {.Interval = 1500}
                      ' SERIAL is chosen once the search waits 200 ms for the devices' replies.
                      AddHandler serie.Tick, Sub()
                                                 If Not f.tmrTimeOut.Enabled OrElse f.tmrTimeOut.Interval <> 200 Then Return
                                                 serie.Stop()
                                                 f.SERIALToolStripMenuItem.PerformClick()
                                             End Sub
                      ' Still collecting replies when the heartbeat wait should have begun: CAN again ends it.
                      AddHandler rescate.Tick, Sub()
                                                   rescate.Stop()
                                                   colgada = Not f.tmrSearch.Enabled
                                                   f.CANToolStripMenuItem.PerformClick()
                                               End Sub
                      serie.Start()
                      rescate.Start()
                      Try
                          f.butSearch.PerformClick()
                      Finally
                          serie.Dispose()
                          rescate.Dispose()
                          ' Choosing CAN again leaves the window on the CAN interface for the
                          ' tests that follow, even when the search throws.
                          f.CANToolStripMenuItem.PerformClick()
                      End Try
                      Assert.False(colgada)
                  End Sub)
    End Sub

    <Fact>
    Public Sub LosMensajesRPDOYNMTSeEscriben()
        Bus("1500@5")
        EnVentana(Sub(f)
                      f.TryConnectCANInterface()
                      ' The channel has to be open first, because the stub's Write refuses every
                      ' frame while the channel is not initialized.
                      Assert.True(CAN_SendRPDOFunction(5, 8, New ByteBuffer8 With {.Data = New Byte(7) {}}))
                      Assert.True(CANOPEN_NMT_Write(5, 1))
                  End Sub)
    End Sub

    <Fact>
    Public Sub UnNodoCANopenSeDesbloqueaYSeActualizaEnModoNormal()
        Bus("1500@5")
        EnVentana(Sub(f)
                      ' In Normal mode the node has to be unlocked through &H2A00 before the
                      ' update. The stub enters its bootloader on command 6 only after a correct
                      ' answer to its challenge.
                      f.NormalToolStripMenuItem.PerformClick()
                      Try
                          f.butSearch.PerformClick()
                          Assert.Equal({"5|1500|V1.0102"}, Lista(f))
                          Assert.True(Elegir(f, Imagen(4096)))
                          f.butActualizar.PerformClick()
                          Assert.Empty(Mensajes)
                          Assert.Contains(textos.UpdateFinished, f.txtInfo.Text)
                      Finally
                          ' Fast is set back so that later tests start in the mode they expect.
                          f.FastToolStripMenuItem.PerformClick()
                      End Try
                      Dim snr As String = ""
                      ' The closing "S" command returns a device that has a node number to its
                      ' application, so the device answers SDOs again and gives its SNR.
                      Assert.True(bReadCANSDO(5, &H2100, 1, TP_UI32, snr))
                      Assert.Equal("1500", snr)
                  End Sub)
    End Sub

    <Fact>
    Public Sub UnCierreDuranteLaActualizacionSeRechazaYElCanalSigue()
        ' There is no Bus call here, so the channel uses whatever device list an earlier test left
        ' in the process environment.
        EnVentana(Sub(f)
                      f.TryConnectCANInterface()
                      Llamar(f, "DisableAllButtons")
                      Try
                          f.Close()
                          ' With the buttons disabled the close is expected to be refused: the
                          ' window stays open and the channel keeps running.
                          Assert.True(f.Visible)
                          Assert.Equal(CAN_Status.CANST_RUN, enCanActive)
                      Finally
                          ' Enabling the buttons again lets the window close afterwards.
                          Llamar(f, "EnableAllButtons")
                      End Try
                  End Sub)
    End Sub

    <Fact>
    Public Sub SinRespuestaDelNodoNoSeEntraEnElBootloader()
        Bus("1500@5")
        EnVentana(Sub(f)
                      f.butSearch.PerformClick()
                      ' No node 9 is on the bus, so no reply comes back.
                      Assert.False(DCELL_CANOPEN_EntrarEnBootloader(9))
                      Assert.True(DCELL_CANOPEN_EntrarEnBootloader(5))
                      Dim estado As String = ""
                      ' Once the device is in its bootloader it ignores SDO requests, so this read
                      ' is expected to fail.
                      Assert.False(bReadCANSDO(5, &H2A00, 1, TP_UI32, estado))
                  End Sub)
    End Sub
End Class
