<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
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

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.progressBarExtract = New System.Windows.Forms.ProgressBar()
        Me.cmbGroupSelector = New System.Windows.Forms.ComboBox()
        Me.btnExtract = New System.Windows.Forms.Button()
        Me.btnOutputFolder = New System.Windows.Forms.Button()
        Me.btnOpenFile = New System.Windows.Forms.Button()
        Me.lblGroup = New System.Windows.Forms.Label()
        Me.lblOutput = New System.Windows.Forms.Label()
        Me.lblInput = New System.Windows.Forms.Label()
        Me.bgWorkerExtract = New System.ComponentModel.BackgroundWorker()
        Me.autor = New System.Windows.Forms.Label()
        Me.pict_About = New System.Windows.Forms.PictureBox()
        Me.btnScanVoices = New System.Windows.Forms.Button()
        Me.cmbVoiceSelector = New System.Windows.Forms.ComboBox()
        Me.btnProcessVoice = New System.Windows.Forms.Button()
        Me.lblVoiceInfo = New System.Windows.Forms.Label()
        Me.cmbOutputFormat = New System.Windows.Forms.ComboBox()
        Me.lblData = New System.Windows.Forms.Label()
        Me.btnCancelProcessVoice = New System.Windows.Forms.Button()
        Me.lvFastScanResults = New System.Windows.Forms.ListView()
        CType(Me.pict_About, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'progressBarExtract
        '
        Me.progressBarExtract.Location = New System.Drawing.Point(28, 358)
        Me.progressBarExtract.Name = "progressBarExtract"
        Me.progressBarExtract.Size = New System.Drawing.Size(944, 23)
        Me.progressBarExtract.TabIndex = 17
        '
        'cmbGroupSelector
        '
        Me.cmbGroupSelector.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbGroupSelector.FormattingEnabled = True
        Me.cmbGroupSelector.Location = New System.Drawing.Point(164, 44)
        Me.cmbGroupSelector.Name = "cmbGroupSelector"
        Me.cmbGroupSelector.Size = New System.Drawing.Size(140, 21)
        Me.cmbGroupSelector.TabIndex = 15
        '
        'btnExtract
        '
        Me.btnExtract.Location = New System.Drawing.Point(310, 12)
        Me.btnExtract.Name = "btnExtract"
        Me.btnExtract.Size = New System.Drawing.Size(140, 23)
        Me.btnExtract.TabIndex = 14
        Me.btnExtract.Text = "Extract Files"
        Me.btnExtract.UseVisualStyleBackColor = True
        '
        'btnOutputFolder
        '
        Me.btnOutputFolder.Location = New System.Drawing.Point(164, 12)
        Me.btnOutputFolder.Name = "btnOutputFolder"
        Me.btnOutputFolder.Size = New System.Drawing.Size(140, 23)
        Me.btnOutputFolder.TabIndex = 13
        Me.btnOutputFolder.Text = "Select Output Folder"
        Me.btnOutputFolder.UseVisualStyleBackColor = True
        '
        'btnOpenFile
        '
        Me.btnOpenFile.Location = New System.Drawing.Point(18, 12)
        Me.btnOpenFile.Name = "btnOpenFile"
        Me.btnOpenFile.Size = New System.Drawing.Size(140, 23)
        Me.btnOpenFile.TabIndex = 12
        Me.btnOpenFile.Text = "Open .PPF/.PPI File"
        Me.btnOpenFile.UseVisualStyleBackColor = True
        '
        'lblGroup
        '
        Me.lblGroup.AutoSize = True
        Me.lblGroup.Location = New System.Drawing.Point(25, 52)
        Me.lblGroup.Name = "lblGroup"
        Me.lblGroup.Size = New System.Drawing.Size(103, 13)
        Me.lblGroup.TabIndex = 11
        Me.lblGroup.Text = "File group to extract:"
        '
        'lblOutput
        '
        Me.lblOutput.Location = New System.Drawing.Point(25, 104)
        Me.lblOutput.Name = "lblOutput"
        Me.lblOutput.Size = New System.Drawing.Size(279, 77)
        Me.lblOutput.TabIndex = 10
        Me.lblOutput.Text = "No output folder selected"
        '
        'lblInput
        '
        Me.lblInput.AutoSize = True
        Me.lblInput.Location = New System.Drawing.Point(25, 78)
        Me.lblInput.Name = "lblInput"
        Me.lblInput.Size = New System.Drawing.Size(125, 13)
        Me.lblInput.TabIndex = 9
        Me.lblInput.Text = "No PPF/PPI file selected" & vbTab
        '
        'bgWorkerExtract
        '
        '
        'autor
        '
        Me.autor.AutoSize = True
        Me.autor.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.autor.ForeColor = System.Drawing.Color.SlateBlue
        Me.autor.Location = New System.Drawing.Point(710, 384)
        Me.autor.Name = "autor"
        Me.autor.Size = New System.Drawing.Size(262, 13)
        Me.autor.TabIndex = 18
        Me.autor.Text = "By author@example.com | www.extractor.example"
        '
        'pict_About
        '
        Me.pict_About.Image = CType(resources.GetObject("pict_About.Image"), System.Drawing.Image)
        Me.pict_About.Location = New System.Drawing.Point(310, 52)
        Me.pict_About.Name = "pict_About"
        Me.pict_About.Size = New System.Drawing.Size(140, 156)
        Me.pict_About.TabIndex = 19
        Me.pict_About.TabStop = False
        Me.pict_About.Visible = False
        '
        'btnScanVoices
        '
        Me.btnScanVoices.Location = New System.Drawing.Point(28, 184)
        Me.btnScanVoices.Name = "btnScanVoices"
        Me.btnScanVoices.Size = New System.Drawing.Size(75, 23)
        Me.btnScanVoices.TabIndex = 20
        Me.btnScanVoices.Text = "Scan"
        Me.btnScanVoices.UseVisualStyleBackColor = True
        '
        'cmbVoiceSelector
        '
        Me.cmbVoiceSelector.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbVoiceSelector.FormattingEnabled = True
        Me.cmbVoiceSelector.Location = New System.Drawing.Point(28, 214)
        Me.cmbVoiceSelector.Name = "cmbVoiceSelector"
        Me.cmbVoiceSelector.Size = New System.Drawing.Size(351, 21)
        Me.cmbVoiceSelector.TabIndex = 21
        '
        'btnProcessVoice
        '
        Me.btnProcessVoice.Location = New System.Drawing.Point(109, 184)
        Me.btnProcessVoice.Name = "btnProcessVoice"
        Me.btnProcessVoice.Size = New System.Drawing.Size(75, 23)
        Me.btnProcessVoice.TabIndex = 22
        Me.btnProcessVoice.Text = "Process"
        Me.btnProcessVoice.UseVisualStyleBackColor = True
        '
        'lblVoiceInfo
        '
        Me.lblVoiceInfo.AutoSize = True
        Me.lblVoiceInfo.Location = New System.Drawing.Point(25, 238)
        Me.lblVoiceInfo.Name = "lblVoiceInfo"
        Me.lblVoiceInfo.Size = New System.Drawing.Size(59, 13)
        Me.lblVoiceInfo.TabIndex = 23
        Me.lblVoiceInfo.Text = "Information"
        '
        'cmbOutputFormat
        '
        Me.cmbOutputFormat.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbOutputFormat.FormattingEnabled = True
        Me.cmbOutputFormat.Location = New System.Drawing.Point(385, 214)
        Me.cmbOutputFormat.Name = "cmbOutputFormat"
        Me.cmbOutputFormat.Size = New System.Drawing.Size(65, 21)
        Me.cmbOutputFormat.TabIndex = 24
        '
        'lblData
        '
        Me.lblData.Location = New System.Drawing.Point(25, 334)
        Me.lblData.Name = "lblData"
        Me.lblData.Size = New System.Drawing.Size(947, 21)
        Me.lblData.TabIndex = 25
        '
        'btnCancelProcessVoice
        '
        Me.btnCancelProcessVoice.Location = New System.Drawing.Point(191, 184)
        Me.btnCancelProcessVoice.Name = "btnCancelProcessVoice"
        Me.btnCancelProcessVoice.Size = New System.Drawing.Size(75, 23)
        Me.btnCancelProcessVoice.TabIndex = 26
        Me.btnCancelProcessVoice.Text = "Cancel"
        Me.btnCancelProcessVoice.UseVisualStyleBackColor = True
        '
        'lvFastScanResults
        '
        Me.lvFastScanResults.HideSelection = False
        Me.lvFastScanResults.Location = New System.Drawing.Point(466, 12)
        Me.lvFastScanResults.Name = "lvFastScanResults"
        Me.lvFastScanResults.Size = New System.Drawing.Size(506, 314)
        Me.lvFastScanResults.TabIndex = 28
        Me.lvFastScanResults.UseCompatibleStateImageBehavior = False
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(984, 406)
        Me.Controls.Add(Me.lvFastScanResults)
        Me.Controls.Add(Me.btnCancelProcessVoice)
        Me.Controls.Add(Me.lblData)
        Me.Controls.Add(Me.cmbOutputFormat)
        Me.Controls.Add(Me.lblVoiceInfo)
        Me.Controls.Add(Me.btnProcessVoice)
        Me.Controls.Add(Me.cmbVoiceSelector)
        Me.Controls.Add(Me.btnScanVoices)
        Me.Controls.Add(Me.autor)
        Me.Controls.Add(Me.progressBarExtract)
        Me.Controls.Add(Me.cmbGroupSelector)
        Me.Controls.Add(Me.btnExtract)
        Me.Controls.Add(Me.btnOutputFolder)
        Me.Controls.Add(Me.btnOpenFile)
        Me.Controls.Add(Me.lblGroup)
        Me.Controls.Add(Me.lblOutput)
        Me.Controls.Add(Me.lblInput)
        Me.Controls.Add(Me.pict_About)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "PPF & PPI File Extractor 2025 R3 :: By Example Author :: LT"
        CType(Me.pict_About, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents progressBarExtract As ProgressBar
    Friend WithEvents cmbGroupSelector As ComboBox
    Friend WithEvents btnExtract As Button
    Friend WithEvents btnOutputFolder As Button
    Friend WithEvents btnOpenFile As Button
    Friend WithEvents lblGroup As Label
    Friend WithEvents lblOutput As Label
    Friend WithEvents lblInput As Label
    Friend WithEvents bgWorkerExtract As System.ComponentModel.BackgroundWorker
    Friend WithEvents autor As System.Windows.Forms.Label
    Friend WithEvents pict_About As PictureBox
    Friend WithEvents btnScanVoices As Button
    Friend WithEvents cmbVoiceSelector As ComboBox
    Friend WithEvents btnProcessVoice As Button
    Friend WithEvents lblVoiceInfo As Label
    Friend WithEvents cmbOutputFormat As ComboBox
    Friend WithEvents lblData As Label
    Friend WithEvents btnCancelProcessVoice As Button
    Friend WithEvents lvFastScanResults As ListView
End Class
