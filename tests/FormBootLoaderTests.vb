Imports textos = BootloaderDC_190iD.My.Resources.textos

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' All tests drive the same default window on one thread, so each test puts back any language or
''' setting it changes.
''' </summary>
Public Class FormBootLoaderTests
    <Fact>
    Public Sub LaVentanaArrancaEnCAN()
        EnVentana(Sub(f)
                      Assert.Contains(textos.TituloProgBootloader & " 190iD", f.Text)
                      Assert.EndsWith(GetType(FormBootLoader).Assembly.GetName().Version.ToString(), f.Text)
                      Assert.Equal("CAN", f.SystemConection.Text)
                      Assert.Equal("OK", f.EstatusConexio.Text)
                      ' The version label stays hidden until a device reports its version.
                      Assert.False(f.lLabVersion.Visible)
                  End Sub)
    End Sub

    <Fact>
    Public Sub ElIdiomaCambiaLosTextosDeLaVentanaYDeLosMensajes()
        EnVentana(Sub(f)
                      Try
                          ' SeleccionaNuevoIdioma is private, so it is reached by reflection, the
                          ' way the menu handlers reach it.
                          Llamar(f, "SeleccionaNuevoIdioma", "es-ES")
                          Assert.Equal("Examinar...", f.butExaminar.Text)
                          Assert.Equal("Ayuda", f.AyudaToolStripMenuItem.Text)
                          ' The shared resource class switches culture along with the window, so
                          ' later message texts change too.
                          Assert.Equal("Error de conexión", textos.ConError)
                          Assert.StartsWith("Actualización de firmware 190iD  -  Versión", f.Text)
                          Llamar(f, "SeleccionaNuevoIdioma", "zh-Hans")
                          Assert.Equal("浏览...", f.butExaminar.Text)
                          Assert.Equal("连接错误", textos.ConError)
                      Finally
                          ' English is restored even when an assertion fails, because the tests
                          ' that follow expect English texts.
                          Llamar(f, "SeleccionaNuevoIdioma", "en")
                      End Try
                      Assert.Equal("Browse...", f.butExaminar.Text)
                      Assert.Equal("Connection error", textos.ConError)
                  End Sub)
    End Sub

    <Fact>
    Public Sub DeSerieACANVuelveElMenuModo()
        EnVentana(Sub(f)
                      f.SERIALToolStripMenuItem.PerformClick()
                      ' Serial mode hides the Mode menu, and choosing CAN must bring it back.
                      Assert.False(f.ModeToolStripMenuItem.Available)
                      f.CANToolStripMenuItem.PerformClick()
                      Assert.Equal("CAN", f.SystemConection.Text)
                      Assert.True(f.ModeToolStripMenuItem.Available)
                  End Sub)
    End Sub

    <Fact>
    Public Sub ElegirUnPuertoSerieGuardaSuNumero()
        EnVentana(Sub(f)
                      Dim puertos As ToolStripItemCollection = f.PuertoSerieToolStripMenuItem.DropDownItems
                      ' The port menu lists COM1 to COM16, so index 15 is COM16.
                      Assert.Equal(16, puertos.Count)
                      Assert.Equal("COM16", puertos(15).Text)
                      Dim anterior As String = Global.BootloaderDC_190iD.My.Settings.PuertoBL
                      Try
                          ' Index 2 is COM3, and the setting stores the number as "3", not the
                          ' index.
                          puertos(2).PerformClick()
                          Assert.Equal("3", Global.BootloaderDC_190iD.My.Settings.PuertoBL)
                          For k As Integer = 0 To 15
                              Assert.Equal(k = 2, CType(puertos(k), ToolStripMenuItem).Checked)
                          Next
                      Finally
                          ' The saved port is a persistent user setting, so the previous value is
                          ' put back.
                          Global.BootloaderDC_190iD.My.Settings.PuertoBL = anterior
                      End Try
                  End Sub)
    End Sub

    <Fact>
    Public Sub UnaImagenValidaMuestraSuTamañoYVersiones()
        ' The image carries load address &H8006000 and boot mark 1, which is the layout the window
        ' accepts.
        Dim ruta As String = Imagen(4096)
        EnVentana(Sub(f)
                      Assert.True(Elegir(f, ruta))
                      Assert.Equal("4096 bytes", f.lTamaño.Text)
                      Assert.Equal("01.02.05", f.lVersion.Text)
                      Assert.Equal("01.02.00", f.lLegalVersion.Text)
                      ' The accepted load address is read from offset 224 of the image.
                      Assert.Equal(&H8006000, DireccionCargaPrograma)
                      Assert.Empty(Mensajes)
                  End Sub)
    End Sub

    <Fact>
    Public Sub LasImagenesMalasSeRechazan()
        EnVentana(Sub(f)
                      ' The mark "XX00" at offset 200 fails the compatibility check, and the
                      ' window shows that message in a box, which Ventana closes and records.
                      Assert.False(Elegir(f, Imagen(4096, "XX00")))
                      Assert.Equal(textos.CompatibleIndicator, Mensajes.Last())
                      Assert.Equal("---", f.lTamaño.Text)
                      Dim ruta As String = Imagen(4096)
                      Dim datos() As Byte = File.ReadAllBytes(ruta)
                      ' Changing the boot mark at offset 228 from 1 to 2 triggers the
                      ' bootloader-compatibility message instead.
                      datos(228) = 2
                      File.WriteAllBytes(ruta, datos)
                      Assert.False(Elegir(f, ruta))
                      Assert.Equal(textos.CompatibleBootloader, Mensajes.Last())
                      Mensajes.Clear()
                      ' A load address of &H8004000 is rejected without any message box, so the
                      ' list is cleared first to prove that.
                      Assert.False(Elegir(f, Imagen(4096, carga:=&H8004000)))
                      Assert.Empty(Mensajes)
                      Assert.Equal("---", f.lTamaño.Text)
                      ' On rejection, Elegir empties the path, and the update button stays
                      ' disabled.
                      Assert.Equal("", f.txtArchivo.Text)
                      Assert.False(f.butActualizar.Enabled)
                  End Sub)
    End Sub
End Class
