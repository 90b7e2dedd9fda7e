<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ModemFixForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ModemFixForm))
        Me.ButtonChangeOwnerToAdmin = New System.Windows.Forms.Button()
        Me.ButtonGetOwner = New System.Windows.Forms.Button()
        Me.TextBoxFileName = New System.Windows.Forms.TextBox()
        Me.LabelFileName = New System.Windows.Forms.Label()
        Me.LabelOwnerDomain = New System.Windows.Forms.Label()
        Me.TextBoxOwnerDomain = New System.Windows.Forms.TextBox()
        Me.TextBoxOwnerAccount = New System.Windows.Forms.TextBox()
        Me.LabelOwnerAccount = New System.Windows.Forms.Label()
        Me.ButtonOwnerBack = New System.Windows.Forms.Button()
        Me.ButtonFullAccess = New System.Windows.Forms.Button()
        Me.ButtonNoFullAccess = New System.Windows.Forms.Button()
        Me.ButtonDisableModems = New System.Windows.Forms.Button()
        Me.ButtonEnableModems = New System.Windows.Forms.Button()
        Me.ButtonCopyModemSys = New System.Windows.Forms.Button()
        Me.TextBoxCatalogFolder = New System.Windows.Forms.TextBox()
        Me.TextBoxCatalogFile = New System.Windows.Forms.TextBox()
        Me.LabelCatalogFile = New System.Windows.Forms.Label()
        Me.LabelCatalogFolder = New System.Windows.Forms.Label()
        Me.ButtonGetCatalogName = New System.Windows.Forms.Button()
        Me.ButtonCopyCatalog = New System.Windows.Forms.Button()
        Me.ButtonDeleteCatalog = New System.Windows.Forms.Button()
        Me.ButtonGetPaths = New System.Windows.Forms.Button()
        Me.ButtonReplaceModemSys = New System.Windows.Forms.Button()
        Me.TextBoxDebug = New System.Windows.Forms.TextBox()
        Me.PanelTests = New System.Windows.Forms.Panel()
        Me.PanelTests.SuspendLayout()
        Me.SuspendLayout()
        '
        'ButtonChangeOwnerToAdmin
        '
        Me.ButtonChangeOwnerToAdmin.Location = New System.Drawing.Point(351, 53)
        Me.ButtonChangeOwnerToAdmin.Name = "ButtonChangeOwnerToAdmin"
        Me.ButtonChangeOwnerToAdmin.Size = New System.Drawing.Size(151, 24)
        Me.ButtonChangeOwnerToAdmin.TabIndex = 0
        Me.ButtonChangeOwnerToAdmin.Text = "Owner -> Admin"
        Me.ButtonChangeOwnerToAdmin.UseVisualStyleBackColor = True
        '
        'ButtonGetOwner
        '
        Me.ButtonGetOwner.Location = New System.Drawing.Point(525, 53)
        Me.ButtonGetOwner.Name = "ButtonGetOwner"
        Me.ButtonGetOwner.Size = New System.Drawing.Size(151, 24)
        Me.ButtonGetOwner.TabIndex = 1
        Me.ButtonGetOwner.Text = "Owner?"
        Me.ButtonGetOwner.UseVisualStyleBackColor = True
        '
        'TextBoxFileName
        '
        Me.TextBoxFileName.Enabled = False
        Me.TextBoxFileName.Location = New System.Drawing.Point(136, 11)
        Me.TextBoxFileName.Name = "TextBoxFileName"
        Me.TextBoxFileName.Size = New System.Drawing.Size(366, 23)
        Me.TextBoxFileName.TabIndex = 2
        '
        'LabelFileName
        '
        Me.LabelFileName.AutoSize = True
        Me.LabelFileName.Location = New System.Drawing.Point(56, 14)
        Me.LabelFileName.Name = "LabelFileName"
        Me.LabelFileName.Size = New System.Drawing.Size(63, 15)
        Me.LabelFileName.TabIndex = 3
        Me.LabelFileName.Text = "File Name:"
        '
        'LabelOwnerDomain
        '
        Me.LabelOwnerDomain.AutoSize = True
        Me.LabelOwnerDomain.Location = New System.Drawing.Point(29, 53)
        Me.LabelOwnerDomain.Name = "LabelOwnerDomain"
        Me.LabelOwnerDomain.Size = New System.Drawing.Size(90, 15)
        Me.LabelOwnerDomain.TabIndex = 4
        Me.LabelOwnerDomain.Text = "Owner Domain:"
        '
        'TextBoxOwnerDomain
        '
        Me.TextBoxOwnerDomain.Location = New System.Drawing.Point(136, 53)
        Me.TextBoxOwnerDomain.Name = "TextBoxOwnerDomain"
        Me.TextBoxOwnerDomain.Size = New System.Drawing.Size(199, 23)
        Me.TextBoxOwnerDomain.TabIndex = 5
        '
        'TextBoxOwnerAccount
        '
        Me.TextBoxOwnerAccount.Location = New System.Drawing.Point(136, 91)
        Me.TextBoxOwnerAccount.Name = "TextBoxOwnerAccount"
        Me.TextBoxOwnerAccount.Size = New System.Drawing.Size(199, 23)
        Me.TextBoxOwnerAccount.TabIndex = 7
        '
        'LabelOwnerAccount
        '
        Me.LabelOwnerAccount.AutoSize = True
        Me.LabelOwnerAccount.Location = New System.Drawing.Point(29, 91)
        Me.LabelOwnerAccount.Name = "LabelOwnerAccount"
        Me.LabelOwnerAccount.Size = New System.Drawing.Size(93, 15)
        Me.LabelOwnerAccount.TabIndex = 6
        Me.LabelOwnerAccount.Text = "Owner Account:"
        '
        'ButtonOwnerBack
        '
        Me.ButtonOwnerBack.Location = New System.Drawing.Point(351, 91)
        Me.ButtonOwnerBack.Name = "ButtonOwnerBack"
        Me.ButtonOwnerBack.Size = New System.Drawing.Size(152, 24)
        Me.ButtonOwnerBack.TabIndex = 8
        Me.ButtonOwnerBack.Text = "Owner -> Back"
        Me.ButtonOwnerBack.UseVisualStyleBackColor = True
        '
        'ButtonFullAccess
        '
        Me.ButtonFullAccess.Location = New System.Drawing.Point(32, 146)
        Me.ButtonFullAccess.Name = "ButtonFullAccess"
        Me.ButtonFullAccess.Size = New System.Drawing.Size(151, 24)
        Me.ButtonFullAccess.TabIndex = 9
        Me.ButtonFullAccess.Text = "Full Access"
        Me.ButtonFullAccess.UseVisualStyleBackColor = True
        '
        'ButtonNoFullAccess
        '
        Me.ButtonNoFullAccess.Location = New System.Drawing.Point(32, 176)
        Me.ButtonNoFullAccess.Name = "ButtonNoFullAccess"
        Me.ButtonNoFullAccess.Size = New System.Drawing.Size(151, 24)
        Me.ButtonNoFullAccess.TabIndex = 10
        Me.ButtonNoFullAccess.Text = "No Full Access"
        Me.ButtonNoFullAccess.UseVisualStyleBackColor = True
        '
        'ButtonDisableModems
        '
        Me.ButtonDisableModems.Location = New System.Drawing.Point(32, 230)
        Me.ButtonDisableModems.Name = "ButtonDisableModems"
        Me.ButtonDisableModems.Size = New System.Drawing.Size(151, 24)
        Me.ButtonDisableModems.TabIndex = 11
        Me.ButtonDisableModems.Text = "Disable Modems"
        Me.ButtonDisableModems.UseVisualStyleBackColor = True
        '
        'ButtonEnableModems
        '
        Me.ButtonEnableModems.Location = New System.Drawing.Point(32, 269)
        Me.ButtonEnableModems.Name = "ButtonEnableModems"
        Me.ButtonEnableModems.Size = New System.Drawing.Size(151, 24)
        Me.ButtonEnableModems.TabIndex = 12
        Me.ButtonEnableModems.Text = "Enable Modems"
        Me.ButtonEnableModems.UseVisualStyleBackColor = True
        '
        'ButtonCopyModemSys
        '
        Me.ButtonCopyModemSys.Location = New System.Drawing.Point(435, 255)
        Me.ButtonCopyModemSys.Name = "ButtonCopyModemSys"
        Me.ButtonCopyModemSys.Size = New System.Drawing.Size(151, 24)
        Me.ButtonCopyModemSys.TabIndex = 13
        Me.ButtonCopyModemSys.Text = "Copy modem.sys"
        Me.ButtonCopyModemSys.UseVisualStyleBackColor = True
        '
        'TextBoxCatalogFolder
        '
        Me.TextBoxCatalogFolder.Enabled = False
        Me.TextBoxCatalogFolder.Location = New System.Drawing.Point(136, 353)
        Me.TextBoxCatalogFolder.Name = "TextBoxCatalogFolder"
        Me.TextBoxCatalogFolder.Size = New System.Drawing.Size(450, 23)
        Me.TextBoxCatalogFolder.TabIndex = 14
        '
        'TextBoxCatalogFile
        '
        Me.TextBoxCatalogFile.Enabled = False
        Me.TextBoxCatalogFile.Location = New System.Drawing.Point(136, 324)
        Me.TextBoxCatalogFile.Name = "TextBoxCatalogFile"
        Me.TextBoxCatalogFile.Size = New System.Drawing.Size(450, 23)
        Me.TextBoxCatalogFile.TabIndex = 15
        '
        'LabelCatalogFile
        '
        Me.LabelCatalogFile.AutoSize = True
        Me.LabelCatalogFile.Location = New System.Drawing.Point(23, 324)
        Me.LabelCatalogFile.Name = "LabelCatalogFile"
        Me.LabelCatalogFile.Size = New System.Drawing.Size(107, 15)
        Me.LabelCatalogFile.TabIndex = 16
        Me.LabelCatalogFile.Text = "Catalog File Name:"
        '
        'LabelCatalogFolder
        '
        Me.LabelCatalogFolder.AutoSize = True
        Me.LabelCatalogFolder.Location = New System.Drawing.Point(35, 356)
        Me.LabelCatalogFolder.Name = "LabelCatalogFolder"
        Me.LabelCatalogFolder.Size = New System.Drawing.Size(87, 15)
        Me.LabelCatalogFolder.TabIndex = 17
        Me.LabelCatalogFolder.Text = "Catalog Folder:"
        '
        'ButtonGetCatalogName
        '
        Me.ButtonGetCatalogName.Location = New System.Drawing.Point(244, 285)
        Me.ButtonGetCatalogName.Name = "ButtonGetCatalogName"
        Me.ButtonGetCatalogName.Size = New System.Drawing.Size(151, 24)
        Me.ButtonGetCatalogName.TabIndex = 18
        Me.ButtonGetCatalogName.Text = "Get Catalog Name"
        Me.ButtonGetCatalogName.UseVisualStyleBackColor = True
        '
        'ButtonCopyCatalog
        '
        Me.ButtonCopyCatalog.Location = New System.Drawing.Point(435, 294)
        Me.ButtonCopyCatalog.Name = "ButtonCopyCatalog"
        Me.ButtonCopyCatalog.Size = New System.Drawing.Size(151, 24)
        Me.ButtonCopyCatalog.TabIndex = 19
        Me.ButtonCopyCatalog.Text = "Copy catalog"
        Me.ButtonCopyCatalog.UseVisualStyleBackColor = True
        '
        'ButtonDeleteCatalog
        '
        Me.ButtonDeleteCatalog.Location = New System.Drawing.Point(435, 394)
        Me.ButtonDeleteCatalog.Name = "ButtonDeleteCatalog"
        Me.ButtonDeleteCatalog.Size = New System.Drawing.Size(151, 24)
        Me.ButtonDeleteCatalog.TabIndex = 20
        Me.ButtonDeleteCatalog.Text = "Delete catalog"
        Me.ButtonDeleteCatalog.UseVisualStyleBackColor = True
        '
        'ButtonGetPaths
        '
        Me.ButtonGetPaths.Location = New System.Drawing.Point(525, 9)
        Me.ButtonGetPaths.Name = "ButtonGetPaths"
        Me.ButtonGetPaths.Size = New System.Drawing.Size(151, 24)
        Me.ButtonGetPaths.TabIndex = 21
        Me.ButtonGetPaths.Text = "Get Paths"
        Me.ButtonGetPaths.UseVisualStyleBackColor = True
        '
        'ButtonReplaceModemSys
        '
        Me.ButtonReplaceModemSys.Location = New System.Drawing.Point(38, 428)
        Me.ButtonReplaceModemSys.Name = "ButtonReplaceModemSys"
        Me.ButtonReplaceModemSys.Size = New System.Drawing.Size(151, 24)
        Me.ButtonReplaceModemSys.TabIndex = 22
        Me.ButtonReplaceModemSys.Text = "Replace modem.sys"
        Me.ButtonReplaceModemSys.UseVisualStyleBackColor = True
        '
        'TextBoxDebug
        '
        Me.TextBoxDebug.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TextBoxDebug.Location = New System.Drawing.Point(0, 0)
        Me.TextBoxDebug.Multiline = True
        Me.TextBoxDebug.Name = "TextBoxDebug"
        Me.TextBoxDebug.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.TextBoxDebug.Size = New System.Drawing.Size(787, 551)
        Me.TextBoxDebug.TabIndex = 23
        '
        'PanelTests
        '
        Me.PanelTests.Controls.Add(Me.LabelFileName)
        Me.PanelTests.Controls.Add(Me.ButtonChangeOwnerToAdmin)
        Me.PanelTests.Controls.Add(Me.ButtonReplaceModemSys)
        Me.PanelTests.Controls.Add(Me.ButtonGetOwner)
        Me.PanelTests.Controls.Add(Me.ButtonGetPaths)
        Me.PanelTests.Controls.Add(Me.TextBoxFileName)
        Me.PanelTests.Controls.Add(Me.ButtonDeleteCatalog)
        Me.PanelTests.Controls.Add(Me.LabelOwnerDomain)
        Me.PanelTests.Controls.Add(Me.ButtonCopyCatalog)
        Me.PanelTests.Controls.Add(Me.TextBoxOwnerDomain)
        Me.PanelTests.Controls.Add(Me.ButtonGetCatalogName)
        Me.PanelTests.Controls.Add(Me.LabelOwnerAccount)
        Me.PanelTests.Controls.Add(Me.LabelCatalogFolder)
        Me.PanelTests.Controls.Add(Me.TextBoxOwnerAccount)
        Me.PanelTests.Controls.Add(Me.LabelCatalogFile)
        Me.PanelTests.Controls.Add(Me.ButtonOwnerBack)
        Me.PanelTests.Controls.Add(Me.TextBoxCatalogFile)
        Me.PanelTests.Controls.Add(Me.ButtonFullAccess)
        Me.PanelTests.Controls.Add(Me.TextBoxCatalogFolder)
        Me.PanelTests.Controls.Add(Me.ButtonNoFullAccess)
        Me.PanelTests.Controls.Add(Me.ButtonCopyModemSys)
        Me.PanelTests.Controls.Add(Me.ButtonDisableModems)
        Me.PanelTests.Controls.Add(Me.ButtonEnableModems)
        Me.PanelTests.Location = New System.Drawing.Point(12, 12)
        Me.PanelTests.Name = "PanelTests"
        Me.PanelTests.Size = New System.Drawing.Size(608, 459)
        Me.PanelTests.TabIndex = 24
        Me.PanelTests.Visible = False
        '
        'ModemFixForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(787, 551)
        Me.Controls.Add(Me.PanelTests)
        Me.Controls.Add(Me.TextBoxDebug)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(204, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "ModemFixForm"
        Me.Text = "Fixing Unimodem Audio Device problem on Windows 10"
        Me.PanelTests.ResumeLayout(False)
        Me.PanelTests.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents ButtonChangeOwnerToAdmin As Button
    Friend WithEvents ButtonGetOwner As Button
    Friend WithEvents TextBoxFileName As TextBox
    Friend WithEvents LabelFileName As Label
    Friend WithEvents LabelOwnerDomain As Label
    Friend WithEvents TextBoxOwnerDomain As TextBox
    Friend WithEvents TextBoxOwnerAccount As TextBox
    Friend WithEvents LabelOwnerAccount As Label
    Friend WithEvents ButtonOwnerBack As Button
    Friend WithEvents ButtonFullAccess As Button
    Friend WithEvents ButtonNoFullAccess As Button
    Friend WithEvents ButtonDisableModems As Button
    Friend WithEvents ButtonEnableModems As Button
    Friend WithEvents ButtonCopyModemSys As Button
    Friend WithEvents TextBoxCatalogFolder As TextBox
    Friend WithEvents TextBoxCatalogFile As TextBox
    Friend WithEvents LabelCatalogFile As Label
    Friend WithEvents LabelCatalogFolder As Label
    Friend WithEvents ButtonGetCatalogName As Button
    Friend WithEvents ButtonCopyCatalog As Button
    Friend WithEvents ButtonDeleteCatalog As Button
    Friend WithEvents ButtonGetPaths As Button
    Friend WithEvents ButtonReplaceModemSys As Button
    Friend WithEvents TextBoxDebug As TextBox
    Friend WithEvents PanelTests As Panel
End Class
