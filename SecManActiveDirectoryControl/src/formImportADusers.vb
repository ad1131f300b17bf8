' Hosts a COM-visible Windows Forms control that lets an operator pick directory users for import
' by a host application. The Connect button checks the logon fields, stores them and calls
' DoWorkSynchronously. That method runs an LDAP group search on the UI thread, records each
' group's name and OU-based member list in two dictionaries keyed by the group's Guid, and passes
' a result code to SearchFinished. SearchFinished either binds the group combo through
' PopulateLists or clears the form through ResetInterface. Choosing a group shows its members, and
' Add or Add All resolves each member's account names into dtSelectedUsers. UpdateUserList then
' turns that table into the strUsersToImport array and the ReadyToImport flag that the host reads.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.DirectoryServices

''' <summary>
''' ComClass uses the three Guid constants below as the COM class, interface and event interface
''' identities, and the public members of this class are what COM clients see.
''' </summary>
<ComClass(formImportADusers.ClassId, formImportADusers.InterfaceId, formImportADusers.EventsId)> _
Public Class formImportADusers
    Inherits System.Windows.Forms.UserControl

#Region "ActiveX registration"

    ''' <summary>
    ''' Fixed COM identities read by ComClass; changing any of them changes the identity that COM
    ''' registration and clients bind to.
    ''' </summary>
    Public Const ClassId As String = "a1e6baed-ff8f-40d2-8074-73452bfbfa62"
    Public Const InterfaceId As String = "fe80402a-e102-4f3e-ae2a-2a293c3d4496"
    Public Const EventsId As String = "bb1852cf-2bdb-41d2-9c66-994ad24ddb37"

    ''' <summary>
    ''' COM registration hook that runs when the assembly is registered for COM and passes the type
    ''' to ComRegistration; Unregister below mirrors it for unregistration.
    ''' </summary>
    <ComRegisterFunction(), EditorBrowsable(EditorBrowsableState.Never)> _
    Private Shared Sub Register(ByVal t As Type)
      ComRegistration.RegisterControl(t)
    End Sub

    <ComUnregisterFunction(), EditorBrowsable(EditorBrowsableState.Never)> _
    Private Shared Sub Unregister(ByVal t As Type)
      ComRegistration.UnregisterControl(t)
    End Sub

#End Region

#Region "ActiveX event manifest"

    ''' <summary>
    ''' Parameterless events exposed to COM clients; Shadows hides the base Click so COM sees this
    ''' signature.
    ''' </summary>
    Public Shadows Event Click()
    Public Event DblClick()
#End Region

