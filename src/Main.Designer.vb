<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Main
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Main))
        Me.G_Img = New System.Windows.Forms.PictureBox()
        Me.B_Route = New System.Windows.Forms.Button()
        Me.N_thick = New System.Windows.Forms.NumericUpDown()
        Me.T_File = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.B_FileGen = New System.Windows.Forms.Button()
        CType(Me.G_Img, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.N_thick, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'G_Img
        '
        Me.G_Img.BackColor = System.Drawing.Color.White
        Me.G_Img.Location = New System.Drawing.Point(26, 138)
        Me.G_Img.Name = "G_Img"
        Me.G_Img.Size = New System.Drawing.Size(Main.GRAF, Main.GRAF)
        Me.G_Img.TabIndex = 1
        Me.G_Img.TabStop = False
        '
        'B_Route
        '
        Me.B_Route.Location = New System.Drawing.Point(26, 70)
        Me.B_Route.Name = "B_Route"
        Me.B_Route.Size = New System.Drawing.Size(151, 48)
        Me.B_Route.TabIndex = 2
        Me.B_Route.Text = "Route berechnen"
        Me.B_Route.UseVisualStyleBackColor = True
        '
        'N_thick
        '
        Me.N_thick.DecimalPlaces = 1
        Me.N_thick.Increment = New Decimal(New Integer() {1, 0, 0, 65536})
        Me.N_thick.Location = New System.Drawing.Point(231, 98)
        Me.N_thick.Maximum = New Decimal(New Integer() {5, 0, 0, 0})
        Me.N_thick.Name = "N_thick"
        Me.N_thick.Size = New System.Drawing.Size(73, 20)
        Me.N_thick.TabIndex = 9
        Me.N_thick.Value = New Decimal(New Integer() {15, 0, 0, 65536})
        '
        'T_File
        '
        Me.T_File.Location = New System.Drawing.Point(26, 34)
        Me.T_File.Name = "T_File"
        Me.T_File.Size = New System.Drawing.Size(Main.GRAF, 20)
        Me.T_File.TabIndex = 11
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(23, 18)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(131, 13)
        Me.Label2.TabIndex = 12
        Me.Label2.Text = "Drillfile (EXCELLON) laden"
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(228, 82)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(74, 13)
        Me.Label3.TabIndex = 13
        Me.Label3.Text = "Platinenstärke"
        '
        'B_FileGen
        '
        Me.B_FileGen.Location = New System.Drawing.Point(375, 70)
        Me.B_FileGen.Name = "B_FileGen"
        Me.B_FileGen.Size = New System.Drawing.Size(151, 48)
        Me.B_FileGen.TabIndex = 14
        Me.B_FileGen.Text = "Fraesfile erzeugen"
        Me.B_FileGen.UseVisualStyleBackColor = True
        '
        'Main
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(556, 649)
        Me.Controls.Add(Me.B_FileGen)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.T_File)
        Me.Controls.Add(Me.N_thick)
        Me.Controls.Add(Me.B_Route)
        Me.Controls.Add(Me.G_Img)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Main"
        Me.Text = "Bohrautomat"
        CType(Me.G_Img, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.N_thick, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents G_Img As System.Windows.Forms.PictureBox
    Friend WithEvents B_Route As System.Windows.Forms.Button
    Friend WithEvents N_thick As System.Windows.Forms.NumericUpDown
    Friend WithEvents T_File As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents B_FileGen As System.Windows.Forms.Button

End Class
