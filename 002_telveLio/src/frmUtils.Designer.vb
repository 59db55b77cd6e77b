<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmUtils
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.LinkLabel1 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel2 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel3 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel4 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel5 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel6 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel7 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel8 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel9 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel10 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel11 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel12 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel13 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel14 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel15 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel16 = New System.Windows.Forms.LinkLabel()
        Me.txtRunNames = New System.Windows.Forms.TextBox()
        Me.txtScheme = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.PanelApplySchemes = New System.Windows.Forms.Panel()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.LinkLabel17 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel18 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel19 = New System.Windows.Forms.LinkLabel()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.LinkLabel20 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel21 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel22 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel23 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel24 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel25 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel26 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel27 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel28 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel29 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel30 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel31 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel32 = New System.Windows.Forms.LinkLabel()
        Me.PanelApplySchemes.SuspendLayout()
        Me.SuspendLayout()
        '
        'LinkLabel1
        '
        Me.LinkLabel1.AutoSize = True
        Me.LinkLabel1.Location = New System.Drawing.Point(12, 9)
        Me.LinkLabel1.Name = "LinkLabel1"
        Me.LinkLabel1.Size = New System.Drawing.Size(84, 13)
        Me.LinkLabel1.TabIndex = 0
        Me.LinkLabel1.TabStop = True
        Me.LinkLabel1.Text = "Deduplicate JFL"
        '
        'LinkLabel2
        '
        Me.LinkLabel2.AutoSize = True
        Me.LinkLabel2.Location = New System.Drawing.Point(12, 36)
        Me.LinkLabel2.Name = "LinkLabel2"
        Me.LinkLabel2.Size = New System.Drawing.Size(133, 13)
        Me.LinkLabel2.TabIndex = 1
        Me.LinkLabel2.TabStop = True
        Me.LinkLabel2.Text = "Reset Pointcloud Materials"
        '
        'LinkLabel3
        '
        Me.LinkLabel3.AutoSize = True
        Me.LinkLabel3.Location = New System.Drawing.Point(12, 63)
        Me.LinkLabel3.Name = "LinkLabel3"
        Me.LinkLabel3.Size = New System.Drawing.Size(118, 13)
        Me.LinkLabel3.TabIndex = 2
        Me.LinkLabel3.TabStop = True
        Me.LinkLabel3.Text = "Match Point cloud Clips"
        '
        'LinkLabel4
        '
        Me.LinkLabel4.AutoSize = True
        Me.LinkLabel4.Location = New System.Drawing.Point(12, 90)
        Me.LinkLabel4.Name = "LinkLabel4"
        Me.LinkLabel4.Size = New System.Drawing.Size(91, 13)
        Me.LinkLabel4.TabIndex = 3
        Me.LinkLabel4.TabStop = True
        Me.LinkLabel4.Text = "Append MX Links"
        '
        'LinkLabel5
        '
        Me.LinkLabel5.AutoSize = True
        Me.LinkLabel5.Location = New System.Drawing.Point(12, 117)
        Me.LinkLabel5.Name = "LinkLabel5"
        Me.LinkLabel5.Size = New System.Drawing.Size(79, 13)
        Me.LinkLabel5.TabIndex = 4
        Me.LinkLabel5.TabStop = True
        Me.LinkLabel5.Text = "Compile Videos"
        '
        'LinkLabel6
        '
        Me.LinkLabel6.AutoSize = True
        Me.LinkLabel6.Location = New System.Drawing.Point(226, 90)
        Me.LinkLabel6.Name = "LinkLabel6"
        Me.LinkLabel6.Size = New System.Drawing.Size(207, 13)
        Me.LinkLabel6.TabIndex = 5
        Me.LinkLabel6.TabStop = True
        Me.LinkLabel6.Text = "3) Warp Images && Generate mkTiles Script"
        '
        'LinkLabel7
        '
        Me.LinkLabel7.AutoSize = True
        Me.LinkLabel7.Location = New System.Drawing.Point(226, 252)
        Me.LinkLabel7.Name = "LinkLabel7"
        Me.LinkLabel7.Size = New System.Drawing.Size(74, 13)
        Me.LinkLabel7.TabIndex = 6
        Me.LinkLabel7.TabStop = True
        Me.LinkLabel7.Text = "3) Merge Tiles"
        '
        'LinkLabel8
        '
        Me.LinkLabel8.AutoSize = True
        Me.LinkLabel8.Location = New System.Drawing.Point(15, 225)
        Me.LinkLabel8.Name = "LinkLabel8"
        Me.LinkLabel8.Size = New System.Drawing.Size(65, 13)
        Me.LinkLabel8.TabIndex = 7
        Me.LinkLabel8.TabStop = True
        Me.LinkLabel8.Text = "Gen SubSet"
        '
        'LinkLabel9
        '
        Me.LinkLabel9.AutoSize = True
        Me.LinkLabel9.Location = New System.Drawing.Point(15, 199)
        Me.LinkLabel9.Name = "LinkLabel9"
        Me.LinkLabel9.Size = New System.Drawing.Size(119, 13)
        Me.LinkLabel9.TabIndex = 8
        Me.LinkLabel9.TabStop = True
        Me.LinkLabel9.Text = "Gen Tiff To Tiles Scrirpt"
        '
        'LinkLabel10
        '
        Me.LinkLabel10.AutoSize = True
        Me.LinkLabel10.Location = New System.Drawing.Point(12, 252)
        Me.LinkLabel10.Name = "LinkLabel10"
        Me.LinkLabel10.Size = New System.Drawing.Size(125, 13)
        Me.LinkLabel10.TabIndex = 9
        Me.LinkLabel10.TabStop = True
        Me.LinkLabel10.Text = "Download All MX Images"
        '
        'LinkLabel11
        '
        Me.LinkLabel11.AutoSize = True
        Me.LinkLabel11.Location = New System.Drawing.Point(15, 146)
        Me.LinkLabel11.Name = "LinkLabel11"
        Me.LinkLabel11.Size = New System.Drawing.Size(45, 13)
        Me.LinkLabel11.TabIndex = 10
        Me.LinkLabel11.TabStop = True
        Me.LinkLabel11.Text = "Validate"
        '
        'LinkLabel12
        '
        Me.LinkLabel12.AutoSize = True
        Me.LinkLabel12.Location = New System.Drawing.Point(12, 279)
        Me.LinkLabel12.Name = "LinkLabel12"
        Me.LinkLabel12.Size = New System.Drawing.Size(76, 13)
        Me.LinkLabel12.TabIndex = 11
        Me.LinkLabel12.TabStop = True
        Me.LinkLabel12.Text = "Gen Footprints"
        '
        'LinkLabel13
        '
        Me.LinkLabel13.AutoSize = True
        Me.LinkLabel13.Location = New System.Drawing.Point(12, 306)
        Me.LinkLabel13.Name = "LinkLabel13"
        Me.LinkLabel13.Size = New System.Drawing.Size(68, 13)
        Me.LinkLabel13.TabIndex = 12
        Me.LinkLabel13.TabStop = True
        Me.LinkLabel13.Text = "GoPro to MX"
        '
        'LinkLabel14
        '
        Me.LinkLabel14.AutoSize = True
        Me.LinkLabel14.Location = New System.Drawing.Point(226, 225)
        Me.LinkLabel14.Name = "LinkLabel14"
        Me.LinkLabel14.Size = New System.Drawing.Size(186, 13)
        Me.LinkLabel14.TabIndex = 13
        Me.LinkLabel14.TabStop = True
        Me.LinkLabel14.Text = "2) Run mkTiles Script in OSGEO Shell"
        '
        'LinkLabel15
        '
        Me.LinkLabel15.AutoSize = True
        Me.LinkLabel15.Location = New System.Drawing.Point(226, 36)
        Me.LinkLabel15.Name = "LinkLabel15"
        Me.LinkLabel15.Size = New System.Drawing.Size(111, 13)
        Me.LinkLabel15.TabIndex = 14
        Me.LinkLabel15.TabStop = True
        Me.LinkLabel15.Text = "1) Extract Run Names"
        '
        'LinkLabel16
        '
        Me.LinkLabel16.AutoSize = True
        Me.LinkLabel16.Location = New System.Drawing.Point(226, 63)
        Me.LinkLabel16.Name = "LinkLabel16"
        Me.LinkLabel16.Size = New System.Drawing.Size(158, 13)
        Me.LinkLabel16.TabIndex = 15
        Me.LinkLabel16.TabStop = True
        Me.LinkLabel16.Text = "2) Apply Scheme &&  Run Names"
        '
        'txtRunNames
        '
        Me.txtRunNames.Location = New System.Drawing.Point(16, 74)
        Me.txtRunNames.Multiline = True
        Me.txtRunNames.Name = "txtRunNames"
        Me.txtRunNames.Size = New System.Drawing.Size(294, 155)
        Me.txtRunNames.TabIndex = 16
        '
        'txtScheme
        '
        Me.txtScheme.Location = New System.Drawing.Point(16, 29)
        Me.txtScheme.Name = "txtScheme"
        Me.txtScheme.Size = New System.Drawing.Size(294, 20)
        Me.txtScheme.TabIndex = 17
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(13, 13)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(46, 13)
        Me.Label1.TabIndex = 18
        Me.Label1.Text = "Scheme"
        '
        'PanelApplySchemes
        '
        Me.PanelApplySchemes.Controls.Add(Me.Label2)
        Me.PanelApplySchemes.Controls.Add(Me.txtScheme)
        Me.PanelApplySchemes.Controls.Add(Me.Label1)
        Me.PanelApplySchemes.Controls.Add(Me.txtRunNames)
        Me.PanelApplySchemes.Location = New System.Drawing.Point(535, 36)
        Me.PanelApplySchemes.Name = "PanelApplySchemes"
        Me.PanelApplySchemes.Size = New System.Drawing.Size(323, 277)
        Me.PanelApplySchemes.TabIndex = 19
        Me.PanelApplySchemes.Visible = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(13, 54)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(36, 13)
        Me.Label2.TabIndex = 19
        Me.Label2.Text = "Lanes"
        '
        'LinkLabel17
        '
        Me.LinkLabel17.AutoSize = True
        Me.LinkLabel17.Location = New System.Drawing.Point(226, 117)
        Me.LinkLabel17.Name = "LinkLabel17"
        Me.LinkLabel17.Size = New System.Drawing.Size(303, 13)
        Me.LinkLabel17.TabIndex = 20
        Me.LinkLabel17.TabStop = True
        Me.LinkLabel17.Text = "4) Create Mots TileCollection and gen ORTHO_CREATE script"
        '
        'LinkLabel18
        '
        Me.LinkLabel18.AutoSize = True
        Me.LinkLabel18.Location = New System.Drawing.Point(226, 198)
        Me.LinkLabel18.Name = "LinkLabel18"
        Me.LinkLabel18.Size = New System.Drawing.Size(207, 13)
        Me.LinkLabel18.TabIndex = 21
        Me.LinkLabel18.TabStop = True
        Me.LinkLabel18.Text = "1) Warp Images && Generate mkTiles Script"
        '
        'LinkLabel19
        '
        Me.LinkLabel19.AutoSize = True
        Me.LinkLabel19.Location = New System.Drawing.Point(226, 146)
        Me.LinkLabel19.Name = "LinkLabel19"
        Me.LinkLabel19.Size = New System.Drawing.Size(208, 13)
        Me.LinkLabel19.TabIndex = 22
        Me.LinkLabel19.TabStop = True
        Me.LinkLabel19.Text = "5) Run ORTHO_CREATE in OSGEO Shell"
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Location = New System.Drawing.Point(11, 383)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(49, 13)
        Me.lblStatus.TabIndex = 23
        Me.lblStatus.Text = "<Status>"
        '
        'LinkLabel20
        '
        Me.LinkLabel20.AutoSize = True
        Me.LinkLabel20.Location = New System.Drawing.Point(12, 337)
        Me.LinkLabel20.Name = "LinkLabel20"
        Me.LinkLabel20.Size = New System.Drawing.Size(141, 13)
        Me.LinkLabel20.TabIndex = 24
        Me.LinkLabel20.TabStop = True
        Me.LinkLabel20.Text = "Extract Single Tile of Images"
        '
        'LinkLabel21
        '
        Me.LinkLabel21.AutoSize = True
        Me.LinkLabel21.Location = New System.Drawing.Point(101, 117)
        Me.LinkLabel21.Name = "LinkLabel21"
        Me.LinkLabel21.Size = New System.Drawing.Size(40, 13)
        Me.LinkLabel21.TabIndex = 25
        Me.LinkLabel21.TabStop = True
        Me.LinkLabel21.Text = "(Azure)"
        '
        'LinkLabel22
        '
        Me.LinkLabel22.AutoSize = True
        Me.LinkLabel22.Location = New System.Drawing.Point(15, 364)
        Me.LinkLabel22.Name = "LinkLabel22"
        Me.LinkLabel22.Size = New System.Drawing.Size(82, 13)
        Me.LinkLabel22.TabIndex = 26
        Me.LinkLabel22.TabStop = True
        Me.LinkLabel22.Text = "Validate Upload"
        '
        'LinkLabel23
        '
        Me.LinkLabel23.AutoSize = True
        Me.LinkLabel23.Location = New System.Drawing.Point(15, 175)
        Me.LinkLabel23.Name = "LinkLabel23"
        Me.LinkLabel23.Size = New System.Drawing.Size(135, 13)
        Me.LinkLabel23.TabIndex = 27
        Me.LinkLabel23.TabStop = True
        Me.LinkLabel23.Text = "Download TIFs From Azure"
        '
        'LinkLabel24
        '
        Me.LinkLabel24.AutoSize = True
        Me.LinkLabel24.Location = New System.Drawing.Point(226, 299)
        Me.LinkLabel24.Name = "LinkLabel24"
        Me.LinkLabel24.Size = New System.Drawing.Size(132, 13)
        Me.LinkLabel24.TabIndex = 28
        Me.LinkLabel24.TabStop = True
        Me.LinkLabel24.Text = "1) Organise GPR Datasets"
        '
        'LinkLabel25
        '
        Me.LinkLabel25.AutoSize = True
        Me.LinkLabel25.Location = New System.Drawing.Point(226, 327)
        Me.LinkLabel25.Name = "LinkLabel25"
        Me.LinkLabel25.Size = New System.Drawing.Size(131, 13)
        Me.LinkLabel25.TabIndex = 29
        Me.LinkLabel25.TabStop = True
        Me.LinkLabel25.Text = "2) Gen Tiff To Tiles Scrirpt"
        '
        'LinkLabel26
        '
        Me.LinkLabel26.AutoSize = True
        Me.LinkLabel26.Location = New System.Drawing.Point(228, 354)
        Me.LinkLabel26.Name = "LinkLabel26"
        Me.LinkLabel26.Size = New System.Drawing.Size(165, 13)
        Me.LinkLabel26.TabIndex = 30
        Me.LinkLabel26.TabStop = True
        Me.LinkLabel26.Text = "3) Run goTiff.bat in OSGEO Shell"
        '
        'LinkLabel27
        '
        Me.LinkLabel27.AutoSize = True
        Me.LinkLabel27.Location = New System.Drawing.Point(228, 408)
        Me.LinkLabel27.Name = "LinkLabel27"
        Me.LinkLabel27.Size = New System.Drawing.Size(74, 13)
        Me.LinkLabel27.TabIndex = 31
        Me.LinkLabel27.TabStop = True
        Me.LinkLabel27.Text = "5) Merge Tiles"
        '
        'LinkLabel28
        '
        Me.LinkLabel28.AutoSize = True
        Me.LinkLabel28.Location = New System.Drawing.Point(228, 383)
        Me.LinkLabel28.Name = "LinkLabel28"
        Me.LinkLabel28.Size = New System.Drawing.Size(120, 13)
        Me.LinkLabel28.TabIndex = 32
        Me.LinkLabel28.TabStop = True
        Me.LinkLabel28.Text = "4) Remove Blank PNGs"
        '
        'LinkLabel29
        '
        Me.LinkLabel29.AutoSize = True
        Me.LinkLabel29.Location = New System.Drawing.Point(364, 299)
        Me.LinkLabel29.Name = "LinkLabel29"
        Me.LinkLabel29.Size = New System.Drawing.Size(100, 13)
        Me.LinkLabel29.TabIndex = 33
        Me.LinkLabel29.TabStop = True
        Me.LinkLabel29.Text = "1) XLS to Asset JFL"
        '
        'LinkLabel30
        '
        Me.LinkLabel30.AutoSize = True
        Me.LinkLabel30.Location = New System.Drawing.Point(15, 408)
        Me.LinkLabel30.Name = "LinkLabel30"
        Me.LinkLabel30.Size = New System.Drawing.Size(70, 13)
        Me.LinkLabel30.TabIndex = 34
        Me.LinkLabel30.TabStop = True
        Me.LinkLabel30.Text = "Build E57Info"
        '
        'LinkLabel31
        '
        Me.LinkLabel31.AutoSize = True
        Me.LinkLabel31.Location = New System.Drawing.Point(15, 433)
        Me.LinkLabel31.Name = "LinkLabel31"
        Me.LinkLabel31.Size = New System.Drawing.Size(97, 13)
        Me.LinkLabel31.TabIndex = 35
        Me.LinkLabel31.TabStop = True
        Me.LinkLabel31.Text = "Fix json annotaions"
        '
        'LinkLabel32
        '
        Me.LinkLabel32.AutoSize = True
        Me.LinkLabel32.Location = New System.Drawing.Point(532, 337)
        Me.LinkLabel32.Name = "LinkLabel32"
        Me.LinkLabel32.Size = New System.Drawing.Size(94, 13)
        Me.LinkLabel32.TabIndex = 36
        Me.LinkLabel32.TabStop = True
        Me.LinkLabel32.Text = "1) MX OrthoMerge"
        '
        'frmUtils
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(968, 483)
        Me.Controls.Add(Me.LinkLabel32)
        Me.Controls.Add(Me.LinkLabel31)
        Me.Controls.Add(Me.LinkLabel30)
        Me.Controls.Add(Me.LinkLabel29)
        Me.Controls.Add(Me.LinkLabel28)
        Me.Controls.Add(Me.LinkLabel27)
        Me.Controls.Add(Me.LinkLabel26)
        Me.Controls.Add(Me.LinkLabel25)
        Me.Controls.Add(Me.LinkLabel24)
        Me.Controls.Add(Me.LinkLabel23)
        Me.Controls.Add(Me.LinkLabel22)
        Me.Controls.Add(Me.LinkLabel21)
        Me.Controls.Add(Me.LinkLabel20)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.LinkLabel19)
        Me.Controls.Add(Me.LinkLabel18)
        Me.Controls.Add(Me.LinkLabel17)
        Me.Controls.Add(Me.PanelApplySchemes)
        Me.Controls.Add(Me.LinkLabel16)
        Me.Controls.Add(Me.LinkLabel15)
        Me.Controls.Add(Me.LinkLabel14)
        Me.Controls.Add(Me.LinkLabel13)
        Me.Controls.Add(Me.LinkLabel12)
        Me.Controls.Add(Me.LinkLabel11)
        Me.Controls.Add(Me.LinkLabel10)
        Me.Controls.Add(Me.LinkLabel9)
        Me.Controls.Add(Me.LinkLabel8)
        Me.Controls.Add(Me.LinkLabel7)
        Me.Controls.Add(Me.LinkLabel6)
        Me.Controls.Add(Me.LinkLabel5)
        Me.Controls.Add(Me.LinkLabel4)
        Me.Controls.Add(Me.LinkLabel3)
        Me.Controls.Add(Me.LinkLabel2)
        Me.Controls.Add(Me.LinkLabel1)
        Me.Name = "frmUtils"
        Me.Text = "Utils"
        Me.PanelApplySchemes.ResumeLayout(False)
        Me.PanelApplySchemes.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents LinkLabel1 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel2 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel3 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel4 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel5 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel6 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel7 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel8 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel9 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel10 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel11 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel12 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel13 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel14 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel15 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel16 As System.Windows.Forms.LinkLabel
    Friend WithEvents txtRunNames As System.Windows.Forms.TextBox
    Friend WithEvents txtScheme As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents PanelApplySchemes As System.Windows.Forms.Panel
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents LinkLabel17 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel18 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel19 As System.Windows.Forms.LinkLabel
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents LinkLabel20 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel21 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel22 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel23 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel24 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel25 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel26 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel27 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel28 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel29 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel30 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel31 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel32 As System.Windows.Forms.LinkLabel

End Class