#Region "ActiveX hookup"

    ''' <summary>
    ''' Forwards the base Click event to the COM-visible Click event.
    ''' </summary>
    Private Sub InteropUserControl_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
      RaiseEvent Click()
    End Sub

    Private Sub InteropUserControl_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DoubleClick
      RaiseEvent DblClick()
    End Sub

    ''' <summary>
    ''' Shadows the base property so it appears on the COM interface; the value passes straight
    ''' through to the base control.
    ''' </summary>
    Public Shadows Property Visible() As Boolean
      Get
        Return MyBase.Visible
      End Get
      Set(ByVal Value As Boolean)
        MyBase.Visible = Value
      End Set
    End Property

#End Region

    Public Shadows Property Enabled() As Boolean
      Get
        Return MyBase.Enabled
      End Get
      Set(ByVal Value As Boolean)
        MyBase.Enabled = Value
      End Set
    End Property

    ''' <summary>
    ''' COM hosts pass colours as OLE colour integers; the helper converts them to and from
    ''' System.Drawing colours, and BackgroundColor below works the same way.
    ''' </summary>
    Public Property ForegroundColor() As Integer
      Get
        Return ActiveXControlHelpers.GetOleColorFromColor(MyBase.ForeColor)
      End Get
      Set(ByVal newColor As Integer)
        MyBase.ForeColor = ActiveXControlHelpers.GetColorFromOleColor(newColor)
      End Set
    End Property

    Public Property BackgroundColor() As Integer
      Get
        Return ActiveXControlHelpers.GetOleColorFromColor(MyBase.BackColor)
      End Get
      Set(ByVal newColor As Integer)
        MyBase.BackColor = ActiveXControlHelpers.GetColorFromOleColor(newColor)
      End Set
    End Property

    ''' <summary>
    ''' Always reads as Nothing; any non-Nothing assignment shows a message, and the base image is
    ''' cleared either way.
    ''' </summary>
    Public Overrides Property BackgroundImage() As Image
      Get
        Return Nothing
      End Get
      Set(ByVal Value As Image)
        If Not (Value Is Nothing) Then
          MsgBox( _
              "Setting the background image of an " & _
              "Interop UserControl is not supported, " & _
              "please use a PictureBox instead.", _
              MsgBoxStyle.Information)
        End If
        MyBase.BackgroundImage = Nothing
      End Set
    End Property

    ''' <summary>
    ''' Refreshes the control.
    ''' </summary>
    Public Overrides Sub Refresh()
      MyBase.Refresh()
    End Sub

    Private Sub UserControl_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LostFocus
      ActiveXControlHelpers.HandleFocus(Me)
    End Sub

    Public Sub New()

      ' This call is required by the designer.
      InitializeComponent()

      Me.OnCreateControl()

      ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Handles three window messages before normal processing; every message, handled or not, still
    ''' reaches MyBase.WndProc at the end.
    ''' </summary>
    <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.LinkDemand, Flags:=System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode)> _
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
      Const WM_SETFOCUS As Integer = &H7
      Const WM_PARENTNOTIFY As Integer = &H210
      Const WM_DESTROY As Integer = &H2
      Const WM_LBUTTONDOWN As Integer = &H201
      Const WM_RBUTTONDOWN As Integer = &H204

      ' Raises Enter when the control's own window gains focus.
      If m.Msg = WM_SETFOCUS Then
        OnEnter(New EventArgs)
      ElseIf m.Msg = WM_PARENTNOTIFY Then
        Dim wParam As System.IntPtr = m.WParam
        If wParam.ToInt32 = WM_LBUTTONDOWN OrElse m.WParam.ToInt32 = WM_RBUTTONDOWN Then
          If Not Me.ContainsFocus Then
            OnEnter(New EventArgs)
          End If
        End If
      ElseIf m.Msg = WM_DESTROY Then
        If Not IsDisposed AndAlso Not Disposing Then
          Dispose()
        End If
      End If
      MyBase.WndProc(m)

    End Sub

    ''' <summary>
    ''' Each child control added is given ValidationHandler through the helper, so Leave and
    ''' validation can be driven from child focus changes.
    ''' </summary>
    Private Sub InteropUserControl_ControlAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles Me.ControlAdded
      ActiveXControlHelpers.WireUpHandlers(e.Control, AddressOf Me.ValidationHandler)
    End Sub

    ''' <summary>
    ''' Raises Leave, Validating and Validated for the whole control only after focus has left all
    ''' of its children; while ContainsFocus is true it returns at once. If a Validating handler
    ''' sets Cancel, focus goes back to the active child and Validated is not raised.
    ''' </summary>
    Friend Sub ValidationHandler(ByVal sender As Object, ByVal e As EventArgs)
      Dim cancelArgs As CancelEventArgs

      If Me.ContainsFocus Then Return

      OnLeave(e)

      If Me.CausesValidation Then
        cancelArgs = New CancelEventArgs
        OnValidating(cancelArgs)
        If cancelArgs.Cancel AndAlso Not Me.ActiveControl Is Nothing Then
          Me.ActiveControl.Focus()
        Else
          OnValidated(e)
        End If
      End If

    End Sub

#Region "SecurityManager Interface"
    ''' <summary>
    ''' Rows chosen for import, keyed by User Id once AddUsers has added the columns; it is also the
    ''' import grid's data source, so the grid and this field share one table.
    ''' </summary>
    Private dtSelectedUsers As New DataTable
    Private thisLocalDomain, thisPDC, sUnknownError As String
    Private Delegate Sub interfaceControlsDelegate()
    ''' <summary>
    ''' Both dictionaries are keyed by the group's directory Guid: one holds the display name for
    ''' the group combo, the other holds that group's member table (Path, Full Name).
    ''' DoWorkSynchronously clears and refills both on each search.
    ''' </summary>
    Private dicGroupNames As New Dictionary(Of Guid, String)
    Private dicGroupMembers As New Dictionary(Of Guid, DataTable)
    ''' <summary>
    ''' Logon details copied from the text boxes at Connect time; AddUsers reuses them to bind each
    ''' member entry, so they must be set before any add.
    ''' </summary>
    Private sDomain, sUserName, sPassword As String

    Public Property PrimaryDomainServer() As String
      Get
        Return thisPDC
      End Get
      Set(ByVal value As String)
        thisPDC = value

      End Set
    End Property
    Public Property LocalDomain() As String
      Get
        Return thisLocalDomain
      End Get
      Set(ByVal value As String)
        thisLocalDomain = value
      End Set
    End Property
    ''' <summary>
    ''' The remove buttons are enabled only while the selected-users table has at least one row.
    ''' </summary>
    Private Sub determineEnabled()
      If dtSelectedUsers.Rows.Count > 0 Then
        btnRemoveAll.Enabled = True
        btnRemove.Enabled = True
      Else
        btnRemoveAll.Enabled = False
        btnRemove.Enabled = False
      End If
    End Sub
    ''' <summary>
    ''' n-by-2 array built by UpdateUserList: column 0 holds Full Name and column 1 holds User Id.
    ''' </summary>
    Private thisStrUsersToImport(,) As String
    Public Property strUsersToImport() As String(,)
      Get
        Return thisStrUsersToImport
      End Get
      Set(ByVal value As String(,))
        thisStrUsersToImport = value
      End Set
    End Property
    Private thisOldData As New DataTable
    Public Property OldData() As DataTable
      Get
        Return thisOldData
      End Get
      Set(ByVal value As DataTable)
        thisOldData = value
      End Set
    End Property
    Private newGroupsList() As String
    Public Property GroupsList() As String()
      Get
        Return newGroupsList
      End Get
      Set(ByVal value As String())
        newGroupsList = value
      End Set
    End Property
    ''' <summary>
    ''' Appends a group name by copying into an array one slot longer, then sorts the whole list;
    ''' for example {"b","c"} plus "a" gives {"a","b","c"}. When the list is Nothing, a one-element
    ''' array is started.
    ''' </summary>
    Public Sub AddGroup(ByVal group As String)
      Dim tempArray() As String

      If GroupsList Is Nothing Then
        ReDim tempArray(0)
        tempArray(0) = group
        Me.GroupsList = tempArray
      Else
        tempArray = Me.GroupsList
        ' ReDim creates a new, larger array; the old contents are then copied in from GroupsList,
        ' which still holds the original array.
        ReDim tempArray(Me.GroupsList.Length)
        Array.Copy(Me.GroupsList, tempArray, Me.GroupsList.Length)
        tempArray(Me.GroupsList.Length) = group
        Me.GroupsList = tempArray
      End If

      Array.Sort(Me.GroupsList)

    End Sub
    ''' <summary>
    ''' Set to True by UpdateUserList when at least one user row exists; the host reads it through
    ''' ReadyToImport.
    ''' </summary>
    Private newReadyToImport As Boolean
    Public ReadOnly Property ReadyToImport() As Boolean
      Get
        Return newReadyToImport
      End Get
    End Property
    ''' <summary>
    ''' Rebuilds the target-group combo from GroupsList and skips Nothing entries. GroupsList must
    ''' be set and must hold at least one non-Nothing entry, because selecting index 0 in an empty
    ''' combo throws.
    ''' </summary>
    Public Sub RefreshSecManGroups()
      Me.txtSecurityManagerGroup.Items.Clear()

      ' First we need to populate this text box with the results of the search of Security Manager Roles
      ' Add all found groups to the combobox.
      For Each subGroup As String In Me.GroupsList
        If Not subGroup Is Nothing Then
          Me.txtSecurityManagerGroup.Items.Add(subGroup)
        End If
      Next

      ' Set the First item in the list to be selected
      Me.txtSecurityManagerGroup.SelectedIndex = 0
    End Sub
    Public Function ImportUsersToGroupChecked() As Boolean
      If Me.chkImportToGroup.Checked Then
        Return True
      Else
        Return False
      End If
    End Function
    ''' <summary>
    ''' Returns the selected target group name, or Nothing when no item is selected.
    ''' </summary>
    Public Function ImportToGroupName() As String
      Dim sSelectedGroup As String
      sSelectedGroup = CType(Me.txtSecurityManagerGroup.SelectedItem, String)
      Return sSelectedGroup
    End Function

    ' These functionas relate to the Active Directory Account import component
    Private Sub btnConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConnect.Click
      ' Checks domain, username and password in that order and focuses the first empty field; the
      ' search runs only when all three have text.
      If Me.txtDomain.Text.Length = 0 Then
        MsgBox("No address entered. Please enter the domain containing the Active Directory Server.", MsgBoxStyle.Exclamation, "Invalid Domain")
        Me.txtDomain.Focus()
      ElseIf Me.txtUsername.Text.Length = 0 Then
        MsgBox("No Username entered. Please enter a Username of a User that belongs to the domain containing the Active Directory Server.", MsgBoxStyle.Exclamation, "No Username")
        Me.txtUsername.Focus()
      ElseIf Me.txtPassword.Text.Length = 0 Then
        MsgBox("No Password entered. Please enter the Password for the User that belongs to the domain containing the Active Directory Server.", MsgBoxStyle.Exclamation, "No Password")
        Me.txtPassword.Focus()
      Else

        ' All inputs are locked before the search. They are unlocked again by PopulateLists on
        ' success, or by ResetInterface otherwise, both reached through SearchFinished.
        Try
          Me.btnConnect.Text = "Connecting.."
          Me.btnConnect.Enabled = False
          Me.txtDomain.Enabled = False
          Me.txtUsername.Enabled = False
          Me.txtPassword.Enabled = False
          Me.txtSecurityManagerGroup.Enabled = False
          Me.dataGridViewSearchResults.Enabled = False
          Me.dataGridViewUsersToImport.Enabled = False
          Me.btnAdd.Enabled = False
          Me.btnAddAll.Enabled = False
          Me.btnRemove.Enabled = False
          Me.btnRemoveAll.Enabled = False
          Me.txtGroups.Enabled = False

          sDomain = txtDomain.Text
          sUserName = txtUsername.Text
          sPassword = txtPassword.Text

          ' Begin operation - Search the Active Directory for all groups in the selected Domain.
          ' Use the session details provided to query the domain.
          DoWorkSynchronously()
        Catch ex As Exception
          ' The search did not function correctly.
          MsgBox(ex.Message, MsgBoxStyle.OkOnly, "Security Manager Error")
          ' ResetInterface also clears the logon and filter fields, so the operator must enter
          ' them again after a failed search.
          Me.ResetInterface()
        End Try

      End If
    End Sub
    ''' <summary>
    ''' Outcome of a search, which SearchFinished maps either to filling the lists or to a message.
    ''' </summary>
    Private Enum ActiveDirectoryQueryResult As Integer
      Success = 0
      NoResults = 1
      ServerNotFound = 2
      NotAuthorised = 3
      Other = 4
    End Enum
    ''' <summary>
    ''' Drops the first three characters of a DN (the "CN=" prefix), cuts at the first ",OU=" and
    ''' removes backslash escapes. For "CN=Room\, Lab,OU=Staff,DC=x,DC=y" the result is "Room, Lab".
    ''' A DN without ",OU=" keeps everything after the prefix. The parameter is untyped, so the
    ''' string calls bind late.
    ''' </summary>
    Private Function GetFullNameFromPath(ByVal sPath) As String
      Dim iCharIndex As Integer
      GetFullNameFromPath = sPath.Remove(0, 3)
      iCharIndex = GetFullNameFromPath.IndexOf(",OU=")
      If iCharIndex >= 0 Then
        GetFullNameFromPath = GetFullNameFromPath.Remove(iCharIndex)
      End If
      GetFullNameFromPath = GetFullNameFromPath.Replace("\", "")

    End Function
    ' Escapes the characters that carry meaning in an LDAP filter, keeping the * wildcard.
    Private Function EscapeLdapFilterValue(ByVal value As String) As String
      ' The backslash is escaped first so the backslashes added for parentheses and NUL are not
      ' escaped again; "*" is left alone so users can type wildcards. Example: "a(b)" becomes
      ' "a\28b\29".
      Return value.Replace("\", "\5c").Replace("(", "\28").Replace(")", "\29").Replace(ChrW(0), "\00")
    End Function
    ''' <summary>
    ''' Runs the group search on the calling UI thread, so the form does not repaint until it
    ''' returns. The Finally block calls SearchFinished exactly once, including after the early
    ''' Return when nothing matched.
    ''' </summary>
    Private Sub DoWorkSynchronously()

      ' Clearing first keeps groups from an earlier search out of this one.
      dicGroupNames.Clear()
      dicGroupMembers.Clear()

      ' Binds to the domain root with the entered credentials; the directory is not contacted
      ' until FindAll runs.
      Dim aDirectoryEntry As New DirectoryEntry("LDAP://" & Me.sDomain)

      aDirectoryEntry.Username = Me.sUserName
      aDirectoryEntry.Password = Me.sPassword

      Dim aDirectorySearcher As New DirectorySearcher(aDirectoryEntry)

      ' A filter without "*" gets one appended, so "sales" searches (cn=sales*), while "sa*es" is
      ' used as typed. An empty filter matches every group.
      If Me.txtFilter.Text.Length > 0 Then
        Dim filterValue As String = EscapeLdapFilterValue(Me.txtFilter.Text)
        If Me.txtFilter.Text.Contains("*") Then
          aDirectorySearcher.Filter = "(&(objectCategory=group)(cn=" & filterValue & "))"
        Else
          aDirectorySearcher.Filter = "(&(objectCategory=group)(cn=" & filterValue & "*))"
        End If
      Else
        aDirectorySearcher.Filter = "(objectCategory=group)"
      End If

      ' Only the name and member attributes are requested.
      aDirectorySearcher.PropertiesToLoad.Add("name")
      aDirectorySearcher.PropertiesToLoad.Add("member")
      ' End FILTER

      ' Perform Search
      Dim result As ActiveDirectoryQueryResult
      Dim searchResult As SearchResult = Nothing
      ' The total number of groups in the Active Directory.
      Dim groupCount As Integer = 0
      Dim searchResults As SearchResultCollection = Nothing

      Try
        Dim member As Object

        ' After the loop, searchResult holds the last result, or Nothing when FindAll returned
        ' none; the checks below test that value.
        searchResults = aDirectorySearcher.FindAll
        For Each searchResult In searchResults
          groupCount += 1
          ' An error in a single group is reported and skipped so the remaining groups still load.
          ' Such a group is counted in groupCount but gets no dictionary entry.
          Try
            Dim dataEntry As DirectoryEntry

            dataEntry = searchResult.GetDirectoryEntry
            Dim groupMembers As New DataTable()
            groupMembers.Columns.Add("Path")
            groupMembers.Columns.Add("Full Name")

            ' The member property's Value is a single String when there is one member and an
            ' object array when there are several, hence the two branches below.
            member = dataEntry.Properties.Item("member").Value

            If Not member Is Nothing Then
              ' Only members whose DN contains ",OU=" are kept, so objects held directly in
              ' containers such as CN=Users are left out of the member list.
              If member.GetType.Equals(GetType(String)) Then
                ' A group with only one member goes down this route.
                If member.IndexOf(",OU=") <> -1 Then
                  Dim newRow As DataRow
                  newRow = groupMembers.NewRow()
                  newRow(0) = member.ToString
                  newRow(1) = GetFullNameFromPath(member.ToString)
                  groupMembers.Rows.Add(newRow)
                End If
              Else
                For Each subMember As String In member
                  If subMember.IndexOf(",OU=") <> -1 Then
                    Dim newRow As DataRow
                    newRow = groupMembers.NewRow()
                    newRow(0) = subMember
                    newRow(1) = GetFullNameFromPath(subMember.ToString)
                    groupMembers.Rows.Add(newRow)
                  End If
                Next
              End If
            End If

            ' Add the GroupName, associated with a list of Users, to the generic list.
            dicGroupNames.Add(dataEntry.Guid, dataEntry.Name.Remove(0, 3))
            ' The line above stores the entry name without its first three characters (the "CN="
            ' prefix). The name and the member table share the same Guid key, and a duplicate Guid
            ' makes Add throw into the per-group Catch.
            dicGroupMembers.Add(dataEntry.Guid, groupMembers)
            dataEntry.Dispose()

          Catch ex As Exception
            MsgBox(ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.Exclamation)
          End Try

        Next
        ' Shows the raw result count followed by a slash; PopulateLists appends the number of
        ' groups that loaded, giving for example "12 / 11" when one group failed.
        Me.lblInitialCount.Text = groupCount & " / "

        If searchResult Is Nothing Then
          result = ActiveDirectoryQueryResult.NoResults
          Return
        End If
        ' Success is judged only from the properties of the last result.
        If searchResult.Properties.Count > 0 Then
          result = ActiveDirectoryQueryResult.Success
        Else
          result = ActiveDirectoryQueryResult.NoResults
        End If
      Catch ex As Exception
        ' The exception text is matched to choose the result code, so these checks depend on the
        ' message wording; any other text becomes Other.
        MsgBox(ex.Message, MsgBoxStyle.Critical)
        If ex.Message.Contains("The server is not operational.") Then
          result = ActiveDirectoryQueryResult.ServerNotFound
        ElseIf ex.Message.Contains("Logon failure") Then
          result = ActiveDirectoryQueryResult.NotAuthorised
        Else
          result = ActiveDirectoryQueryResult.Other
        End If
      Finally
        SearchFinished(result)
        If searchResults IsNot Nothing Then searchResults.Dispose()
        aDirectorySearcher.Dispose()
        aDirectoryEntry.Dispose()
        ' No PageSize is set on the searcher, so the directory may return a shortened list, and
        ' from 1000 results on the user is told to narrow the filter. This message appears after
        ' SearchFinished has already filled or reset the lists.
        If groupCount > 999 Then
          MsgBox("There were a large number of groups returned and all of the groups may not be displayed." & vbCrLf & "Please enter a filter to reduce the number of results returned.", MsgBoxStyle.Exclamation, "Error: Too Many Groups Returned")
        ElseIf groupCount = 0 Then
          result = ActiveDirectoryQueryResult.NoResults
        End If
      End Try

    End Sub
    ''' <summary>
    ''' Success binds the group combo; every other outcome shows a message and resets the form.
    ''' </summary>
    Private Sub SearchFinished(ByVal e As ActiveDirectoryQueryResult)
      Select Case e
        Case ActiveDirectoryQueryResult.Success
          PopulateLists()

        Case ActiveDirectoryQueryResult.NoResults
          MsgBox("No Results were returned." & vbCrLf & "Hint: Try a different filter.", MsgBoxStyle.Information, "No Results Returned")
          Me.ResetInterface()

        Case ActiveDirectoryQueryResult.NotAuthorised
          MsgBox("Logon failure: unknown user name or bad password.", MsgBoxStyle.Exclamation, "Logon Failure")
          Me.ResetInterface()

        Case ActiveDirectoryQueryResult.Other
          If sUnknownError IsNot Nothing Then
            If sUnknownError = "Object reference not set to an instance of an object." Then
              MsgBox("No Results for Query.", MsgBoxStyle.Information)
            End If
          Else
            MsgBox("Unknown Error", MsgBoxStyle.Exclamation)
          End If
          Me.ResetInterface()
        Case ActiveDirectoryQueryResult.ServerNotFound
          MsgBox("The Active Directory server is not operational.", MsgBoxStyle.Exclamation, "Server is not operational")
          Me.ResetInterface()

        Case Else
          MsgBox("Unknown Error", MsgBoxStyle.Exclamation)
          Me.ResetInterface()

      End Select
    End Sub

    ''' <summary>
    ''' Unlocks the inputs and binds the group combo to dicGroupNames through a BindingSource, so
    ''' each item is a KeyValuePair(Of Guid, String) that shows the name. Setting SelectedIndex to 0
    ''' raises the selection events, which load the first group's members into the results grid.
    ''' </summary>
    Private Sub PopulateLists()

      Me.dataGridViewSearchResults.Enabled = True
      Me.dataGridViewUsersToImport.Enabled = True
      Me.btnAdd.Enabled = True
      Me.btnAddAll.Enabled = True


      Me.btnConnect.Enabled = True
      Me.txtDomain.Enabled = True
      Me.txtUsername.Enabled = True
      Me.txtPassword.Enabled = True
      Me.txtFilter.Enabled = True
      Me.btnConnect.Text = "Connect"

      ' The custom auto-complete source is cleared and dropped; because AutoCompleteSource is
      ' ListItems, suggestions come from the bound items.
      Me.txtGroups.AutoCompleteCustomSource.Clear()
      Me.txtGroups.AutoCompleteCustomSource = Nothing
      Me.txtGroups.DataSource = New BindingSource(dicGroupNames, Nothing)
      Me.txtGroups.DisplayMember = "Value"
      Me.txtGroups.ValueMember = "Key"
      Me.txtGroups.Enabled = True
      Me.txtGroups.SelectedIndex = 0
      Me.lblInitialCount.Text = Me.lblInitialCount.Text & Me.txtGroups.Items.Count

    End Sub
    ''' <summary>
    ''' Returns the form to its just-loaded state: it unbinds both grids and the group combo,
    ''' empties the users chosen for import so ReadyToImport is False again, disables the list
    ''' controls and import options, clears the logon and filter text, and puts focus on the
    ''' domain box.
    ''' </summary>
    Private Sub ResetInterface()

      Me.btnConnect.Text = "Connect"
      Me.btnConnect.Enabled = True

      ' DataSource is cleared before Items because Items cannot be cleared while the combo is
      ' bound.
      If Me.txtGroups.DataSource IsNot Nothing Then
        Me.txtGroups.DataSource = Nothing
        Me.txtGroups.Items.Clear()
      End If
      If Me.txtGroups.AutoCompleteCustomSource IsNot Nothing Then
        Me.txtGroups.AutoCompleteCustomSource.Clear()
      End If
      Me.txtGroups.Enabled = False
      Me.dataGridViewSearchResults.Enabled = False
      Me.dataGridViewSearchResults.DataSource = Nothing
      Me.dataGridViewUsersToImport.Enabled = False
      Me.dataGridViewUsersToImport.DataSource = Nothing
      Me.dtSelectedUsers.Clear()
      Me.newReadyToImport = False
      Me.btnAdd.Enabled = False
      Me.btnAddAll.Enabled = False
      Me.btnRemove.Enabled = False
      Me.btnRemoveAll.Enabled = False
      Me.chkImportToGroup.Enabled = False
      Me.chkImportToGroup.Checked = False
      Me.txtSecurityManagerGroup.Enabled = False

      Me.txtDomain.Text = ""
      Me.txtUsername.Text = ""
      Me.txtPassword.Text = ""
      Me.txtFilter.Text = ""

      Me.txtDomain.Enabled = True
      Me.txtUsername.Enabled = True
      Me.txtPassword.Enabled = True
      Me.txtFilter.Enabled = True

      Me.txtDomain.Focus()

    End Sub
    Private Sub onFormLoad(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
      Me.newReadyToImport = False
      Me.txtDomain.Text = ""
      Me.txtUsername.Text = ""
      Me.txtPassword.Text = ""
      Me.txtFilter.Text = ""

    End Sub
    ''' <summary>
    ''' For a Windows principal the name has the form DOMAIN\USERNAME and only the part after the
    ''' backslash is returned; for other principals the name is returned unchanged.
    ''' </summary>
    Public Function GetUserName() As String

      If TypeOf (My.User.CurrentPrincipal) Is System.Security.Principal.WindowsPrincipal Then

        ' The application is using Windows authentication.
        ' The name format is DOMAIN\USERNAME.
        Dim parts() As String = Split(My.User.Name, "\")
        Dim username As String = parts(1)
        Return username
      Else
        ' The application is using custom authentication.
        Return My.User.Name
      End If
    End Function

    Public Sub SetLocalDomain(ByVal domain As String)
      Me.LocalDomain = domain
    End Sub
    ''' <summary>
    ''' Returns the domain typed in the logon box, not the value stored by SetLocalDomain.
    ''' </summary>
    Public Function GetLocalDomain() As String
      Return txtDomain.Text()
    End Function
    ''' <summary>
    ''' Clears the rows of dtSelectedUsers but keeps its columns and primary key, so AddUsers can
    ''' reuse the table without defining it again.
    ''' </summary>
    Public Sub EmptyDataGrid()
      Me.dataGridViewUsersToImport.DataSource = Nothing
      Me.dtSelectedUsers.Clear()
      Me.btnRemoveAll.Enabled = False
    End Sub
    ''' <summary>
    ''' Empties the target-group combo and GroupsList; GroupsList must be set again before
    ''' RefreshSecManGroups is called.
    ''' </summary>
    Public Sub ResetGroupBox()
      Me.txtSecurityManagerGroup.Items.Clear()
      Me.chkImportToGroup.Checked = False
      Me.GroupsList = Nothing
    End Sub

    Public Sub SetPrimaryDomainController(ByVal pdc As String)
      PrimaryDomainServer = pdc
    End Sub
    ''' <summary>
    ''' Once rows exist, the import-to-group options are unlocked. The Full Name column must exist,
    ''' which is the case once the grid is bound to dtSelectedUsers.
    ''' </summary>
    Private Sub dataGridViewUsersToImport_AddRows(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewRowsAddedEventArgs) Handles dataGridViewUsersToImport.RowsAdded
      dataGridViewUsersToImport.Columns("Full Name").SortMode = DataGridViewColumnSortMode.Automatic
      If dataGridViewUsersToImport.RowCount > 0 Then
        Me.chkImportToGroup.Enabled = True
        Me.txtSecurityManagerGroup.Enabled = True
      End If
    End Sub
    ''' <summary>
    ''' Copies the grid's bound table into strUsersToImport and sets ReadyToImport. For two rows it
    ''' builds a 2-by-2 array whose Length of 4 marks the control ready. With no rows the array is
    ''' left unchanged and the flag is cleared.
    ''' </summary>
    Private Sub UpdateUserList()

      If Me.dataGridViewUsersToImport.RowCount > 0 Then
        Dim tempDt As DataTable = CType(Me.dataGridViewUsersToImport.DataSource, DataTable)
        Dim strUsers(tempDt.Rows.Count - 1, 1) As String
        Dim Row As DataRow
        Dim thisRowIndex As Integer = 0

        For Each Row In tempDt.Rows
          ' Add the User's FullName and UserName (for Security Manager) to the appropriate array.
          strUsers(thisRowIndex, 0) = CType(Row("Full Name"), String)
          strUsers(thisRowIndex, 1) = CType(Row("User Id"), String)
          thisRowIndex += 1
        Next
        Me.strUsersToImport = strUsers
        If Me.strUsersToImport.Length > 0 Then
          ' Unlock the 'Import' Button
          newReadyToImport = True
        Else
          newReadyToImport = False
        End If
      Else
        newReadyToImport = False
      End If
    End Sub
    ''' <summary>
    ''' When boolAddAll is True every row of the member grid is used; when False only the selected
    ''' rows are. Each member entry is bound with the stored credentials, and up to two rows are
    ''' added: one for the userPrincipalName before the "@", and one for sAMAccountName when it
    ''' differs, ignoring case.
    ''' </summary>
    Private Sub AddUsers(ByVal boolAddAll As Boolean)

      ' Adds either all selected users or all the users listed in the results grid.
      ' If all selected is false then all users in the results grid will be added to the data grid.

      ' Loop through the results grid.

      ' If the Users Full Name is NULL then create a class level datatable with Full Name being the primary key.
      If dtSelectedUsers.Columns("User Id") Is Nothing Then
        ' User Id is the primary key, so a second row with the same account name makes Rows.Add
        ' throw. The empty Catch blocks below rely on this to skip duplicates, whether they come
        ' from repeated adds or from two members sharing a name.
        dtSelectedUsers.Columns.Add("User Id")
        dtSelectedUsers.PrimaryKey = {dtSelectedUsers.Columns("User Id")}
      End If
      If dtSelectedUsers.Columns("Full Name") Is Nothing Then
        dtSelectedUsers.Columns.Add("Full Name")
      End If

      ' After the first add, the grid's source is this same table, so rows build up across adds.
      If dataGridViewUsersToImport.DataSource IsNot Nothing Then
        dtSelectedUsers = CType(dataGridViewUsersToImport.DataSource, DataTable)
      End If

      ' Used to add all users listed in the search grid or only those selected
      Dim collectionUsers As System.Collections.IEnumerable

      If boolAddAll = True Then
        collectionUsers = dataGridViewSearchResults.Rows
      Else
        collectionUsers = dataGridViewSearchResults.SelectedRows
      End If

      ' The member grid's hidden Path column holds the member's DN.
      For Each userDataGrid As DataGridViewRow In collectionUsers

        Dim userFullName, userPath As String

        ' Get the Full DN Path of the User.
        userPath = userDataGrid.Cells("Path").Value.ToString

        ' Change the paths format to be read by AD.
        userPath = "LDAP://" & Me.sDomain & "/" & userPath.Replace("/", "\/")

        Dim tempUser As DirectoryEntry = New DirectoryEntry(userPath)

        ' The property reads below bind to the directory with these credentials; a bind failure is
        ' not handled in this method.
        tempUser.Username = sUserName
        tempUser.Password = sPassword

        ' Get the users UserName or Common Name - RFC non-whitespace string.
        userFullName = GetFullNameFromPath(tempUser.Name.ToString)

        ' Verify that the User Logon Name (accountName) exists
        If Not tempUser.Properties("sAMAccountName").Value Is Nothing Then
          ' Insert two values into the datatable here, the first value correlates to the User's 'Full Name'
          ' and the second value is the User's Account Name.

          '  Create a datatable with two columns: Full Name and Account Name (Login ID). Truncate the account name after the @ if present.
          '  Checking the AccountName first: if it has a "@", then it's in UPN form and we want to strip off the suffix.
          Dim accountNameAtTrimmed As String = ""

          If Not tempUser.Properties("userPrincipalName").Value Is Nothing Then
            accountNameAtTrimmed = tempUser.Properties("userPrincipalName").Value.ToString

            ' Remove any text following the @ and the @ itself.
            Dim tempIndex As Integer = accountNameAtTrimmed.IndexOf("@")

            If tempIndex >= 0 Then
              accountNameAtTrimmed = accountNameAtTrimmed.Remove(tempIndex)
            End If

            ' Trim the remaining text.
            accountNameAtTrimmed = accountNameAtTrimmed.Trim


            If accountNameAtTrimmed.Length <> 0 Then
              Dim newRow As DataRow
              Try
                '  Create a datatable with two columns: Full Name and Account Name (Login ID)
                newRow = dtSelectedUsers.NewRow
                newRow("User Id") = accountNameAtTrimmed
                newRow("Full Name") = userFullName
                dtSelectedUsers.Rows.Add(newRow)
              Catch ex As Exception
              End Try
            End If
          End If

          '  Checking the sAMAcountName as a second Account Name for the user.
          Dim tentativeAccountName As String = ""

          ' With sAMAccountName "AB12" and UPN name "ab12" the compare is equal, so no second row
          ' is added; with "ab-12" a second row with the same Full Name is added. When there is no
          ' UPN, accountNameAtTrimmed stays empty, so the sAMAccountName row is added unless that
          ' value is also empty.
          tentativeAccountName = tempUser.Properties("sAMAccountName").Value.ToString.Trim

          '  Add it only if it differs from the name taken from the userPrincipalName
          '  in a case-insensitive compare

          If (String.Compare(tentativeAccountName, accountNameAtTrimmed, True) <> 0) Then
            '   Getting Account Name from sAMAccountName
            Dim newRow As DataRow
            Try
              newRow = dtSelectedUsers.NewRow
              newRow("User Id") = tentativeAccountName
              newRow("Full Name") = userFullName
              dtSelectedUsers.Rows.Add(newRow)
            Catch ex As Exception
            End Try
          End If
        Else
          ' Members without a sAMAccountName are reported with their DN and skipped.
          Dim errorMsg As String = "The group member '" & userFullName & "' does not have a User Id" & vbCrLf & vbCrLf
          errorMsg += "Full Domain path :" & vbCrLf
          errorMsg += userDataGrid.Cells("Path").Value.ToString
          MsgBox(errorMsg, MsgBoxStyle.Exclamation)
        End If
        tempUser.Dispose()

      Next

      ' Show the results
      dataGridViewUsersToImport.DataSource = dtSelectedUsers
      ' Column settings are applied after binding because the columns are generated from the
      ' table.
      dataGridViewUsersToImport.Columns("User Id").Width = 100
      dataGridViewUsersToImport.Columns("Full Name").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

      ' The export array and the remove buttons are refreshed after every change.
      UpdateUserList()
      determineEnabled()

    End Sub
#End Region

    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
      ' Add the user to be imported to 'dataGridViewUsersToImport'.
      AddUsers(False)
    End Sub

    Private Sub btnAddAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddAll.Click
      AddUsers(True)
    End Sub

    ''' <summary>
    ''' Removes the selected rows by primary-key lookup on User Id in the bound table; that table is
    ''' the same object as dtSelectedUsers, so both stay in step.
    ''' </summary>
    Private Sub btnRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemove.Click
      ' Remove any selected Rows from the dataGridViewUsersToImport.

      ' Temp datatable for the purpose of removing the selected rows. The datagridview is slower and prevents auto enumeration.
      Dim tempDtSelected As DataTable
      ' Fill the temp datatable with the current source from the datagridview.
      tempDtSelected = CType(Me.dataGridViewUsersToImport.DataSource, DataTable)

      For Each Row As DataGridViewRow In Me.dataGridViewUsersToImport.SelectedRows
        tempDtSelected.Rows.Remove(tempDtSelected.Rows.Find(Row.Cells("User Id").Value))
      Next
      ' Retrieve the datatable from memory and put it back into the datasource to show the newly changed datatable.
      dataGridViewUsersToImport.DataSource = tempDtSelected

      UpdateUserList()
      determineEnabled()

    End Sub

    ''' <summary>
    ''' EmptyDataGrid detaches the grid, so UpdateUserList sees no rows and clears ReadyToImport.
    ''' </summary>
    Private Sub btnRemoveAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemoveAll.Click
      ' Remove all selected Rows from the dataGridViewUsersToImport.
      Me.EmptyDataGrid()
      Me.UpdateUserList()
      determineEnabled()

    End Sub

    Private Sub chkImportToGroup_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkImportToGroup.CheckedChanged
      If chkImportToGroup.Checked Then
        Me.txtSecurityManagerGroup.Enabled = True
      Else
        Me.txtSecurityManagerGroup.Enabled = False
      End If
    End Sub

    ''' <summary>
    ''' When the last row is removed, the import-to-group options are locked again.
    ''' </summary>
    Private Sub dataGridViewUsersToImport_RowsRemoved(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewRowsRemovedEventArgs) Handles dataGridViewUsersToImport.RowsRemoved
      If dataGridViewUsersToImport.RowCount < 1 Then
        Me.chkImportToGroup.Enabled = False
        Me.txtSecurityManagerGroup.Enabled = False
      End If
    End Sub

    ''' <summary>
    ''' Three selection events all reload the member grid; each call only rebinds the grid to the
    ''' stored table, so running it several times for one change gives the same result.
    ''' </summary>
    Private Sub txtGroups_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtGroups.SelectedIndexChanged
      UpdateUsersInGroup()
    End Sub
    Private Sub txtGroups_SelectedValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtGroups.SelectedValueChanged
      UpdateUsersInGroup()
    End Sub
    ''' <summary>
    ''' Binds the member grid to the stored member table of the selected group, so the grid shows
    ''' the same object kept in dicGroupMembers. The first column (Path) is hidden and Full Name
    ''' fills the width; these column settings run only when a table is bound.
    ''' </summary>
    Private Sub UpdateUsersInGroup()
      Dim selectedGroupName As KeyValuePair(Of Guid, String)

      If Not Me.txtGroups.SelectedItem Is Nothing Then
        selectedGroupName = CType(Me.txtGroups.SelectedItem, KeyValuePair(Of Guid, String))
      End If

      ' Load the users in the group corresponding to the selected group.
      If Me.dicGroupMembers.ContainsKey(selectedGroupName.Key) Then
        Me.dataGridViewSearchResults.DataSource = Me.dicGroupMembers.Item(selectedGroupName.Key)
      Else
        Me.dataGridViewSearchResults.DataSource = Nothing
      End If
      If dataGridViewSearchResults.ColumnCount > 0 Then
        dataGridViewSearchResults.Columns.Item(0).Visible = False
        dataGridViewSearchResults.Columns.Item(1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
      End If

    End Sub
    Private Sub txtGroups_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtGroups.SelectionChangeCommitted
      UpdateUsersInGroup()
    End Sub
End Class
