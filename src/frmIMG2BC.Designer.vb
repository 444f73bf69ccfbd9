<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmIMG2BC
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmIMG2BC))
        Me.btnTileChooser = New System.Windows.Forms.Button()
        Me.lblTileChooser = New System.Windows.Forms.Label()
        Me.btnIntegrateToBC = New System.Windows.Forms.Button()
        Me.fbdTileChooser = New System.Windows.Forms.FolderBrowserDialog()
        Me.tbxMapName = New System.Windows.Forms.TextBox()
        Me.lblMapName = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'btnTileChooser
        '
        Me.btnTileChooser.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnTileChooser.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.btnTileChooser.Location = New System.Drawing.Point(13, 13)
        Me.btnTileChooser.Name = "btnTileChooser"
        Me.btnTileChooser.Size = New System.Drawing.Size(446, 23)
        Me.btnTileChooser.TabIndex = 0
        Me.btnTileChooser.Text = "Choose Directory containing tiles (*.img)"
        Me.btnTileChooser.UseVisualStyleBackColor = True
        '
        'lblTileChooser
        '
        Me.lblTileChooser.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblTileChooser.AutoSize = True
        Me.lblTileChooser.Location = New System.Drawing.Point(13, 43)
        Me.lblTileChooser.Name = "lblTileChooser"
        Me.lblTileChooser.Size = New System.Drawing.Size(0, 13)
        Me.lblTileChooser.TabIndex = 1
        '
        'btnIntegrateToBC
        '
        Me.btnIntegrateToBC.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.btnIntegrateToBC.Enabled = False
        Me.btnIntegrateToBC.Location = New System.Drawing.Point(13, 105)
        Me.btnIntegrateToBC.Name = "btnIntegrateToBC"
        Me.btnIntegrateToBC.Size = New System.Drawing.Size(446, 23)
        Me.btnIntegrateToBC.TabIndex = 2
        Me.btnIntegrateToBC.Text = "Integrate 2 BaseCamp"
        Me.btnIntegrateToBC.UseVisualStyleBackColor = True
        '
        'tbxMapName
        '
        Me.tbxMapName.Enabled = False
        Me.tbxMapName.Location = New System.Drawing.Point(77, 64)
        Me.tbxMapName.Name = "tbxMapName"
        Me.tbxMapName.Size = New System.Drawing.Size(143, 20)
        Me.tbxMapName.TabIndex = 3
        '
        'lblMapName
        '
        Me.lblMapName.AutoSize = True
        Me.lblMapName.Enabled = False
        Me.lblMapName.Location = New System.Drawing.Point(13, 67)
        Me.lblMapName.Name = "lblMapName"
        Me.lblMapName.Size = New System.Drawing.Size(60, 13)
        Me.lblMapName.TabIndex = 4
        Me.lblMapName.Text = "Map name:"
        '
        'frmIMG2BC
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(471, 145)
        Me.Controls.Add(Me.lblMapName)
        Me.Controls.Add(Me.tbxMapName)
        Me.Controls.Add(Me.btnIntegrateToBC)
        Me.Controls.Add(Me.lblTileChooser)
        Me.Controls.Add(Me.btnTileChooser)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(479, 172)
        Me.MinimumSize = New System.Drawing.Size(479, 172)
        Me.Name = "frmIMG2BC"
        Me.Text = "IMG2BC"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnTileChooser As System.Windows.Forms.Button
    Friend WithEvents lblTileChooser As System.Windows.Forms.Label
    Friend WithEvents btnIntegrateToBC As System.Windows.Forms.Button
    Friend WithEvents fbdTileChooser As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents tbxMapName As System.Windows.Forms.TextBox
    Friend WithEvents lblMapName As System.Windows.Forms.Label

End Class
