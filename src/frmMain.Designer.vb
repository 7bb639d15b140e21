<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.btnGenerateViewTSeries = New System.Windows.Forms.Button()
        Me.txtLineScanXML = New System.Windows.Forms.TextBox()
        Me.lblLineScanXML = New System.Windows.Forms.Label()
        Me.lblUsage = New System.Windows.Forms.Label()
        Me.btnLineScanXML = New System.Windows.Forms.Button()
        Me.btnTSeriesXML = New System.Windows.Forms.Button()
        Me.lblTSeriesXML = New System.Windows.Forms.Label()
        Me.txtTSeriesXML = New System.Windows.Forms.TextBox()
        Me.btnPrairieViewExecutablePath = New System.Windows.Forms.Button()
        Me.lblPrairieViewExecutablePath = New System.Windows.Forms.Label()
        Me.txtPrairieViewExecutablePath = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'btnGenerateViewTSeries
        '
        Me.btnGenerateViewTSeries.Location = New System.Drawing.Point(409, 106)
        Me.btnGenerateViewTSeries.Name = "btnGenerateViewTSeries"
        Me.btnGenerateViewTSeries.Size = New System.Drawing.Size(130, 20)
        Me.btnGenerateViewTSeries.TabIndex = 0
        Me.btnGenerateViewTSeries.Text = "Generate/View T-Series"
        Me.btnGenerateViewTSeries.UseVisualStyleBackColor = True
        '
        'txtLineScanXML
        '
        Me.txtLineScanXML.Location = New System.Drawing.Point(135, 28)
        Me.txtLineScanXML.Name = "txtLineScanXML"
        Me.txtLineScanXML.ReadOnly = True
        Me.txtLineScanXML.Size = New System.Drawing.Size(380, 20)
        Me.txtLineScanXML.TabIndex = 1
        Me.txtLineScanXML.Text = "Select a file -->"
        '
        'lblLineScanXML
        '
        Me.lblLineScanXML.AutoSize = True
        Me.lblLineScanXML.Location = New System.Drawing.Point(12, 31)
        Me.lblLineScanXML.Name = "lblLineScanXML"
        Me.lblLineScanXML.Size = New System.Drawing.Size(117, 13)
        Me.lblLineScanXML.TabIndex = 2
        Me.lblLineScanXML.Text = "Source Line Scan XML"
        '
        'lblUsage
        '
        Me.lblUsage.AutoSize = True
        Me.lblUsage.Location = New System.Drawing.Point(12, 9)
        Me.lblUsage.Name = "lblUsage"
        Me.lblUsage.Size = New System.Drawing.Size(527, 13)
        Me.lblUsage.TabIndex = 3
        Me.lblUsage.Text = "Usage: SpiralViewer.exe ""Source Line Scan XML"" ""Destination T-Series XML"" ""Prai" & _
            "rie View Executable Path"""
        '
        'btnLineScanXML
        '
        Me.btnLineScanXML.Location = New System.Drawing.Point(515, 28)
        Me.btnLineScanXML.Name = "btnLineScanXML"
        Me.btnLineScanXML.Size = New System.Drawing.Size(24, 20)
        Me.btnLineScanXML.TabIndex = 4
        Me.btnLineScanXML.Text = "..."
        Me.btnLineScanXML.UseVisualStyleBackColor = True
        '
        'btnTSeriesXML
        '
        Me.btnTSeriesXML.Location = New System.Drawing.Point(515, 54)
        Me.btnTSeriesXML.Name = "btnTSeriesXML"
        Me.btnTSeriesXML.Size = New System.Drawing.Size(24, 20)
        Me.btnTSeriesXML.TabIndex = 7
        Me.btnTSeriesXML.Text = "..."
        Me.btnTSeriesXML.UseVisualStyleBackColor = True
        '
        'lblTSeriesXML
        '
        Me.lblTSeriesXML.AutoSize = True
        Me.lblTSeriesXML.Location = New System.Drawing.Point(12, 57)
        Me.lblTSeriesXML.Name = "lblTSeriesXML"
        Me.lblTSeriesXML.Size = New System.Drawing.Size(127, 13)
        Me.lblTSeriesXML.TabIndex = 6
        Me.lblTSeriesXML.Text = "Destination T-Series XML"
        '
        'txtTSeriesXML
        '
        Me.txtTSeriesXML.Location = New System.Drawing.Point(145, 54)
        Me.txtTSeriesXML.Name = "txtTSeriesXML"
        Me.txtTSeriesXML.ReadOnly = True
        Me.txtTSeriesXML.Size = New System.Drawing.Size(370, 20)
        Me.txtTSeriesXML.TabIndex = 5
        Me.txtTSeriesXML.Text = "Select a file -->"
        '
        'btnPrairieViewExecutablePath
        '
        Me.btnPrairieViewExecutablePath.Location = New System.Drawing.Point(515, 80)
        Me.btnPrairieViewExecutablePath.Name = "btnPrairieViewExecutablePath"
        Me.btnPrairieViewExecutablePath.Size = New System.Drawing.Size(24, 20)
        Me.btnPrairieViewExecutablePath.TabIndex = 10
        Me.btnPrairieViewExecutablePath.Text = "..."
        Me.btnPrairieViewExecutablePath.UseVisualStyleBackColor = True
        '
        'lblPrairieViewExecutablePath
        '
        Me.lblPrairieViewExecutablePath.AutoSize = True
        Me.lblPrairieViewExecutablePath.Location = New System.Drawing.Point(12, 83)
        Me.lblPrairieViewExecutablePath.Name = "lblPrairieViewExecutablePath"
        Me.lblPrairieViewExecutablePath.Size = New System.Drawing.Size(143, 13)
        Me.lblPrairieViewExecutablePath.TabIndex = 9
        Me.lblPrairieViewExecutablePath.Text = "Prairie View Executable Path"
        '
        'txtPrairieViewExecutablePath
        '
        Me.txtPrairieViewExecutablePath.Location = New System.Drawing.Point(161, 80)
        Me.txtPrairieViewExecutablePath.Name = "txtPrairieViewExecutablePath"
        Me.txtPrairieViewExecutablePath.ReadOnly = True
        Me.txtPrairieViewExecutablePath.Size = New System.Drawing.Size(354, 20)
        Me.txtPrairieViewExecutablePath.TabIndex = 8
        Me.txtPrairieViewExecutablePath.Text = "C:\Program Files\Prairie\Prairie View\Prairie View.exe"
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(551, 134)
        Me.Controls.Add(Me.btnPrairieViewExecutablePath)
        Me.Controls.Add(Me.lblPrairieViewExecutablePath)
        Me.Controls.Add(Me.txtPrairieViewExecutablePath)
        Me.Controls.Add(Me.btnTSeriesXML)
        Me.Controls.Add(Me.lblTSeriesXML)
        Me.Controls.Add(Me.txtTSeriesXML)
        Me.Controls.Add(Me.btnLineScanXML)
        Me.Controls.Add(Me.lblUsage)
        Me.Controls.Add(Me.lblLineScanXML)
        Me.Controls.Add(Me.txtLineScanXML)
        Me.Controls.Add(Me.btnGenerateViewTSeries)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.Text = "Spiral View"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnGenerateViewTSeries As System.Windows.Forms.Button
    Friend WithEvents txtLineScanXML As System.Windows.Forms.TextBox
    Friend WithEvents lblLineScanXML As System.Windows.Forms.Label
    Friend WithEvents lblUsage As System.Windows.Forms.Label
    Friend WithEvents btnLineScanXML As System.Windows.Forms.Button
    Friend WithEvents btnTSeriesXML As System.Windows.Forms.Button
    Friend WithEvents lblTSeriesXML As System.Windows.Forms.Label
    Friend WithEvents txtTSeriesXML As System.Windows.Forms.TextBox
    Friend WithEvents btnPrairieViewExecutablePath As System.Windows.Forms.Button
    Friend WithEvents lblPrairieViewExecutablePath As System.Windows.Forms.Label
    Friend WithEvents txtPrairieViewExecutablePath As System.Windows.Forms.TextBox

End Class
