<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class formADGroup
    Inherits System.Windows.Forms.UserControl

    'UserControl1 overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.DirectorySearcher1 = New System.DirectoryServices.DirectorySearcher
        Me.lblImport = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.txtPassword = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.txtUsername = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.cboDomain = New System.Windows.Forms.ComboBox
        Me.lblGroup = New System.Windows.Forms.Label
        Me.txtGroup = New System.Windows.Forms.TextBox
        Me.btnBrowseDomain = New System.Windows.Forms.Button
        Me.pnlBrowse = New System.Windows.Forms.Panel
        Me.btnHideBrowse = New System.Windows.Forms.Button
        Me.lblConnect = New System.Windows.Forms.Label
        Me.lblCount = New System.Windows.Forms.Label
        Me.lblFilterDesc = New System.Windows.Forms.Label
        Me.txtFilter = New System.Windows.Forms.TextBox
        Me.lblFilter = New System.Windows.Forms.Label
        Me.cboGroups = New System.Windows.Forms.ComboBox
        Me.lblGroups = New System.Windows.Forms.Label
        Me.btnConnect = New System.Windows.Forms.Button
        Me.GroupBox4 = New System.Windows.Forms.GroupBox
        Me.dataGridViewSearchResults = New System.Windows.Forms.DataGridView
        Me.pnlBrowse.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        CType(Me.dataGridViewSearchResults, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'DirectorySearcher1
        '
        Me.DirectorySearcher1.Asynchronous = True
        Me.DirectorySearcher1.ClientTimeout = System.TimeSpan.Parse("-00:00:01")
        Me.DirectorySearcher1.ServerPageTimeLimit = System.TimeSpan.Parse("-00:00:01")
        Me.DirectorySearcher1.ServerTimeLimit = System.TimeSpan.Parse("-00:00:01")
        '
        'lblImport
        '
        Me.lblImport.AutoSize = True
        Me.lblImport.Location = New System.Drawing.Point(344, 520)
        Me.lblImport.Name = "lblImport"
        Me.lblImport.Size = New System.Drawing.Size(0, 13)
        Me.lblImport.TabIndex = 17
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(1, 57)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(53, 13)
        Me.Label3.TabIndex = 30
        Me.Label3.Text = "Password"
        '
        'txtPassword
        '
        Me.txtPassword.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPassword.Location = New System.Drawing.Point(122, 54)
        Me.txtPassword.MaxLength = 127
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New System.Drawing.Size(505, 21)
        Me.txtPassword.TabIndex = 29
        Me.txtPassword.UseSystemPasswordChar = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(1, 30)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(55, 13)
        Me.Label2.TabIndex = 28
        Me.Label2.Text = "Username"
        '
        'txtUsername
        '
        Me.txtUsername.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtUsername.Location = New System.Drawing.Point(122, 27)
        Me.txtUsername.MaxLength = 255
        Me.txtUsername.Name = "txtUsername"
        Me.txtUsername.Size = New System.Drawing.Size(505, 21)
        Me.txtUsername.TabIndex = 27
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(1, 3)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(42, 13)
        Me.Label1.TabIndex = 26
        Me.Label1.Text = "Domain"
        '
        'cboDomain
        '
        Me.cboDomain.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboDomain.FormattingEnabled = True
        Me.cboDomain.Location = New System.Drawing.Point(122, 0)
        Me.cboDomain.MaxLength = 255
        Me.cboDomain.Name = "cboDomain"
        Me.cboDomain.Size = New System.Drawing.Size(505, 21)
        Me.cboDomain.TabIndex = 32
        '
        'lblGroup
        '
        Me.lblGroup.AutoSize = True
        Me.lblGroup.Location = New System.Drawing.Point(1, 89)
        Me.lblGroup.Name = "lblGroup"
        Me.lblGroup.Size = New System.Drawing.Size(36, 13)
        Me.lblGroup.TabIndex = 34
        Me.lblGroup.Text = "Group"
        '
        'txtGroup
        '
        Me.txtGroup.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtGroup.Location = New System.Drawing.Point(122, 86)
        Me.txtGroup.Name = "txtGroup"
        Me.txtGroup.Size = New System.Drawing.Size(468, 21)
        Me.txtGroup.TabIndex = 35
        '
        'btnBrowseDomain
        '
        Me.btnBrowseDomain.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnBrowseDomain.Location = New System.Drawing.Point(596, 86)
        Me.btnBrowseDomain.Name = "btnBrowseDomain"
        Me.btnBrowseDomain.Size = New System.Drawing.Size(31, 23)
        Me.btnBrowseDomain.TabIndex = 36
        Me.btnBrowseDomain.Text = "..."
        Me.btnBrowseDomain.UseVisualStyleBackColor = True
        '
        'pnlBrowse
        '
        Me.pnlBrowse.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlBrowse.Controls.Add(Me.btnHideBrowse)
        Me.pnlBrowse.Controls.Add(Me.lblConnect)
        Me.pnlBrowse.Controls.Add(Me.lblCount)
        Me.pnlBrowse.Controls.Add(Me.lblFilterDesc)
        Me.pnlBrowse.Controls.Add(Me.txtFilter)
        Me.pnlBrowse.Controls.Add(Me.lblFilter)
        Me.pnlBrowse.Controls.Add(Me.cboGroups)
        Me.pnlBrowse.Controls.Add(Me.lblGroups)
        Me.pnlBrowse.Controls.Add(Me.btnConnect)
        Me.pnlBrowse.Controls.Add(Me.GroupBox4)
        Me.pnlBrowse.Location = New System.Drawing.Point(0, 81)
        Me.pnlBrowse.Name = "pnlBrowse"
        Me.pnlBrowse.Size = New System.Drawing.Size(636, 249)
        Me.pnlBrowse.TabIndex = 48
        '
        'btnHideBrowse
        '
        Me.btnHideBrowse.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnHideBrowse.Location = New System.Drawing.Point(596, 6)
        Me.btnHideBrowse.Name = "btnHideBrowse"
        Me.btnHideBrowse.Size = New System.Drawing.Size(31, 23)
        Me.btnHideBrowse.TabIndex = 57
        Me.btnHideBrowse.Text = "^"
        Me.btnHideBrowse.UseVisualStyleBackColor = True
        '
        'lblConnect
        '
        Me.lblConnect.AutoSize = True
        Me.lblConnect.Location = New System.Drawing.Point(119, 38)
        Me.lblConnect.Name = "lblConnect"
        Me.lblConnect.Size = New System.Drawing.Size(161, 13)
        Me.lblConnect.TabIndex = 56
        Me.lblConnect.Text = "Test connection and find groups"
        '
        'lblCount
        '
        Me.lblCount.AutoSize = True
        Me.lblCount.ForeColor = System.Drawing.SystemColors.AppWorkspace
        Me.lblCount.Location = New System.Drawing.Point(340, 135)
        Me.lblCount.Name = "lblCount"
        Me.lblCount.Size = New System.Drawing.Size(0, 13)
        Me.lblCount.TabIndex = 55
        '
        'lblFilterDesc
        '
        Me.lblFilterDesc.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblFilterDesc.AutoSize = True
        Me.lblFilterDesc.Location = New System.Drawing.Point(327, 9)
        Me.lblFilterDesc.Name = "lblFilterDesc"
        Me.lblFilterDesc.Size = New System.Drawing.Size(192, 13)
        Me.lblFilterDesc.TabIndex = 54
        Me.lblFilterDesc.Text = "Wild card (*) appended if not specified"
        '
        'txtFilter
        '
        Me.txtFilter.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtFilter.Location = New System.Drawing.Point(122, 6)
        Me.txtFilter.MaxLength = 255
        Me.txtFilter.Name = "txtFilter"
        Me.txtFilter.Size = New System.Drawing.Size(185, 21)
        Me.txtFilter.TabIndex = 53
        '
        'lblFilter
        '
        Me.lblFilter.AutoSize = True
        Me.lblFilter.Location = New System.Drawing.Point(3, 9)
        Me.lblFilter.Name = "lblFilter"
        Me.lblFilter.Size = New System.Drawing.Size(90, 13)
        Me.lblFilter.TabIndex = 52
        Me.lblFilter.Text = "Group name filter"
        '
        'cboGroups
        '
        Me.cboGroups.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboGroups.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.cboGroups.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.cboGroups.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboGroups.Enabled = False
        Me.cboGroups.FormattingEnabled = True
        Me.cboGroups.Location = New System.Drawing.Point(122, 60)
        Me.cboGroups.MaxLength = 255
        Me.cboGroups.Name = "cboGroups"
        Me.cboGroups.Size = New System.Drawing.Size(505, 21)
        Me.cboGroups.TabIndex = 51
        '
        'lblGroups
        '
        Me.lblGroups.AutoSize = True
        Me.lblGroups.Location = New System.Drawing.Point(3, 63)
        Me.lblGroups.Name = "lblGroups"
        Me.lblGroups.Size = New System.Drawing.Size(36, 13)
        Me.lblGroups.TabIndex = 50
        Me.lblGroups.Text = "Group"
        '
        'btnConnect
        '
        Me.btnConnect.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnConnect.Location = New System.Drawing.Point(552, 35)
        Me.btnConnect.Name = "btnConnect"
        Me.btnConnect.Size = New System.Drawing.Size(75, 23)
        Me.btnConnect.TabIndex = 49
        Me.btnConnect.Text = "Connect"
        Me.btnConnect.UseVisualStyleBackColor = True
        '
        'GroupBox4
        '
        Me.GroupBox4.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox4.Controls.Add(Me.dataGridViewSearchResults)
        Me.GroupBox4.Location = New System.Drawing.Point(122, 87)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(505, 159)
        Me.GroupBox4.TabIndex = 48
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Users in group"
        '
        'dataGridViewSearchResults
        '
        Me.dataGridViewSearchResults.AllowUserToAddRows = False
        Me.dataGridViewSearchResults.AllowUserToDeleteRows = False
        Me.dataGridViewSearchResults.AllowUserToResizeRows = False
        Me.dataGridViewSearchResults.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dataGridViewSearchResults.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dataGridViewSearchResults.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.dataGridViewSearchResults.Enabled = False
        Me.dataGridViewSearchResults.Location = New System.Drawing.Point(3, 20)
        Me.dataGridViewSearchResults.Name = "dataGridViewSearchResults"
        Me.dataGridViewSearchResults.ReadOnly = True
        Me.dataGridViewSearchResults.RowHeadersVisible = False
        Me.dataGridViewSearchResults.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dataGridViewSearchResults.Size = New System.Drawing.Size(499, 136)
        Me.dataGridViewSearchResults.TabIndex = 6
        '
        'formADGroup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.pnlBrowse)
        Me.Controls.Add(Me.btnBrowseDomain)
        Me.Controls.Add(Me.txtGroup)
        Me.Controls.Add(Me.lblGroup)
        Me.Controls.Add(Me.cboDomain)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtUsername)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblImport)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Name = "formADGroup"
        Me.Size = New System.Drawing.Size(643, 333)
        Me.pnlBrowse.ResumeLayout(False)
        Me.pnlBrowse.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        CType(Me.dataGridViewSearchResults, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents DirectorySearcher1 As System.DirectoryServices.DirectorySearcher
    Friend WithEvents lblImport As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Public WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Public WithEvents txtUsername As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cboDomain As System.Windows.Forms.ComboBox
    Friend WithEvents lblGroup As System.Windows.Forms.Label
    Friend WithEvents txtGroup As System.Windows.Forms.TextBox
    Friend WithEvents btnBrowseDomain As System.Windows.Forms.Button
    Friend WithEvents pnlBrowse As System.Windows.Forms.Panel
    Friend WithEvents btnHideBrowse As System.Windows.Forms.Button
    Friend WithEvents lblConnect As System.Windows.Forms.Label
    Friend WithEvents lblCount As System.Windows.Forms.Label
    Friend WithEvents lblFilterDesc As System.Windows.Forms.Label
    Public WithEvents txtFilter As System.Windows.Forms.TextBox
    Friend WithEvents lblFilter As System.Windows.Forms.Label
    Friend WithEvents cboGroups As System.Windows.Forms.ComboBox
    Friend WithEvents lblGroups As System.Windows.Forms.Label
    Friend WithEvents btnConnect As System.Windows.Forms.Button
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents dataGridViewSearchResults As System.Windows.Forms.DataGridView

End Class
