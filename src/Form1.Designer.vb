<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Button_Wczytaj = New System.Windows.Forms.Button()
        Me.Button_Zapisz = New System.Windows.Forms.Button()
        Me.ComboBox_Bazy_Wielofirmowosc = New System.Windows.Forms.ComboBox()
        Me.CheckBox_GrupujParagon = New System.Windows.Forms.CheckBox()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.TSL_Status = New System.Windows.Forms.ToolStripStatusLabel()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Button_Wczytaj
        '
        Me.Button_Wczytaj.Location = New System.Drawing.Point(12, 12)
        Me.Button_Wczytaj.Name = "Button_Wczytaj"
        Me.Button_Wczytaj.Size = New System.Drawing.Size(120, 25)
        Me.Button_Wczytaj.Text = "Wczytaj plik..."
        '
        'Button_Zapisz
        '
        Me.Button_Zapisz.Enabled = False
        Me.Button_Zapisz.Location = New System.Drawing.Point(138, 12)
        Me.Button_Zapisz.Name = "Button_Zapisz"
        Me.Button_Zapisz.Size = New System.Drawing.Size(120, 25)
        Me.Button_Zapisz.Text = "Zapisz do Optimy"
        '
        'ComboBox_Bazy_Wielofirmowosc
        '
        Me.ComboBox_Bazy_Wielofirmowosc.Location = New System.Drawing.Point(264, 14)
        Me.ComboBox_Bazy_Wielofirmowosc.Name = "ComboBox_Bazy_Wielofirmowosc"
        Me.ComboBox_Bazy_Wielofirmowosc.Size = New System.Drawing.Size(200, 21)
        '
        'CheckBox_GrupujParagon
        '
        Me.CheckBox_GrupujParagon.Location = New System.Drawing.Point(470, 12)
        Me.CheckBox_GrupujParagon.Name = "CheckBox_GrupujParagon"
        Me.CheckBox_GrupujParagon.Size = New System.Drawing.Size(160, 25)
        Me.CheckBox_GrupujParagon.Text = "Grupuj paragony"
        '
        'DataGridView1
        '
        Me.DataGridView1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DataGridView1.AllowUserToAddRows = False
        Me.DataGridView1.Location = New System.Drawing.Point(12, 43)
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.ReadOnly = True
        Me.DataGridView1.Size = New System.Drawing.Size(760, 384)
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSL_Status})
        Me.StatusStrip1.Name = "StatusStrip1"
        '
        'TSL_Status
        '
        Me.TSL_Status.Name = "TSL_Status"
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.Filter = "Rejestr sprzedaży (*.xls;*.xlsx;*.csv)|*.xls;*.xlsx;*.csv"
        '
        'Form1
        '
        Me.ClientSize = New System.Drawing.Size(784, 461)
        Me.Controls.Add(Me.Button_Wczytaj)
        Me.Controls.Add(Me.Button_Zapisz)
        Me.Controls.Add(Me.ComboBox_Bazy_Wielofirmowosc)
        Me.Controls.Add(Me.CheckBox_GrupujParagon)
        Me.Controls.Add(Me.DataGridView1)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Name = "Form1"
        Me.Text = "JK Import VAT XLS 6"
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Button_Wczytaj As System.Windows.Forms.Button
    Friend WithEvents Button_Zapisz As System.Windows.Forms.Button
    Friend WithEvents ComboBox_Bazy_Wielofirmowosc As System.Windows.Forms.ComboBox
    Friend WithEvents CheckBox_GrupujParagon As System.Windows.Forms.CheckBox
    Friend WithEvents DataGridView1 As System.Windows.Forms.DataGridView
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents TSL_Status As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
End Class
