<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmVegReg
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
        Me.LblFolder = New System.Windows.Forms.Label()
        Me.TxtFolder = New System.Windows.Forms.TextBox()
        Me.BtnBrowse = New System.Windows.Forms.Button()
        Me.LblShapeName = New System.Windows.Forms.Label()
        Me.TxtShapeName = New System.Windows.Forms.TextBox()
        Me.BtnCreate = New System.Windows.Forms.Button()
        Me.BtnClose = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'LblFolder
        '
        Me.LblFolder.AutoSize = True
        Me.LblFolder.Location = New System.Drawing.Point(12, 15)
        Me.LblFolder.Name = "LblFolder"
        Me.LblFolder.Size = New System.Drawing.Size(71, 13)
        Me.LblFolder.Text = "Output folder"
        '
        'TxtFolder
        '
        Me.TxtFolder.Location = New System.Drawing.Point(120, 12)
        Me.TxtFolder.Name = "TxtFolder"
        Me.TxtFolder.Size = New System.Drawing.Size(260, 20)
        Me.TxtFolder.TabIndex = 0
        '
        'BtnBrowse
        '
        Me.BtnBrowse.Location = New System.Drawing.Point(386, 10)
        Me.BtnBrowse.Name = "BtnBrowse"
        Me.BtnBrowse.Size = New System.Drawing.Size(30, 23)
        Me.BtnBrowse.TabIndex = 1
        Me.BtnBrowse.Text = "..."
        '
        'LblShapeName
        '
        Me.LblShapeName.AutoSize = True
        Me.LblShapeName.Location = New System.Drawing.Point(12, 45)
        Me.LblShapeName.Name = "LblShapeName"
        Me.LblShapeName.Size = New System.Drawing.Size(102, 13)
        Me.LblShapeName.Text = "Shape file name (.shp)"
        '
        'TxtShapeName
        '
        Me.TxtShapeName.Location = New System.Drawing.Point(120, 42)
        Me.TxtShapeName.Name = "TxtShapeName"
        Me.TxtShapeName.Size = New System.Drawing.Size(260, 20)
        Me.TxtShapeName.TabIndex = 2
        '
        'BtnCreate
        '
        Me.BtnCreate.Location = New System.Drawing.Point(120, 78)
        Me.BtnCreate.Name = "BtnCreate"
        Me.BtnCreate.Size = New System.Drawing.Size(125, 23)
        Me.BtnCreate.TabIndex = 3
        Me.BtnCreate.Text = "Create Shape File"
        '
        'BtnClose
        '
        Me.BtnClose.Location = New System.Drawing.Point(255, 78)
        Me.BtnClose.Name = "BtnClose"
        Me.BtnClose.Size = New System.Drawing.Size(125, 23)
        Me.BtnClose.TabIndex = 4
        Me.BtnClose.Text = "Close"
        '
        'FrmVegReg
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(430, 115)
        Me.Controls.Add(Me.LblFolder)
        Me.Controls.Add(Me.TxtFolder)
        Me.Controls.Add(Me.BtnBrowse)
        Me.Controls.Add(Me.LblShapeName)
        Me.Controls.Add(Me.TxtShapeName)
        Me.Controls.Add(Me.BtnCreate)
        Me.Controls.Add(Me.BtnClose)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "FrmVegReg"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Vegetation Regrowing - Burnt Areas Shape File"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LblFolder As System.Windows.Forms.Label
    Friend WithEvents TxtFolder As System.Windows.Forms.TextBox
    Friend WithEvents BtnBrowse As System.Windows.Forms.Button
    Friend WithEvents LblShapeName As System.Windows.Forms.Label
    Friend WithEvents TxtShapeName As System.Windows.Forms.TextBox
    Friend WithEvents BtnCreate As System.Windows.Forms.Button
    Friend WithEvents BtnClose As System.Windows.Forms.Button
End Class
