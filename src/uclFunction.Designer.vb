<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class uclFunction
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(uclFunction))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel
        Me.btnF12 = New Jalnorex.Ixvorio.ePAPClientProfileV2.funcButton
        Me.btnF11 = New Jalnorex.Ixvorio.ePAPClientProfileV2.funcButton
        Me.btnF10 = New Jalnorex.Ixvorio.ePAPClientProfileV2.funcButton
        Me.btnF9 = New Jalnorex.Ixvorio.ePAPClientProfileV2.funcButton
        Me.btnF8 = New Jalnorex.Ixvorio.ePAPClientProfileV2.funcButton
        Me.btnF7 = New Jalnorex.Ixvorio.ePAPClientProfileV2.funcButton
        Me.btnF6 = New Jalnorex.Ixvorio.ePAPClientProfileV2.funcButton
        Me.btnF5 = New Jalnorex.Ixvorio.ePAPClientProfileV2.funcButton
        Me.btnF4 = New Jalnorex.Ixvorio.ePAPClientProfileV2.funcButton
        Me.btnF3 = New Jalnorex.Ixvorio.ePAPClientProfileV2.funcButton
        Me.btnF2 = New Jalnorex.Ixvorio.ePAPClientProfileV2.funcButton
        Me.btnF1 = New Jalnorex.Ixvorio.ePAPClientProfileV2.funcButton
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 13
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 8.333333!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 8.333333!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 8.333333!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 8.333333!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 8.333333!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 8.333333!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 8.333333!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 8.333333!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 8.333333!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 8.333333!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 8.333333!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 8.333333!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 0.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.btnF12, 11, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.btnF11, 10, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.btnF10, 9, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.btnF9, 8, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.btnF8, 7, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.btnF7, 6, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.btnF6, 5, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.btnF5, 4, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.btnF4, 3, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.btnF3, 2, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.btnF2, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.btnF1, 0, 0)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(800, 35)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'btnF12
        '
        Me.btnF12.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnF12.Enabled = False
        Me.btnF12.Font = New System.Drawing.Font("MS UI Gothic", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btnF12.Image = CType(resources.GetObject("btnF12.Image"), System.Drawing.Image)
        Me.btnF12.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.btnF12.Location = New System.Drawing.Point(726, 0)
        Me.btnF12.Margin = New System.Windows.Forms.Padding(0)
        Me.btnF12.Name = "btnF12"
        Me.btnF12.Size = New System.Drawing.Size(66, 35)
        Me.btnF12.TabIndex = 11
        Me.btnF12.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnF12.UseVisualStyleBackColor = True
        '
        'btnF11
        '
        Me.btnF11.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnF11.Enabled = False
        Me.btnF11.Font = New System.Drawing.Font("MS UI Gothic", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btnF11.Image = CType(resources.GetObject("btnF11.Image"), System.Drawing.Image)
        Me.btnF11.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.btnF11.Location = New System.Drawing.Point(660, 0)
        Me.btnF11.Margin = New System.Windows.Forms.Padding(0)
        Me.btnF11.Name = "btnF11"
        Me.btnF11.Size = New System.Drawing.Size(66, 35)
        Me.btnF11.TabIndex = 10
        Me.btnF11.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnF11.UseVisualStyleBackColor = True
        '
        'btnF10
        '
        Me.btnF10.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnF10.Enabled = False
        Me.btnF10.Font = New System.Drawing.Font("MS UI Gothic", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btnF10.Image = CType(resources.GetObject("btnF10.Image"), System.Drawing.Image)
        Me.btnF10.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.btnF10.Location = New System.Drawing.Point(594, 0)
        Me.btnF10.Margin = New System.Windows.Forms.Padding(0)
        Me.btnF10.Name = "btnF10"
        Me.btnF10.Size = New System.Drawing.Size(66, 35)
        Me.btnF10.TabIndex = 9
        Me.btnF10.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnF10.UseVisualStyleBackColor = True
        '
        'btnF9
        '
        Me.btnF9.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnF9.Enabled = False
        Me.btnF9.Font = New System.Drawing.Font("MS UI Gothic", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btnF9.Image = CType(resources.GetObject("btnF9.Image"), System.Drawing.Image)
        Me.btnF9.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.btnF9.Location = New System.Drawing.Point(528, 0)
        Me.btnF9.Margin = New System.Windows.Forms.Padding(0)
        Me.btnF9.Name = "btnF9"
        Me.btnF9.Size = New System.Drawing.Size(66, 35)
        Me.btnF9.TabIndex = 8
        Me.btnF9.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnF9.UseVisualStyleBackColor = True
        '
        'btnF8
        '
        Me.btnF8.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnF8.Enabled = False
        Me.btnF8.Font = New System.Drawing.Font("MS UI Gothic", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btnF8.Image = CType(resources.GetObject("btnF8.Image"), System.Drawing.Image)
        Me.btnF8.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.btnF8.Location = New System.Drawing.Point(462, 0)
        Me.btnF8.Margin = New System.Windows.Forms.Padding(0)
        Me.btnF8.Name = "btnF8"
        Me.btnF8.Size = New System.Drawing.Size(66, 35)
        Me.btnF8.TabIndex = 7
        Me.btnF8.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnF8.UseVisualStyleBackColor = True
        '
        'btnF7
        '
        Me.btnF7.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnF7.Enabled = False
        Me.btnF7.Font = New System.Drawing.Font("MS UI Gothic", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btnF7.Image = CType(resources.GetObject("btnF7.Image"), System.Drawing.Image)
        Me.btnF7.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.btnF7.Location = New System.Drawing.Point(396, 0)
        Me.btnF7.Margin = New System.Windows.Forms.Padding(0)
        Me.btnF7.Name = "btnF7"
        Me.btnF7.Size = New System.Drawing.Size(66, 35)
        Me.btnF7.TabIndex = 6
        Me.btnF7.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnF7.UseVisualStyleBackColor = True
        '
        'btnF6
        '
        Me.btnF6.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnF6.Enabled = False
        Me.btnF6.Font = New System.Drawing.Font("MS UI Gothic", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btnF6.Image = CType(resources.GetObject("btnF6.Image"), System.Drawing.Image)
        Me.btnF6.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.btnF6.Location = New System.Drawing.Point(330, 0)
        Me.btnF6.Margin = New System.Windows.Forms.Padding(0)
        Me.btnF6.Name = "btnF6"
        Me.btnF6.Size = New System.Drawing.Size(66, 35)
        Me.btnF6.TabIndex = 5
        Me.btnF6.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnF6.UseVisualStyleBackColor = True
        '
        'btnF5
        '
        Me.btnF5.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnF5.Enabled = False
        Me.btnF5.Font = New System.Drawing.Font("MS UI Gothic", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btnF5.Image = CType(resources.GetObject("btnF5.Image"), System.Drawing.Image)
        Me.btnF5.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.btnF5.Location = New System.Drawing.Point(264, 0)
        Me.btnF5.Margin = New System.Windows.Forms.Padding(0)
        Me.btnF5.Name = "btnF5"
        Me.btnF5.Size = New System.Drawing.Size(66, 35)
        Me.btnF5.TabIndex = 4
        Me.btnF5.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnF5.UseVisualStyleBackColor = True
        '
        'btnF4
        '
        Me.btnF4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnF4.Enabled = False
        Me.btnF4.Font = New System.Drawing.Font("MS UI Gothic", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btnF4.Image = CType(resources.GetObject("btnF4.Image"), System.Drawing.Image)
        Me.btnF4.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.btnF4.Location = New System.Drawing.Point(198, 0)
        Me.btnF4.Margin = New System.Windows.Forms.Padding(0)
        Me.btnF4.Name = "btnF4"
        Me.btnF4.Size = New System.Drawing.Size(66, 35)
        Me.btnF4.TabIndex = 3
        Me.btnF4.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnF4.UseVisualStyleBackColor = True
        '
        'btnF3
        '
        Me.btnF3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnF3.Enabled = False
        Me.btnF3.Font = New System.Drawing.Font("MS UI Gothic", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btnF3.Image = CType(resources.GetObject("btnF3.Image"), System.Drawing.Image)
        Me.btnF3.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.btnF3.Location = New System.Drawing.Point(132, 0)
        Me.btnF3.Margin = New System.Windows.Forms.Padding(0)
        Me.btnF3.Name = "btnF3"
        Me.btnF3.Size = New System.Drawing.Size(66, 35)
        Me.btnF3.TabIndex = 2
        Me.btnF3.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnF3.UseVisualStyleBackColor = True
        '
        'btnF2
        '
        Me.btnF2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnF2.Enabled = False
        Me.btnF2.Font = New System.Drawing.Font("MS UI Gothic", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btnF2.Image = CType(resources.GetObject("btnF2.Image"), System.Drawing.Image)
        Me.btnF2.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.btnF2.Location = New System.Drawing.Point(66, 0)
        Me.btnF2.Margin = New System.Windows.Forms.Padding(0)
        Me.btnF2.Name = "btnF2"
        Me.btnF2.Size = New System.Drawing.Size(66, 35)
        Me.btnF2.TabIndex = 1
        Me.btnF2.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnF2.UseVisualStyleBackColor = True
        '
        'btnF1
        '
        Me.btnF1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnF1.Enabled = False
        Me.btnF1.Font = New System.Drawing.Font("MS UI Gothic", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btnF1.Image = CType(resources.GetObject("btnF1.Image"), System.Drawing.Image)
        Me.btnF1.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.btnF1.Location = New System.Drawing.Point(0, 0)
        Me.btnF1.Margin = New System.Windows.Forms.Padding(0)
        Me.btnF1.Name = "btnF1"
        Me.btnF1.Size = New System.Drawing.Size(66, 35)
        Me.btnF1.TabIndex = 0
        Me.btnF1.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnF1.UseVisualStyleBackColor = True
        '
        'uclFunction
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Name = "uclFunction"
        Me.Size = New System.Drawing.Size(800, 35)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Public WithEvents btnF12 As funcButton
    Public WithEvents btnF11 As funcButton
    Public WithEvents btnF10 As funcButton
    Public WithEvents btnF9 As funcButton
    Public WithEvents btnF8 As funcButton
    Public WithEvents btnF7 As funcButton
    Public WithEvents btnF6 As funcButton
    Public WithEvents btnF5 As funcButton
    Public WithEvents btnF4 As funcButton
    Public WithEvents btnF3 As funcButton
    Public WithEvents btnF2 As funcButton
    Public WithEvents btnF1 As funcButton
End Class
