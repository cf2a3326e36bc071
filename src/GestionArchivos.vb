''' <summary>
''' The file handling of the window: FormBootLoader_Load creates it with the path it works in.
''' </summary>
Public Class GestionArchivos
    Private ReadOnly Ruta As String

    Public Sub New(ByVal ruta As String)
        Me.Ruta = ruta
    End Sub
End Class
