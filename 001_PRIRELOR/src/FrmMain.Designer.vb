<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmMain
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmMain))
        Me.bt_Go = New System.Windows.Forms.Button()
        Me.bt_Exit = New System.Windows.Forms.Button()
        Me.btn_File = New System.Windows.Forms.Button()
        Me.oSaveFile = New System.Windows.Forms.SaveFileDialog()
        Me.Editor = New System.Windows.Forms.RichTextBox()
        Me.NomeFile = New System.Windows.Forms.Label()
        Me.lblMsg = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'bt_Go
        '
        Me.bt_Go.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.bt_Go.Image = CType(resources.GetObject("bt_Go.Image"), System.Drawing.Image)
        Me.bt_Go.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.bt_Go.Location = New System.Drawing.Point(336, 48)
        Me.bt_Go.Name = "bt_Go"
        Me.bt_Go.Size = New System.Drawing.Size(158, 44)
        Me.bt_Go.TabIndex = 0
        Me.bt_Go.Text = "Criar ficheiro"
        Me.bt_Go.UseVisualStyleBackColor = True
        '
        'bt_Exit
        '
        Me.bt_Exit.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.bt_Exit.Image = CType(resources.GetObject("bt_Exit.Image"), System.Drawing.Image)
        Me.bt_Exit.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.bt_Exit.Location = New System.Drawing.Point(500, 48)
        Me.bt_Exit.Name = "bt_Exit"
        Me.bt_Exit.Size = New System.Drawing.Size(82, 44)
        Me.bt_Exit.TabIndex = 1
        Me.bt_Exit.Text = "Terminar"
        Me.bt_Exit.UseVisualStyleBackColor = True
        '
        'btn_File
        '
        Me.btn_File.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.btn_File.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.btn_File.Image = CType(resources.GetObject("btn_File.Image"), System.Drawing.Image)
        Me.btn_File.Location = New System.Drawing.Point(12, 6)
        Me.btn_File.Name = "btn_File"
        Me.btn_File.Size = New System.Drawing.Size(55, 31)
        Me.btn_File.TabIndex = 12
        Me.btn_File.UseVisualStyleBackColor = False
        '
        'Editor
        '
        Me.Editor.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Editor.Location = New System.Drawing.Point(12, 66)
        Me.Editor.Name = "Editor"
        Me.Editor.Size = New System.Drawing.Size(430, 10)
        Me.Editor.TabIndex = 20
        Me.Editor.Text = ""
        Me.Editor.Visible = False
        '
        'NomeFile
        '
        Me.NomeFile.BackColor = System.Drawing.SystemColors.Window
        Me.NomeFile.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.NomeFile.Location = New System.Drawing.Point(72, 12)
        Me.NomeFile.Name = "NomeFile"
        Me.NomeFile.Size = New System.Drawing.Size(506, 25)
        Me.NomeFile.TabIndex = 21
        Me.NomeFile.Text = "Label1"
        Me.NomeFile.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblMsg
        '
        Me.lblMsg.Location = New System.Drawing.Point(12, 48)
        Me.lblMsg.Name = "lblMsg"
        Me.lblMsg.Size = New System.Drawing.Size(310, 44)
        Me.lblMsg.TabIndex = 22
        Me.lblMsg.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'FrmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(591, 101)
        Me.Controls.Add(Me.lblMsg)
        Me.Controls.Add(Me.NomeFile)
        Me.Controls.Add(Me.btn_File)
        Me.Controls.Add(Me.bt_Exit)
        Me.Controls.Add(Me.bt_Go)
        Me.Controls.Add(Me.Editor)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Criar ficheiro XML - Declaração recapitulativa"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents bt_Go As System.Windows.Forms.Button
    Friend WithEvents bt_Exit As System.Windows.Forms.Button
    Friend WithEvents btn_File As System.Windows.Forms.Button
    Friend WithEvents oSaveFile As System.Windows.Forms.SaveFileDialog
    Friend WithEvents Editor As System.Windows.Forms.RichTextBox
    Friend WithEvents NomeFile As System.Windows.Forms.Label
    Friend WithEvents lblMsg As System.Windows.Forms.Label

End Class
