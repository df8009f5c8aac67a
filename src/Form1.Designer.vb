<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.ipv4_avail_address = New System.Windows.Forms.ComboBox()
        Me.nic_combobox = New System.Windows.Forms.ComboBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.join_network = New System.Windows.Forms.Button()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.IpColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DnsColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.sourcecount = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.HwidColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.devicever = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.filename = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.devicecountlabel = New System.Windows.Forms.Label()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CloseToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EditToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RefreshNetworkAdaptersToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ClearListBoxToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ListBox1 = New System.Windows.Forms.ListBox()
        Me.Panel1.SuspendLayout()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel2.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ipv4_avail_address
        '
        Me.ipv4_avail_address.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ipv4_avail_address.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.ipv4_avail_address.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ipv4_avail_address.FormattingEnabled = True
        Me.ipv4_avail_address.Location = New System.Drawing.Point(12, 49)
        Me.ipv4_avail_address.Name = "ipv4_avail_address"
        Me.ipv4_avail_address.Size = New System.Drawing.Size(182, 25)
        Me.ipv4_avail_address.TabIndex = 22
        '
        'nic_combobox
        '
        Me.nic_combobox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.nic_combobox.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.nic_combobox.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.nic_combobox.FormattingEnabled = True
        Me.nic_combobox.Location = New System.Drawing.Point(12, 18)
        Me.nic_combobox.Name = "nic_combobox"
        Me.nic_combobox.Size = New System.Drawing.Size(182, 25)
        Me.nic_combobox.TabIndex = 21
        '
        'Panel1
        '
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.nic_combobox)
        Me.Panel1.Controls.Add(Me.ipv4_avail_address)
        Me.Panel1.Location = New System.Drawing.Point(12, 38)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(212, 95)
        Me.Panel1.TabIndex = 23
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(20, 31)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(85, 13)
        Me.Label1.TabIndex = 24
        Me.Label1.Text = "Network Binding"
        '
        'join_network
        '
        Me.join_network.Location = New System.Drawing.Point(231, 38)
        Me.join_network.Name = "join_network"
        Me.join_network.Size = New System.Drawing.Size(75, 95)
        Me.join_network.TabIndex = 25
        Me.join_network.Text = "SCAN"
        Me.join_network.UseVisualStyleBackColor = True
        '
        'DataGridView1
        '
        Me.DataGridView1.AllowUserToAddRows = False
        Me.DataGridView1.AllowUserToDeleteRows = False
        Me.DataGridView1.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.AllCells
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView1.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.IpColumn, Me.DnsColumn, Me.sourcecount, Me.HwidColumn, Me.devicever, Me.filename})
        Me.DataGridView1.Location = New System.Drawing.Point(12, 149)
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.Size = New System.Drawing.Size(601, 453)
        Me.DataGridView1.TabIndex = 26
        '
        'IpColumn
        '
        Me.IpColumn.HeaderText = "IP"
        Me.IpColumn.Name = "ip"
        Me.IpColumn.Width = 42
        '
        'DnsColumn
        '
        Me.DnsColumn.HeaderText = "DNS"
        Me.DnsColumn.Name = "dns"
        Me.DnsColumn.Width = 55
        '
        'sourcecount
        '
        Me.sourcecount.HeaderText = "Sources"
        Me.sourcecount.Name = "sourcecount"
        Me.sourcecount.Width = 71
        '
        'HwidColumn
        '
        Me.HwidColumn.HeaderText = "hwid"
        Me.HwidColumn.Name = "hwid"
        Me.HwidColumn.Visible = False
        Me.HwidColumn.Width = 54
        '
        'devicever
        '
        Me.devicever.HeaderText = "VER"
        Me.devicever.Name = "devicever"
        Me.devicever.Width = 54
        '
        'filename
        '
        Me.filename.HeaderText = "Output File"
        Me.filename.Name = "filename"
        Me.filename.Width = 83
        '
        'devicecountlabel
        '
        Me.devicecountlabel.AutoSize = True
        Me.devicecountlabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.devicecountlabel.Location = New System.Drawing.Point(12, 620)
        Me.devicecountlabel.Name = "devicecountlabel"
        Me.devicecountlabel.Size = New System.Drawing.Size(68, 16)
        Me.devicecountlabel.TabIndex = 27
        Me.devicecountlabel.Text = "0 Devices"
        '
        'Panel2
        '
        Me.Panel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel2.Controls.Add(Me.Label3)
        Me.Panel2.Controls.Add(Me.Button1)
        Me.Panel2.Controls.Add(Me.TextBox1)
        Me.Panel2.Location = New System.Drawing.Point(312, 38)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(303, 95)
        Me.Panel2.TabIndex = 24
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(6, 58)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(152, 16)
        Me.Label3.TabIndex = 30
        Me.Label3.Text = "0 Device Configs Saved"
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(215, 18)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 20)
        Me.Button1.TabIndex = 29
        Me.Button1.Text = "Browse"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(9, 18)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.ReadOnly = True
        Me.TextBox1.Size = New System.Drawing.Size(200, 20)
        Me.TextBox1.TabIndex = 0
        Me.TextBox1.Text = "c:\temp\vdmprobe"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(319, 31)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(77, 13)
        Me.Label2.TabIndex = 28
        Me.Label2.Text = "Config Outputs"
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.EditToolStripMenuItem, Me.HelpToolStripMenuItem, Me.AboutToolStripMenuItem})
        Me.MenuStrip1.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(1273, 24)
        Me.MenuStrip1.TabIndex = 29
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CloseToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(37, 20)
        Me.FileToolStripMenuItem.Text = "File"
        '
        'CloseToolStripMenuItem
        '
        Me.CloseToolStripMenuItem.Name = "CloseToolStripMenuItem"
        Me.CloseToolStripMenuItem.Size = New System.Drawing.Size(103, 22)
        Me.CloseToolStripMenuItem.Text = "Close"
        '
        'EditToolStripMenuItem
        '
        Me.EditToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.RefreshNetworkAdaptersToolStripMenuItem, Me.ClearListBoxToolStripMenuItem})
        Me.EditToolStripMenuItem.Name = "EditToolStripMenuItem"
        Me.EditToolStripMenuItem.Size = New System.Drawing.Size(39, 20)
        Me.EditToolStripMenuItem.Text = "Edit"
        '
        'RefreshNetworkAdaptersToolStripMenuItem
        '
        Me.RefreshNetworkAdaptersToolStripMenuItem.Name = "RefreshNetworkAdaptersToolStripMenuItem"
        Me.RefreshNetworkAdaptersToolStripMenuItem.Size = New System.Drawing.Size(211, 22)
        Me.RefreshNetworkAdaptersToolStripMenuItem.Text = "Refresh Network Adapters"
        '
        'ClearListBoxToolStripMenuItem
        '
        Me.ClearListBoxToolStripMenuItem.Name = "ClearListBoxToolStripMenuItem"
        Me.ClearListBoxToolStripMenuItem.Size = New System.Drawing.Size(211, 22)
        Me.ClearListBoxToolStripMenuItem.Text = "Clear ListBox"
        '
        'HelpToolStripMenuItem
        '
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        Me.HelpToolStripMenuItem.Size = New System.Drawing.Size(44, 20)
        Me.HelpToolStripMenuItem.Text = "Help"
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(52, 20)
        Me.AboutToolStripMenuItem.Text = "About"
        '
        'ListBox1
        '
        Me.ListBox1.FormattingEnabled = True
        Me.ListBox1.Location = New System.Drawing.Point(620, 149)
        Me.ListBox1.Name = "ListBox1"
        Me.ListBox1.Size = New System.Drawing.Size(616, 459)
        Me.ListBox1.TabIndex = 30
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1273, 650)
        Me.Controls.Add(Me.ListBox1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.devicecountlabel)
        Me.Controls.Add(Me.DataGridView1)
        Me.Controls.Add(Me.join_network)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.Text = "Virtual Device Manger Probe"
        Me.Panel1.ResumeLayout(False)
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ipv4_avail_address As ComboBox
    Friend WithEvents nic_combobox As ComboBox
    Friend WithEvents Panel1 As Panel
    Friend WithEvents Label1 As Label
    Friend WithEvents join_network As Button
    Friend WithEvents DataGridView1 As DataGridView
    Friend WithEvents devicecountlabel As Label
    Friend WithEvents Panel2 As Panel
    Friend WithEvents Label2 As Label
    Friend WithEvents Button1 As Button
    Friend WithEvents TextBox1 As TextBox
    Friend WithEvents FolderBrowserDialog1 As FolderBrowserDialog
    Friend WithEvents IpColumn As DataGridViewTextBoxColumn
    Friend WithEvents DnsColumn As DataGridViewTextBoxColumn
    Friend WithEvents sourcecount As DataGridViewTextBoxColumn
    Friend WithEvents HwidColumn As DataGridViewTextBoxColumn
    Friend WithEvents devicever As DataGridViewTextBoxColumn
    Friend WithEvents filename As DataGridViewTextBoxColumn
    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents FileToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CloseToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents AboutToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents Label3 As Label
    Friend WithEvents HelpToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents EditToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents RefreshNetworkAdaptersToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ListBox1 As ListBox
    Friend WithEvents ClearListBoxToolStripMenuItem As ToolStripMenuItem
End Class
