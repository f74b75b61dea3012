<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class XapDatabase
#Region "Windows Form Designer generated code "
    <System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub
    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Public ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents _MenuArray_0 As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents _MenuArray_1 As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents _MenuArray_2 As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents _MenuArray_3 As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents _MenuArray_4 As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents _MenuArray_5 As System.Windows.Forms.ToolStripSeparator
    Public WithEvents _MenuArray_6 As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents Menu_Renamed As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents MainMenu1 As System.Windows.Forms.MenuStrip
    Public WithEvents Timer3 As System.Windows.Forms.Timer
    Public WithEvents Timer2 As System.Windows.Forms.Timer
    Public WithEvents Image2 As System.Windows.Forms.PictureBox
    Public WithEvents Image1 As System.Windows.Forms.PictureBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(XapDatabase))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.MainMenu1 = New System.Windows.Forms.MenuStrip
        Me.Menu_Renamed = New System.Windows.Forms.ToolStripMenuItem
        Me._MenuArray_0 = New System.Windows.Forms.ToolStripMenuItem
        Me._MenuArray_1 = New System.Windows.Forms.ToolStripMenuItem
        Me._MenuArray_2 = New System.Windows.Forms.ToolStripMenuItem
        Me._MenuArray_3 = New System.Windows.Forms.ToolStripMenuItem
        Me._MenuArray_4 = New System.Windows.Forms.ToolStripMenuItem
        Me._MenuArray_5 = New System.Windows.Forms.ToolStripSeparator
        Me._MenuArray_6 = New System.Windows.Forms.ToolStripMenuItem
        Me.Image2 = New System.Windows.Forms.PictureBox
        Me.Image1 = New System.Windows.Forms.PictureBox
        Me.MainMenu1.SuspendLayout()
        CType(Me.Image2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Image1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MainMenu1
        '
        Me.MainMenu1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.Menu_Renamed})
        Me.MainMenu1.Location = New System.Drawing.Point(0, 0)
        Me.MainMenu1.Name = "MainMenu1"
        Me.MainMenu1.Size = New System.Drawing.Size(240, 24)
        Me.MainMenu1.TabIndex = 2
        '
        'Menu_Renamed
        '
        Me.Menu_Renamed.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me._MenuArray_0, Me._MenuArray_1, Me._MenuArray_2, Me._MenuArray_3, Me._MenuArray_4, Me._MenuArray_5, Me._MenuArray_6})
        Me.Menu_Renamed.Name = "Menu_Renamed"
        Me.Menu_Renamed.Size = New System.Drawing.Size(65, 20)
        Me.Menu_Renamed.Text = "Database"
        '
        '_MenuArray_0
        '
        Me._MenuArray_0.Name = "_MenuArray_0"
        Me._MenuArray_0.Size = New System.Drawing.Size(154, 22)
        Me._MenuArray_0.Text = "Browser"
        '
        '_MenuArray_1
        '
        Me._MenuArray_1.Name = "_MenuArray_1"
        Me._MenuArray_1.Size = New System.Drawing.Size(154, 22)
        Me._MenuArray_1.Text = "Gui Setup"
        '
        '_MenuArray_2
        '
        Me._MenuArray_2.Name = "_MenuArray_2"
        Me._MenuArray_2.Size = New System.Drawing.Size(154, 22)
        Me._MenuArray_2.Text = "System Config"
        '
        '_MenuArray_3
        '
        Me._MenuArray_3.Name = "_MenuArray_3"
        Me._MenuArray_3.Size = New System.Drawing.Size(154, 22)
        Me._MenuArray_3.Text = "System Status"
        '
        '_MenuArray_4
        '
        Me._MenuArray_4.Name = "_MenuArray_4"
        Me._MenuArray_4.Size = New System.Drawing.Size(154, 22)
        Me._MenuArray_4.Text = "Help"
        '
        '_MenuArray_5
        '
        Me._MenuArray_5.Name = "_MenuArray_5"
        Me._MenuArray_5.Size = New System.Drawing.Size(151, 6)
        '
        '_MenuArray_6
        '
        Me._MenuArray_6.Name = "_MenuArray_6"
        Me._MenuArray_6.Size = New System.Drawing.Size(154, 22)
        Me._MenuArray_6.Text = "Exit"
        '
        'Image2
        '
        Me.Image2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Image2.Image = CType(resources.GetObject("Image2.Image"), System.Drawing.Image)
        Me.Image2.Location = New System.Drawing.Point(72, 32)
        Me.Image2.Name = "Image2"
        Me.Image2.Size = New System.Drawing.Size(32, 32)
        Me.Image2.TabIndex = 0
        Me.Image2.TabStop = False
        '
        'Image1
        '
        Me.Image1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Image1.Image = CType(resources.GetObject("Image1.Image"), System.Drawing.Image)
        Me.Image1.Location = New System.Drawing.Point(8, 32)
        Me.Image1.Name = "Image1"
        Me.Image1.Size = New System.Drawing.Size(32, 32)
        Me.Image1.TabIndex = 1
        Me.Image1.TabStop = False
        '
        'XapDatabase
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(240, 98)
        Me.Controls.Add(Me.Image2)
        Me.Controls.Add(Me.Image1)
        Me.Controls.Add(Me.MainMenu1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(11, 57)
        Me.Name = "XapDatabase"
        Me.Opacity = 0
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.Text = "CalteTec"
        Me.MainMenu1.ResumeLayout(False)
        Me.MainMenu1.PerformLayout()
        CType(Me.Image2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Image1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
#End Region
End Class
