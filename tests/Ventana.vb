Imports System.Collections.Concurrent
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading

''' <summary>
''' Runs a test on the program's window, its default instance, on one thread of its own as the
''' program runs it. The message boxes that the window opens are closed and their texts kept.
''' </summary>
Module Ventana
    Private ReadOnly Trabajos As New BlockingCollection(Of Action)
    Private HiloVentana As Thread
    Private Cerrador As Windows.Forms.Timer
    Friend ReadOnly Mensajes As New List(Of String)

    Friend Sub EnVentana(ByVal cuerpo As Action(Of FormBootLoader))
        SyncLock Trabajos
            If HiloVentana Is Nothing Then
                HiloVentana = New Thread(Sub()
                                             For Each trabajo As Action In Trabajos.GetConsumingEnumerable()
                                                 trabajo()
                                             Next
                                         End Sub) With {.IsBackground = True}
                HiloVentana.SetApartmentState(ApartmentState.STA)
                HiloVentana.Start()
            End If
        End SyncLock
        Dim fallo As ExceptionDispatchInfo = Nothing
        Dim hecho As New ManualResetEventSlim()
        Trabajos.Add(Sub()
                         Try
                             Dim f As FormBootLoader = Global.BootloaderDC_190iD.My.MyProject.Forms.FormBootLoader
                             If Not f.Visible Then f.Show()
                             If Cerrador Is Nothing Then
                                 Cerrador = New Windows.Forms.Timer With {.Interval = 100}
                                 AddHandler Cerrador.Tick, AddressOf CerrarMensajes
                                 Cerrador.Start()
                             End If
                             Mensajes.Clear()
                             cuerpo(f)
                         Catch ex As Exception
                             fallo = ExceptionDispatchInfo.Capture(If(TypeOf ex Is TargetInvocationException, ex.InnerException, ex))
                         Finally
                             hecho.Set()
                         End Try
                     End Sub)
        hecho.Wait()
        If fallo IsNot Nothing Then fallo.Throw()
    End Sub

    Private Sub CerrarMensajes(ByVal sender As Object, ByVal e As EventArgs)
        For Each abierto As Form In Application.OpenForms
            If abierto.GetType().Name = "MessageBoxForm" Then
                Mensajes.Add(CStr(abierto.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(abierto)))
                abierto.Close()
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Calls a private method of the window, as its event handlers do.
    ''' </summary>
    Friend Function Llamar(ByVal f As FormBootLoader, ByVal nombre As String, ByVal ParamArray argumentos() As Object) As Object
        Return GetType(FormBootLoader).GetMethod(nombre, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).Invoke(f, argumentos)
    End Function

    ''' <summary>
    ''' Writes a program image of the given length: version at 192, software mark at 200, legal
    ''' version at 212, load address at 224 and boot mark at 228, the rest a pattern.
    ''' </summary>
    Friend Function Imagen(ByVal longitud As Integer, Optional ByVal marca As String = "CN00", Optional ByVal carga As Integer = &H8006000, Optional ByVal semilla As Integer = 7) As String
        Dim datos(longitud - 1) As Byte
        For k As Integer = 0 To longitud - 1
            datos(k) = CByte((k * semilla) Mod 251)
        Next
        Text.Encoding.ASCII.GetBytes("01.02.05").CopyTo(datos, 192)
        Text.Encoding.ASCII.GetBytes(marca).CopyTo(datos, 200)
        Text.Encoding.ASCII.GetBytes("01.02.00").CopyTo(datos, 212)
        BitConverter.GetBytes(carga).CopyTo(datos, 224)
        datos(228) = 1
        datos(229) = 0
        Dim ruta As String = Path.Combine(Path.GetTempPath(), "imagen190iD_" & Guid.NewGuid().ToString("N") & ".dat")
        File.WriteAllBytes(ruta, datos)
        Return ruta
    End Function

    ''' <summary>
    ''' Chooses a file as butExaminar_Click does once the dialog is closed.
    ''' </summary>
    Friend Function Elegir(ByVal f As FormBootLoader, ByVal ruta As String) As Boolean
        f.OpenFile.FileName = ruta
        f.txtArchivo.Text = ruta
        Dim aceptado As Boolean = CBool(Llamar(f, "InfoArchivo"))
        f.butActualizar.Enabled = aceptado
        If Not aceptado Then f.txtArchivo.Text = ""
        Return aceptado
    End Function
End Module
