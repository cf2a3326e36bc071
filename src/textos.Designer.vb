Namespace My.Resources

    ''' <summary>
    ''' The texts of textos.resx, read in the current UI culture.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module textos

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("BootloaderDC_190iD.textos", GetType(textos).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ArchivoBinario() As String
            Get
                Return ResourceManager.GetString("ArchivoBinario", Culture)
            End Get
        End Property

        Friend ReadOnly Property AtenciónError() As String
            Get
                Return ResourceManager.GetString("AtenciónError", Culture)
            End Get
        End Property

        Friend ReadOnly Property CompatibleBootloader() As String
            Get
                Return ResourceManager.GetString("CompatibleBootloader", Culture)
            End Get
        End Property

        Friend ReadOnly Property CompatibleIndicator() As String
            Get
                Return ResourceManager.GetString("CompatibleIndicator", Culture)
            End Get
        End Property

        Friend ReadOnly Property ConError() As String
            Get
                Return ResourceManager.GetString("ConError", Culture)
            End Get
        End Property

        Friend ReadOnly Property ConOk() As String
            Get
                Return ResourceManager.GetString("ConOk", Culture)
            End Get
        End Property

        Friend ReadOnly Property EraseOK() As String
            Get
                Return ResourceManager.GetString("EraseOK", Culture)
            End Get
        End Property

        Friend ReadOnly Property Erasingflash() As String
            Get
                Return ResourceManager.GetString("Erasingflash", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrCANnoActivo() As String
            Get
                Return ResourceManager.GetString("ErrCANnoActivo", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrGen() As String
            Get
                Return ResourceManager.GetString("ErrGen", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrMasDeUnaCelula() As String
            Get
                Return ResourceManager.GetString("ErrMasDeUnaCelula", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrorCode() As String
            Get
                Return ResourceManager.GetString("ErrorCode", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrorEraseFlash() As String
            Get
                Return ResourceManager.GetString("ErrorEraseFlash", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrorExitWriteMode() As String
            Get
                Return ResourceManager.GetString("ErrorExitWriteMode", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrorWriteFlash() As String
            Get
                Return ResourceManager.GetString("ErrorWriteFlash", Culture)
            End Get
        End Property

        Friend ReadOnly Property EscribiendoFlash() As String
            Get
                Return ResourceManager.GetString("EscribiendoFlash", Culture)
            End Get
        End Property

        Friend ReadOnly Property IndSVersion() As String
            Get
                Return ResourceManager.GetString("IndSVersion", Culture)
            End Get
        End Property

        Friend ReadOnly Property LoadError() As String
            Get
                Return ResourceManager.GetString("LoadError", Culture)
            End Get
        End Property

        Friend ReadOnly Property ProgramTooLarge() As String
            Get
                Return ResourceManager.GetString("ProgramTooLarge", Culture)
            End Get
        End Property

        Friend ReadOnly Property Reintentos() As String
            Get
                Return ResourceManager.GetString("Reintentos", Culture)
            End Get
        End Property

        Friend ReadOnly Property ResetError() As String
            Get
                Return ResourceManager.GetString("ResetError", Culture)
            End Get
        End Property

        Friend ReadOnly Property Reseting() As String
            Get
                Return ResourceManager.GetString("Reseting", Culture)
            End Get
        End Property

        Friend ReadOnly Property Seconds() As String
            Get
                Return ResourceManager.GetString("Seconds", Culture)
            End Get
        End Property

        Friend ReadOnly Property SeleccionaArchivoValido() As String
            Get
                Return ResourceManager.GetString("SeleccionaArchivoValido", Culture)
            End Get
        End Property

        Friend ReadOnly Property TituloProgBootloader() As String
            Get
                Return ResourceManager.GetString("TituloProgBootloader", Culture)
            End Get
        End Property

        Friend ReadOnly Property TotalTime() As String
            Get
                Return ResourceManager.GetString("TotalTime", Culture)
            End Get
        End Property

        Friend ReadOnly Property UpdateFinished() As String
            Get
                Return ResourceManager.GetString("UpdateFinished", Culture)
            End Get
        End Property

        Friend ReadOnly Property UpdateOK() As String
            Get
                Return ResourceManager.GetString("UpdateOK", Culture)
            End Get
        End Property

        Friend ReadOnly Property VerifError() As String
            Get
                Return ResourceManager.GetString("VerifError", Culture)
            End Get
        End Property

        Friend ReadOnly Property Version() As String
            Get
                Return ResourceManager.GetString("Version", Culture)
            End Get
        End Property

        Friend ReadOnly Property WriteFail() As String
            Get
                Return ResourceManager.GetString("WriteFail", Culture)
            End Get
        End Property

        Friend ReadOnly Property _Fail() As String
            Get
                Return ResourceManager.GetString("_Fail", Culture)
            End Get
        End Property

    End Module

End Namespace
