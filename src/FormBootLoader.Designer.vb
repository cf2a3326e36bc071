<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormBootLoader
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormBootLoader))
        Me.butExaminar = New System.Windows.Forms.Button()
        Me.txtArchivo = New System.Windows.Forms.TextBox()
        Me.txtInfo = New System.Windows.Forms.TextBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.lLegalVersion = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.lTamaño = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lVersion = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lLabVersion = New System.Windows.Forms.Label()
        Me.OpenFile = New System.Windows.Forms.OpenFileDialog()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.IdiomaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Idioma_es = New System.Windows.Forms.ToolStripMenuItem()
        Me.Idioma_en = New System.Windows.Forms.ToolStripMenuItem()
        Me.Idioma_cn = New System.Windows.Forms.ToolStripMenuItem()
        Me.SistemaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SERIALToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CANToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PuertoSerieToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AyudaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AcercaDeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ModeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.NormalToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FastToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PuertoSerie = New System.IO.Ports.SerialPort(Me.components)
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmdTestRead = New System.Windows.Forms.Button()
        Me.butExit = New System.Windows.Forms.Button()
        Me.butActualizar = New System.Windows.Forms.Button()
        Me.StatusBar1 = New System.Windows.Forms.StatusStrip()
        Me.SystemConection = New System.Windows.Forms.ToolStripStatusLabel()
        Me.EstatusConexio = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tmrTimeOut = New System.Windows.Forms.Timer(Me.components)
        Me.lstDCELLsList = New System.Windows.Forms.ListView()
        Me.clhID = New System.Windows.Forms.ColumnHeader()
        Me.clhSNR = New System.Windows.Forms.ColumnHeader()
        Me.clhSW_Ver = New System.Windows.Forms.ColumnHeader()
        Me.butSearch = New System.Windows.Forms.Button()
        Me.lblSearchStatus = New System.Windows.Forms.Label()
        Me.lblDCfounds = New System.Windows.Forms.Label()
        Me.tmrSearch = New System.Windows.Forms.Timer(Me.components)
        Me.GroupBox1.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.StatusBar1.SuspendLayout()
        Me.SuspendLayout()
        '
        'butExaminar
        '
        resources.ApplyResources(Me.butExaminar, "butExaminar")
        Me.butExaminar.Name = "butExaminar"
        Me.butExaminar.UseVisualStyleBackColor = True
        '
        'txtArchivo
        '
        Me.txtArchivo.BackColor = System.Drawing.Color.White
        resources.ApplyResources(Me.txtArchivo, "txtArchivo")
        Me.txtArchivo.Name = "txtArchivo"
        Me.txtArchivo.ReadOnly = True
        '
        'txtInfo
        '
        Me.txtInfo.BackColor = System.Drawing.Color.WhiteSmoke
        resources.ApplyResources(Me.txtInfo, "txtInfo")
        Me.txtInfo.Name = "txtInfo"
        Me.txtInfo.ReadOnly = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.lLegalVersion)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.lTamaño)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.lVersion)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.lLabVersion)
        resources.ApplyResources(Me.GroupBox1, "GroupBox1")
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.TabStop = False
        '
        'lLegalVersion
        '
        resources.ApplyResources(Me.lLegalVersion, "lLegalVersion")
        Me.lLegalVersion.Name = "lLegalVersion"
        '
        'Label4
        '
        resources.ApplyResources(Me.Label4, "Label4")
        Me.Label4.Name = "Label4"
        '
        'lTamaño
        '
        resources.ApplyResources(Me.lTamaño, "lTamaño")
        Me.lTamaño.Name = "lTamaño"
        '
        'Label3
        '
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.Name = "Label3"
        '
        'lVersion
        '
        resources.ApplyResources(Me.lVersion, "lVersion")
        Me.lVersion.Name = "lVersion"
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        'lLabVersion
        '
        resources.ApplyResources(Me.lLabVersion, "lLabVersion")
        Me.lLabVersion.BackColor = System.Drawing.Color.Red
        Me.lLabVersion.ForeColor = System.Drawing.Color.Yellow
        Me.lLabVersion.Name = "lLabVersion"
        '
        'OpenFile
        '
        Me.OpenFile.FileName = "OpenFileDialog1"
        '
        'MenuStrip1
        '
        Me.MenuStrip1.BackColor = System.Drawing.Color.Lavender
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.IdiomaToolStripMenuItem, Me.SistemaToolStripMenuItem, Me.PuertoSerieToolStripMenuItem, Me.AyudaToolStripMenuItem, Me.AcercaDeToolStripMenuItem, Me.ModeToolStripMenuItem})
        resources.ApplyResources(Me.MenuStrip1, "MenuStrip1")
        Me.MenuStrip1.Name = "MenuStrip1"
        '
        'IdiomaToolStripMenuItem
        '
        Me.IdiomaToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Idioma_es, Me.Idioma_en, Me.Idioma_cn})
        Me.IdiomaToolStripMenuItem.Name = "IdiomaToolStripMenuItem"
        resources.ApplyResources(Me.IdiomaToolStripMenuItem, "IdiomaToolStripMenuItem")
        '
        'Idioma_es
        '
        Me.Idioma_es.Name = "Idioma_es"
        resources.ApplyResources(Me.Idioma_es, "Idioma_es")
        '
        'Idioma_en
        '
        Me.Idioma_en.Name = "Idioma_en"
        resources.ApplyResources(Me.Idioma_en, "Idioma_en")
        '
        'Idioma_cn
        '
        Me.Idioma_cn.Name = "Idioma_cn"
        resources.ApplyResources(Me.Idioma_cn, "Idioma_cn")
        '
        'SistemaToolStripMenuItem
        '
        Me.SistemaToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SERIALToolStripMenuItem, Me.CANToolStripMenuItem})
        Me.SistemaToolStripMenuItem.Name = "SistemaToolStripMenuItem"
        resources.ApplyResources(Me.SistemaToolStripMenuItem, "SistemaToolStripMenuItem")
        '
        'SERIALToolStripMenuItem
        '
        Me.SERIALToolStripMenuItem.Name = "SERIALToolStripMenuItem"
        resources.ApplyResources(Me.SERIALToolStripMenuItem, "SERIALToolStripMenuItem")
        '
        'CANToolStripMenuItem
        '
        Me.CANToolStripMenuItem.Name = "CANToolStripMenuItem"
        resources.ApplyResources(Me.CANToolStripMenuItem, "CANToolStripMenuItem")
        '
        'PuertoSerieToolStripMenuItem
        '
        Me.PuertoSerieToolStripMenuItem.Name = "PuertoSerieToolStripMenuItem"
        resources.ApplyResources(Me.PuertoSerieToolStripMenuItem, "PuertoSerieToolStripMenuItem")
        '
        'AyudaToolStripMenuItem
        '
        Me.AyudaToolStripMenuItem.Name = "AyudaToolStripMenuItem"
        resources.ApplyResources(Me.AyudaToolStripMenuItem, "AyudaToolStripMenuItem")
        '
        'AcercaDeToolStripMenuItem
        '
        Me.AcercaDeToolStripMenuItem.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.AcercaDeToolStripMenuItem.Name = "AcercaDeToolStripMenuItem"
        resources.ApplyResources(Me.AcercaDeToolStripMenuItem, "AcercaDeToolStripMenuItem")
        '
        'ModeToolStripMenuItem
        '
        Me.ModeToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.NormalToolStripMenuItem, Me.FastToolStripMenuItem})
        Me.ModeToolStripMenuItem.Name = "ModeToolStripMenuItem"
        resources.ApplyResources(Me.ModeToolStripMenuItem, "ModeToolStripMenuItem")
        '
        'NormalToolStripMenuItem
        '
        Me.NormalToolStripMenuItem.Name = "NormalToolStripMenuItem"
        resources.ApplyResources(Me.NormalToolStripMenuItem, "NormalToolStripMenuItem")
        '
        'FastToolStripMenuItem
        '
        Me.FastToolStripMenuItem.Name = "FastToolStripMenuItem"
        resources.ApplyResources(Me.FastToolStripMenuItem, "FastToolStripMenuItem")
        '
        'PuertoSerie
        '
        '
        'Label2
        '
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.Name = "Label2"
        '
        'cmdTestRead
        '
        resources.ApplyResources(Me.cmdTestRead, "cmdTestRead")
        Me.cmdTestRead.Name = "cmdTestRead"
        Me.cmdTestRead.UseVisualStyleBackColor = True
        '
        'butExit
        '
        resources.ApplyResources(Me.butExit, "butExit")
        Me.butExit.Image = My.Resources.Resources.Exit24
        Me.butExit.Name = "butExit"
        Me.butExit.UseVisualStyleBackColor = True
        '
        'butActualizar
        '
        resources.ApplyResources(Me.butActualizar, "butActualizar")
        Me.butActualizar.Image = My.Resources.Resources.update48
        Me.butActualizar.Name = "butActualizar"
        Me.butActualizar.UseVisualStyleBackColor = True
        '
        'StatusBar1
        '
        Me.StatusBar1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SystemConection, Me.EstatusConexio})
        resources.ApplyResources(Me.StatusBar1, "StatusBar1")
        Me.StatusBar1.Name = "StatusBar1"
        '
        'SystemConection
        '
        resources.ApplyResources(Me.SystemConection, "SystemConection")
        Me.SystemConection.Name = "SystemConection"
        '
        'EstatusConexio
        '
        resources.ApplyResources(Me.EstatusConexio, "EstatusConexio")
        Me.EstatusConexio.Name = "EstatusConexio"
        '
        'tmrTimeOut
        '
        '
        'lstDCELLsList
        '
        Me.lstDCELLsList.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.clhID, Me.clhSNR, Me.clhSW_Ver})
        Me.lstDCELLsList.FullRowSelect = True
        resources.ApplyResources(Me.lstDCELLsList, "lstDCELLsList")
        Me.lstDCELLsList.MultiSelect = False
        Me.lstDCELLsList.Name = "lstDCELLsList"
        Me.lstDCELLsList.UseCompatibleStateImageBehavior = False
        Me.lstDCELLsList.View = System.Windows.Forms.View.Details
        '
        'clhID
        '
        resources.ApplyResources(Me.clhID, "clhID")
        '
        'clhSNR
        '
        resources.ApplyResources(Me.clhSNR, "clhSNR")
        '
        'clhSW_Ver
        '
        resources.ApplyResources(Me.clhSW_Ver, "clhSW_Ver")
        '
        'butSearch
        '
        resources.ApplyResources(Me.butSearch, "butSearch")
        Me.butSearch.Name = "butSearch"
        Me.butSearch.UseVisualStyleBackColor = True
        '
        'lblSearchStatus
        '
        Me.lblSearchStatus.BackColor = System.Drawing.Color.AliceBlue
        Me.lblSearchStatus.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblSearchStatus.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        resources.ApplyResources(Me.lblSearchStatus, "lblSearchStatus")
        Me.lblSearchStatus.Name = "lblSearchStatus"
        '
        'lblDCfounds
        '
        resources.ApplyResources(Me.lblDCfounds, "lblDCfounds")
        Me.lblDCfounds.Name = "lblDCfounds"
        '
        'tmrSearch
        '
        '
        'FormBootLoader
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.CadetBlue
        Me.ControlBox = False
        Me.Controls.Add(Me.lblDCfounds)
        Me.Controls.Add(Me.lblSearchStatus)
        Me.Controls.Add(Me.butSearch)
        Me.Controls.Add(Me.lstDCELLsList)
        Me.Controls.Add(Me.StatusBar1)
        Me.Controls.Add(Me.cmdTestRead)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.butExit)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.butActualizar)
        Me.Controls.Add(Me.txtInfo)
        Me.Controls.Add(Me.txtArchivo)
        Me.Controls.Add(Me.butExaminar)
        Me.Controls.Add(Me.MenuStrip1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MaximizeBox = False
        Me.Name = "FormBootLoader"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.StatusBar1.ResumeLayout(False)
        Me.StatusBar1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents butExaminar As System.Windows.Forms.Button
    Friend WithEvents txtArchivo As System.Windows.Forms.TextBox
    Friend WithEvents txtInfo As System.Windows.Forms.TextBox
    Friend WithEvents butActualizar As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents OpenFile As System.Windows.Forms.OpenFileDialog
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents PuertoSerieToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lLabVersion As System.Windows.Forms.Label
    Friend WithEvents lTamaño As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lVersion As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lLegalVersion As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents PuertoSerie As System.IO.Ports.SerialPort
    Friend WithEvents butExit As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents AyudaToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmdTestRead As System.Windows.Forms.Button
    Friend WithEvents IdiomaToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Idioma_es As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Idioma_en As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AcercaDeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Idioma_cn As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SistemaToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SERIALToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CANToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents StatusBar1 As System.Windows.Forms.StatusStrip
    Friend WithEvents SystemConection As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents EstatusConexio As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tmrTimeOut As System.Windows.Forms.Timer
    Friend WithEvents ModeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NormalToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents FastToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents lstDCELLsList As System.Windows.Forms.ListView
    Private WithEvents clhID As System.Windows.Forms.ColumnHeader
    Private WithEvents clhSNR As System.Windows.Forms.ColumnHeader
    Friend WithEvents clhSW_Ver As System.Windows.Forms.ColumnHeader
    Friend WithEvents butSearch As System.Windows.Forms.Button
    Friend WithEvents lblSearchStatus As System.Windows.Forms.Label
    Friend WithEvents lblDCfounds As System.Windows.Forms.Label
    Friend WithEvents tmrSearch As System.Windows.Forms.Timer

End Class
