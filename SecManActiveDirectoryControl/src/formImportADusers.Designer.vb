Partial Class formImportADusers
  Inherits System.Windows.Forms.UserControl

  'UserControl overrides dispose to clean up the component list.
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
    Me.btnConnect = New System.Windows.Forms.Button
    Me.dataGridViewSearchResults = New System.Windows.Forms.DataGridView
    Me.Label9 = New System.Windows.Forms.Label
    Me.dataGridViewUsersToImport = New System.Windows.Forms.DataGridView
    Me.txtGroups = New System.Windows.Forms.ComboBox
    Me.GroupBox3 = New System.Windows.Forms.GroupBox
    Me.GroupBox4 = New System.Windows.Forms.GroupBox
    Me.lblImport = New System.Windows.Forms.Label
    Me.btnRemoveAll = New System.Windows.Forms.Button
    Me.btnRemove = New System.Windows.Forms.Button
    Me.btnAddAll = New System.Windows.Forms.Button
    Me.btnAdd = New System.Windows.Forms.Button
    Me.Panel1 = New System.Windows.Forms.Panel
    Me.lblCount = New System.Windows.Forms.Label
    Me.lblInitialCount = New System.Windows.Forms.Label
    Me.gbFilter = New System.Windows.Forms.GroupBox
    Me.lblFilterDesc = New System.Windows.Forms.Label
    Me.lblFilter = New System.Windows.Forms.Label
    Me.txtFilter = New System.Windows.Forms.TextBox
    Me.gbDomain = New System.Windows.Forms.GroupBox
    Me.Label3 = New System.Windows.Forms.Label
    Me.txtPassword = New System.Windows.Forms.TextBox
    Me.Label2 = New System.Windows.Forms.Label
    Me.txtUsername = New System.Windows.Forms.TextBox
    Me.Label1 = New System.Windows.Forms.Label
    Me.txtDomain = New System.Windows.Forms.TextBox
    Me.txtSecurityManagerGroup = New System.Windows.Forms.ComboBox
    Me.chkImportToGroup = New System.Windows.Forms.CheckBox
    CType(Me.dataGridViewSearchResults, System.ComponentModel.ISupportInitialize).BeginInit()
    CType(Me.dataGridViewUsersToImport, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.GroupBox3.SuspendLayout()
    Me.GroupBox4.SuspendLayout()
    Me.Panel1.SuspendLayout()
    Me.gbFilter.SuspendLayout()
    Me.gbDomain.SuspendLayout()
    Me.SuspendLayout()
    '
    'DirectorySearcher1
    '
    Me.DirectorySearcher1.Asynchronous = True
    Me.DirectorySearcher1.ClientTimeout = System.TimeSpan.Parse("-00:00:01")
    Me.DirectorySearcher1.ServerPageTimeLimit = System.TimeSpan.Parse("-00:00:01")
    Me.DirectorySearcher1.ServerTimeLimit = System.TimeSpan.Parse("-00:00:01")
    '
    'btnConnect
    '
    Me.btnConnect.Location = New System.Drawing.Point(9, 179)
    Me.btnConnect.Name = "btnConnect"
    Me.btnConnect.Size = New System.Drawing.Size(75, 23)
    Me.btnConnect.TabIndex = 4
    Me.btnConnect.Text = "Connect"
    Me.btnConnect.UseVisualStyleBackColor = True
    '
    'dataGridViewSearchResults
    '
    Me.dataGridViewSearchResults.AllowUserToAddRows = False
    Me.dataGridViewSearchResults.AllowUserToDeleteRows = False
    Me.dataGridViewSearchResults.AllowUserToResizeRows = False
    Me.dataGridViewSearchResults.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
    Me.dataGridViewSearchResults.Dock = System.Windows.Forms.DockStyle.Fill
    Me.dataGridViewSearchResults.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
    Me.dataGridViewSearchResults.Enabled = False
    Me.dataGridViewSearchResults.Location = New System.Drawing.Point(3, 17)
    Me.dataGridViewSearchResults.Name = "dataGridViewSearchResults"
    Me.dataGridViewSearchResults.ReadOnly = True
    Me.dataGridViewSearchResults.RowHeadersVisible = False
    Me.dataGridViewSearchResults.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
    Me.dataGridViewSearchResults.Size = New System.Drawing.Size(208, 242)
    Me.dataGridViewSearchResults.TabIndex = 6
    '
    'Label9
    '
    Me.Label9.AutoSize = True
    Me.Label9.Location = New System.Drawing.Point(13, 215)
    Me.Label9.Name = "Label9"
    Me.Label9.Size = New System.Drawing.Size(36, 13)
    Me.Label9.TabIndex = 1
    Me.Label9.Text = "Group"
    '
    'dataGridViewUsersToImport
    '
    Me.dataGridViewUsersToImport.AllowUserToAddRows = False
    Me.dataGridViewUsersToImport.AllowUserToResizeRows = False
    Me.dataGridViewUsersToImport.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
    Me.dataGridViewUsersToImport.Dock = System.Windows.Forms.DockStyle.Fill
    Me.dataGridViewUsersToImport.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
    Me.dataGridViewUsersToImport.Enabled = False
    Me.dataGridViewUsersToImport.Location = New System.Drawing.Point(3, 17)
    Me.dataGridViewUsersToImport.Name = "dataGridViewUsersToImport"
    Me.dataGridViewUsersToImport.RowHeadersVisible = False
    Me.dataGridViewUsersToImport.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
    Me.dataGridViewUsersToImport.Size = New System.Drawing.Size(320, 239)
    Me.dataGridViewUsersToImport.TabIndex = 11
    '
    'txtGroups
    '
    Me.txtGroups.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
    Me.txtGroups.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
    Me.txtGroups.Enabled = False
    Me.txtGroups.FormattingEnabled = True
    Me.txtGroups.Location = New System.Drawing.Point(84, 212)
    Me.txtGroups.Name = "txtGroups"
    Me.txtGroups.Size = New System.Drawing.Size(208, 21)
    Me.txtGroups.TabIndex = 5
    '
    'GroupBox3
    '
    Me.GroupBox3.Controls.Add(Me.dataGridViewUsersToImport)
    Me.GroupBox3.Location = New System.Drawing.Point(272, 252)
    Me.GroupBox3.Name = "GroupBox3"
    Me.GroupBox3.Size = New System.Drawing.Size(326, 259)
    Me.GroupBox3.TabIndex = 14
    Me.GroupBox3.TabStop = False
    Me.GroupBox3.Text = "Users to Import to Security Manager"
    '
    'GroupBox4
    '
    Me.GroupBox4.Controls.Add(Me.dataGridViewSearchResults)
    Me.GroupBox4.Location = New System.Drawing.Point(6, 252)
    Me.GroupBox4.Name = "GroupBox4"
    Me.GroupBox4.Size = New System.Drawing.Size(214, 262)
    Me.GroupBox4.TabIndex = 15
    Me.GroupBox4.TabStop = False
    Me.GroupBox4.Text = "Users in Organisational Units"
    '
    'lblImport
    '
    Me.lblImport.AutoSize = True
    Me.lblImport.Location = New System.Drawing.Point(344, 520)
    Me.lblImport.Name = "lblImport"
    Me.lblImport.Size = New System.Drawing.Size(0, 13)
    Me.lblImport.TabIndex = 17
    '
    'btnRemoveAll
    '
    Me.btnRemoveAll.Enabled = False
    Me.btnRemoveAll.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.btnRemoveAll.Image = My.Resources.Resources.DoubleLeftArrowHS
    Me.btnRemoveAll.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
    Me.btnRemoveAll.Location = New System.Drawing.Point(226, 422)
    Me.btnRemoveAll.Name = "btnRemoveAll"
    Me.btnRemoveAll.Size = New System.Drawing.Size(40, 25)
    Me.btnRemoveAll.TabIndex = 10
    Me.btnRemoveAll.UseVisualStyleBackColor = True
    '
    'btnRemove
    '
    Me.btnRemove.Enabled = False
    Me.btnRemove.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.btnRemove.Image = My.Resources.Resources.LeftArrowHS
    Me.btnRemove.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
    Me.btnRemove.Location = New System.Drawing.Point(226, 340)
    Me.btnRemove.Name = "btnRemove"
    Me.btnRemove.Size = New System.Drawing.Size(40, 25)
    Me.btnRemove.TabIndex = 8
    Me.btnRemove.UseVisualStyleBackColor = True
    '
    'btnAddAll
    '
    Me.btnAddAll.Enabled = False
    Me.btnAddAll.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.btnAddAll.Image = My.Resources.Resources.DoubleRightArrowHS
    Me.btnAddAll.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
    Me.btnAddAll.Location = New System.Drawing.Point(226, 391)
    Me.btnAddAll.Name = "btnAddAll"
    Me.btnAddAll.Size = New System.Drawing.Size(40, 25)
    Me.btnAddAll.TabIndex = 9
    Me.btnAddAll.UseVisualStyleBackColor = True
    '
    'btnAdd
    '
    Me.btnAdd.Enabled = False
    Me.btnAdd.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.btnAdd.Image = My.Resources.Resources.RightArrowHS
    Me.btnAdd.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
    Me.btnAdd.Location = New System.Drawing.Point(226, 309)
    Me.btnAdd.Name = "btnAdd"
    Me.btnAdd.Size = New System.Drawing.Size(40, 25)
    Me.btnAdd.TabIndex = 7
    Me.btnAdd.UseVisualStyleBackColor = True
    '
    'Panel1
    '
    Me.Panel1.Controls.Add(Me.lblCount)
    Me.Panel1.Controls.Add(Me.lblInitialCount)
    Me.Panel1.Controls.Add(Me.gbFilter)
    Me.Panel1.Controls.Add(Me.gbDomain)
    Me.Panel1.Controls.Add(Me.btnConnect)
    Me.Panel1.Controls.Add(Me.txtGroups)
    Me.Panel1.Controls.Add(Me.Label9)
    Me.Panel1.Location = New System.Drawing.Point(3, 3)
    Me.Panel1.Name = "Panel1"
    Me.Panel1.Size = New System.Drawing.Size(595, 243)
    Me.Panel1.TabIndex = 18
    '
    'lblCount
    '
    Me.lblCount.AutoSize = True
    Me.lblCount.ForeColor = System.Drawing.SystemColors.AppWorkspace
    Me.lblCount.Location = New System.Drawing.Point(325, 215)
    Me.lblCount.Name = "lblCount"
    Me.lblCount.Size = New System.Drawing.Size(0, 13)
    Me.lblCount.TabIndex = 23
    '
    'lblInitialCount
    '
    Me.lblInitialCount.AutoSize = True
    Me.lblInitialCount.ForeColor = System.Drawing.SystemColors.AppWorkspace
    Me.lblInitialCount.Location = New System.Drawing.Point(307, 215)
    Me.lblInitialCount.Name = "lblInitialCount"
    Me.lblInitialCount.Size = New System.Drawing.Size(0, 13)
    Me.lblInitialCount.TabIndex = 22
    '
    'gbFilter
    '
    Me.gbFilter.Controls.Add(Me.lblFilterDesc)
    Me.gbFilter.Controls.Add(Me.lblFilter)
    Me.gbFilter.Controls.Add(Me.txtFilter)
    Me.gbFilter.Location = New System.Drawing.Point(7, 113)
    Me.gbFilter.Name = "gbFilter"
    Me.gbFilter.Size = New System.Drawing.Size(585, 57)
    Me.gbFilter.TabIndex = 21
    Me.gbFilter.TabStop = False
    Me.gbFilter.Text = "Filter"
    '
    'lblFilterDesc
    '
    Me.lblFilterDesc.AutoSize = True
    Me.lblFilterDesc.Location = New System.Drawing.Point(289, 23)
    Me.lblFilterDesc.Name = "lblFilterDesc"
    Me.lblFilterDesc.Size = New System.Drawing.Size(265, 13)
    Me.lblFilterDesc.TabIndex = 19
    Me.lblFilterDesc.Text = "Unless specified wild card (*) automatically appended "
    '
    'lblFilter
    '
    Me.lblFilter.AutoSize = True
    Me.lblFilter.Location = New System.Drawing.Point(6, 23)
    Me.lblFilter.Name = "lblFilter"
    Me.lblFilter.Size = New System.Drawing.Size(65, 13)
    Me.lblFilter.TabIndex = 5
    Me.lblFilter.Text = "Group name"
    '
    'txtFilter
    '
    Me.txtFilter.Location = New System.Drawing.Point(77, 20)
    Me.txtFilter.Name = "txtFilter"
    Me.txtFilter.Size = New System.Drawing.Size(208, 21)
    Me.txtFilter.TabIndex = 4
    '
    'gbDomain
    '
    Me.gbDomain.Controls.Add(Me.Label3)
    Me.gbDomain.Controls.Add(Me.txtPassword)
    Me.gbDomain.Controls.Add(Me.Label2)
    Me.gbDomain.Controls.Add(Me.txtUsername)
    Me.gbDomain.Controls.Add(Me.Label1)
    Me.gbDomain.Controls.Add(Me.txtDomain)
    Me.gbDomain.Location = New System.Drawing.Point(7, 3)
    Me.gbDomain.Name = "gbDomain"
    Me.gbDomain.Size = New System.Drawing.Size(585, 104)
    Me.gbDomain.TabIndex = 20
    Me.gbDomain.TabStop = False
    Me.gbDomain.Text = "Logon"
    '
    'Label3
    '
    Me.Label3.AutoSize = True
    Me.Label3.Location = New System.Drawing.Point(6, 76)
    Me.Label3.Name = "Label3"
    Me.Label3.Size = New System.Drawing.Size(53, 13)
    Me.Label3.TabIndex = 6
    Me.Label3.Text = "Password"
    '
    'txtPassword
    '
    Me.txtPassword.Location = New System.Drawing.Point(77, 73)
    Me.txtPassword.Name = "txtPassword"
    Me.txtPassword.Size = New System.Drawing.Size(208, 21)
    Me.txtPassword.TabIndex = 5
    Me.txtPassword.UseSystemPasswordChar = True
    '
    'Label2
    '
    Me.Label2.AutoSize = True
    Me.Label2.Location = New System.Drawing.Point(6, 49)
    Me.Label2.Name = "Label2"
    Me.Label2.Size = New System.Drawing.Size(55, 13)
    Me.Label2.TabIndex = 4
    Me.Label2.Text = "Username"
    '
    'txtUsername
    '
    Me.txtUsername.Location = New System.Drawing.Point(77, 46)
    Me.txtUsername.Name = "txtUsername"
    Me.txtUsername.Size = New System.Drawing.Size(208, 21)
    Me.txtUsername.TabIndex = 3
    '
    'Label1
    '
    Me.Label1.AutoSize = True
    Me.Label1.Location = New System.Drawing.Point(6, 20)
    Me.Label1.Name = "Label1"
    Me.Label1.Size = New System.Drawing.Size(42, 13)
    Me.Label1.TabIndex = 2
    Me.Label1.Text = "Domain"
    '
    'txtDomain
    '
    Me.txtDomain.Location = New System.Drawing.Point(77, 17)
    Me.txtDomain.Name = "txtDomain"
    Me.txtDomain.Size = New System.Drawing.Size(208, 21)
    Me.txtDomain.TabIndex = 1
    '
    'txtSecurityManagerGroup
    '
    Me.txtSecurityManagerGroup.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
    Me.txtSecurityManagerGroup.Enabled = False
    Me.txtSecurityManagerGroup.FormattingEnabled = True
    Me.txtSecurityManagerGroup.Location = New System.Drawing.Point(196, 523)
    Me.txtSecurityManagerGroup.Name = "txtSecurityManagerGroup"
    Me.txtSecurityManagerGroup.Size = New System.Drawing.Size(143, 21)
    Me.txtSecurityManagerGroup.TabIndex = 13
    '
    'chkImportToGroup
    '
    Me.chkImportToGroup.AutoSize = True
    Me.chkImportToGroup.Enabled = False
    Me.chkImportToGroup.Location = New System.Drawing.Point(10, 525)
    Me.chkImportToGroup.Name = "chkImportToGroup"
    Me.chkImportToGroup.Size = New System.Drawing.Size(181, 17)
    Me.chkImportToGroup.TabIndex = 12
    Me.chkImportToGroup.Text = "Import users into Security group"
    Me.chkImportToGroup.UseVisualStyleBackColor = True
    '
    'formImportADusers
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.Controls.Add(Me.chkImportToGroup)
    Me.Controls.Add(Me.txtSecurityManagerGroup)
    Me.Controls.Add(Me.Panel1)
    Me.Controls.Add(Me.lblImport)
    Me.Controls.Add(Me.GroupBox4)
    Me.Controls.Add(Me.GroupBox3)
    Me.Controls.Add(Me.btnRemoveAll)
    Me.Controls.Add(Me.btnRemove)
    Me.Controls.Add(Me.btnAddAll)
    Me.Controls.Add(Me.btnAdd)
    Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.Name = "formImportADusers"
    Me.Size = New System.Drawing.Size(612, 556)
    CType(Me.dataGridViewSearchResults, System.ComponentModel.ISupportInitialize).EndInit()
    CType(Me.dataGridViewUsersToImport, System.ComponentModel.ISupportInitialize).EndInit()
    Me.GroupBox3.ResumeLayout(False)
    Me.GroupBox4.ResumeLayout(False)
    Me.Panel1.ResumeLayout(False)
    Me.Panel1.PerformLayout()
    Me.gbFilter.ResumeLayout(False)
    Me.gbFilter.PerformLayout()
    Me.gbDomain.ResumeLayout(False)
    Me.gbDomain.PerformLayout()
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents DirectorySearcher1 As System.DirectoryServices.DirectorySearcher
  Friend WithEvents btnConnect As System.Windows.Forms.Button
  Friend WithEvents dataGridViewSearchResults As System.Windows.Forms.DataGridView
  Friend WithEvents Label9 As System.Windows.Forms.Label
  Friend WithEvents dataGridViewUsersToImport As System.Windows.Forms.DataGridView
  Friend WithEvents btnAdd As System.Windows.Forms.Button
  Friend WithEvents btnRemove As System.Windows.Forms.Button
  Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
  Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
  Friend WithEvents txtGroups As System.Windows.Forms.ComboBox
  Friend WithEvents lblImport As System.Windows.Forms.Label
  Friend WithEvents btnAddAll As System.Windows.Forms.Button
  Friend WithEvents btnRemoveAll As System.Windows.Forms.Button
  Friend WithEvents Panel1 As System.Windows.Forms.Panel
  Friend WithEvents txtSecurityManagerGroup As System.Windows.Forms.ComboBox
  Friend WithEvents chkImportToGroup As System.Windows.Forms.CheckBox
  Friend WithEvents gbFilter As System.Windows.Forms.GroupBox
  Friend WithEvents lblFilterDesc As System.Windows.Forms.Label
  Friend WithEvents lblFilter As System.Windows.Forms.Label
  Public WithEvents txtFilter As System.Windows.Forms.TextBox
  Friend WithEvents gbDomain As System.Windows.Forms.GroupBox
  Friend WithEvents Label3 As System.Windows.Forms.Label
  Public WithEvents txtPassword As System.Windows.Forms.TextBox
  Friend WithEvents Label2 As System.Windows.Forms.Label
  Public WithEvents txtUsername As System.Windows.Forms.TextBox
  Friend WithEvents Label1 As System.Windows.Forms.Label
  Public WithEvents txtDomain As System.Windows.Forms.TextBox
  Friend WithEvents lblCount As System.Windows.Forms.Label
  Friend WithEvents lblInitialCount As System.Windows.Forms.Label

End Class
