Option Strict On
Option Explicit On 

Partial Class OutlookBar
    Inherits System.Windows.Forms.UserControl

    ' Component declarations
    Private components As System.ComponentModel.IContainer
    Friend WithEvents pnlTop As System.Windows.Forms.Panel
    Friend WithEvents Splitter1 As System.Windows.Forms.Panel
    Friend WithEvents picGrid As System.Windows.Forms.PictureBox
    Friend WithEvents OutlookToolbar As OutlookbarButton
    Friend WithEvents btnPopUp As Logistic.Controls.FancyButton
    Friend WithEvents ContextMenu1 As System.Windows.Forms.ContextMenu

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'NOTE: The following procedure is required by the Windows.Forms Form Designer
    'It can be modified using the Windows.Forms Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(OutlookBar))
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.OutlookToolbar = New Logistic.Controls.OutlookbarButton()
        Me.btnPopUp = New Logistic.Controls.FancyButton()
        Me.Splitter1 = New System.Windows.Forms.Panel()
        Me.picGrid = New System.Windows.Forms.PictureBox()
        Me.ContextMenu1 = New System.Windows.Forms.ContextMenu()
        Me.OutlookToolbar.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlTop
        '
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(1, 1)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Size = New System.Drawing.Size(246, 25)
        Me.pnlTop.TabIndex = 0
        '
        'OutlookToolbar
        '
        Me.OutlookToolbar.AllowClick = False
        Me.OutlookToolbar.BackgroundImage = CType(resources.GetObject("OutlookToolbar.BackgroundImage"), System.Drawing.Image)
        Me.OutlookToolbar.ButtonText = ""
        Me.OutlookToolbar.Controls.Add(btnPopUp)
        Me.OutlookToolbar.Cursor = System.Windows.Forms.Cursors.Default
        Me.OutlookToolbar.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.OutlookToolbar.Font = New System.Drawing.Font("Times New Roman", 24.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OutlookToolbar.LargeImage = Nothing
        Me.OutlookToolbar.ItemControls = Nothing
        Me.OutlookToolbar.Location = New System.Drawing.Point(1, 383)
        Me.OutlookToolbar.MenuItem = Nothing
        Me.OutlookToolbar.Name = "OutlookToolbar"
        Me.OutlookToolbar.OutlookbarItems = Nothing
        Me.OutlookToolbar.Selected = False
        Me.OutlookToolbar.Size = New System.Drawing.Size(246, 32)
        Me.OutlookToolbar.TabIndex = 1
        '
        'btnPopUp
        '
        Me.btnPopUp.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnPopUp.BackColor = System.Drawing.SystemColors.Control
        Me.btnPopUp.BackgroundImage = CType(resources.GetObject("btnPopUp.BackgroundImage"), System.Drawing.Image)
        Me.btnPopUp.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnPopUp.Image = CType(resources.GetObject("btnPopUp.Icon"), System.Drawing.Bitmap)
        Me.btnPopUp.Location = New System.Drawing.Point(224, 0)
        Me.btnPopUp.Name = "btnPopUp"
        Me.btnPopUp.Selected = False
        Me.btnPopUp.Size = New System.Drawing.Size(24, 30)
        Me.btnPopUp.TabIndex = 4
        '
        'Splitter1
        '
        Me.Splitter1.Cursor = System.Windows.Forms.Cursors.HSplit
        Me.Splitter1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Splitter1.Location = New System.Drawing.Point(1, 375)
        Me.Splitter1.Name = "Splitter1"
        Me.Splitter1.Size = New System.Drawing.Size(246, 8)
        Me.Splitter1.TabIndex = 2
        '
        'picGrid
        '
        Me.picGrid.Image = CType(resources.GetObject("picGrid.Image"), System.Drawing.Image)
        Me.picGrid.Location = New System.Drawing.Point(32, 160)
        Me.picGrid.Name = "picGrid"
        Me.picGrid.Size = New System.Drawing.Size(38, 5)
        Me.picGrid.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picGrid.TabIndex = 3
        Me.picGrid.TabStop = False
        Me.picGrid.Visible = False
        '
        'OutlookBar
        '
        Me.Controls.Add(Me.picGrid)
        Me.Controls.Add(Me.Splitter1)
        Me.Controls.Add(Me.OutlookToolbar)
        Me.Controls.Add(Me.pnlTop)
        Me.DockPadding.All = 1
        Me.Name = "OutlookBar"
        Me.Size = New System.Drawing.Size(248, 416)
        Me.OutlookToolbar.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
