' Lets a COM host embed a group picker. The user chooses or types a domain and credentials and
' presses Connect, and the control queries the directory for groups whose common name matches the
' filter, caching each group's member list under the group's GUID. btnConnect_Click checks the
' inputs and calls DoWorkSynchronously, which fills dicGroupNames and dicGroupMembers and passes a
' result code to SearchFinished; that either binds the group combo through PopulateLists or shows
' a message and calls ResetInterface. The host preloads domains with AddDomain and SetDomain,
' seeds a group with SetGroup, and reads the outcome back with GetDomain and GetGroup.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.DirectoryServices

''' <summary>
''' ComClass publishes this class's public members to COM under the three identifiers below, so
''' hosts registered against them depend on those values staying the same.
''' </summary>
<ComClass(formADGroup.ClassId, formADGroup.InterfaceId, formADGroup.EventsId)> _
Public Class formADGroup
    Inherits System.Windows.Forms.UserControl

#Region "COM Registration"

    ''' <summary>
    ''' Identity strings for the class, its interface and its event interface, in the order ComClass
    ''' takes them.
    ''' </summary>
    Public Const ClassId As String = "56A70751-D9F5-4EEF-B401-AB274138824E"
    Public Const InterfaceId As String = "0FED36B7-B2BD-4D4D-A015-8C12B9C747B0"
    Public Const EventsId As String = "0D272405-E1A3-4621-AACC-750CE705EA06"

    ''' <summary>
    ''' Called during COM registration of the assembly; hands the control's type to the toolkit's
    ''' registration helper.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never)> _
    <ComRegisterFunction()> _
    Private Shared Sub Register(ByVal t As Type)
        ComRegistration.RegisterControl(t)
    End Sub

    ''' <summary>
    ''' Counterpart of Register, run when the assembly is unregistered.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never)> _
    <ComUnregisterFunction()> _
    Private Shared Sub Unregister(ByVal t As Type)
        ComRegistration.UnregisterControl(t)
    End Sub

#End Region

#Region "Active X UserControl classes did not bubble Click and DblClick events - need to do it manually"
    ''' <summary>
    ''' Shadows the base Click so the host gets a parameterless event, raised from the base Click
    ''' handler below; DblClick is raised the same way from DoubleClick.
    ''' </summary>
    Public Shadows Event Click()
    Public Event DblClick()

    Private Sub InteropUserControl_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
        RaiseEvent Click()
    End Sub

    Private Sub InteropUserControl_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DoubleClick
        RaiseEvent DblClick()
    End Sub
#End Region

#Region "Property Implementation"
    ''' <summary>
    ''' Declared here so Visible and Enabled belong to this class's COM interface; both read and
    ''' write the base property unchanged.
    ''' </summary>
    Public Shadows Property Visible() As Boolean
        Get
            Return MyBase.Visible
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Visible = Value
        End Set
    End Property

    Public Shadows Property Enabled() As Boolean
        Get
            Return MyBase.Enabled
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Enabled = Value
        End Set
    End Property

    ''' <summary>
    ''' COM hosts pass colors as OLE color integers, so this converts to and from the base ForeColor
    ''' through the toolkit helpers; BackgroundColor does the same for BackColor.
    ''' </summary>
    Public Property ForegroundColor() As Integer
        Get
            Return ActiveXControlHelpers.GetOleColorFromColor(MyBase.ForeColor)
        End Get
        Set(ByVal Value As Integer)
            MyBase.ForeColor = ActiveXControlHelpers.GetColorFromOleColor(Value)
        End Set
    End Property

    Public Property BackgroundColor() As Integer
        Get
            Return ActiveXControlHelpers.GetOleColorFromColor(MyBase.BackColor)
        End Get
        Set(ByVal Value As Integer)
            MyBase.BackColor = ActiveXControlHelpers.GetColorFromOleColor(Value)
        End Set
    End Property

    ''' <summary>
    ''' Background images are refused: the getter always returns Nothing, and the setter clears the
    ''' base image, showing a message first when a non-Nothing image is passed.
    ''' </summary>
    Public Overloads Overrides Property BackgroundImage() As System.Drawing.Image
        Get
            Return Nothing
        End Get
        Set(ByVal Value As System.Drawing.Image)
            If (Not Value Is Nothing) Then
                MsgBox("Setting the background image of an Interop UserControl is not supported, please use a PictureBox instead.", MsgBoxStyle.Information)
            End If
            MyBase.BackgroundImage = Nothing
        End Set
    End Property

#End Region

#Region "Method Implementation"
    Public Overrides Sub Refresh()
        MyBase.Refresh()
    End Sub

#End Region

#Region "Focus Handling Code"

    'ActiveX controls need to explictly handle getting and losing focus.  The
    'following two event handlers, the constructor and the WndProc provide
    'an example of how to do a correct implementation.

    Private Sub UserControl_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LostFocus

        'We get LostFocus when the control is hidden - we should make no
        'assumptions about the state of the control when this happens.
        ActiveXControlHelpers.HandleFocus(Me)

    End Sub

    ''' <summary>
    ''' OnCreateControl is called explicitly once the designer layout is built, instead of waiting
    ''' for Windows Forms to call it.
    ''' </summary>
    Public Sub New()
        'Required for Windows Form Designer support
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        OnCreateControl()
    End Sub

    ''' <summary>
    ''' The LinkDemand means code that links to this override must hold unmanaged-code permission.
    ''' </summary>
    <SecurityPermission(SecurityAction.LinkDemand, Flags:=SecurityPermissionFlag.UnmanagedCode)> _
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        'Traps the WM_SETFOCUS, WM_PARENTNOTIFY and WM_DESTROY messages so that
        'focus and disposal stay in step with the ActiveX host.

        Const WM_SETFOCUS As Integer = &H7
        Const WM_PARENTNOTIFY As Integer = &H210
        Const WM_LBUTTONDOWN As Integer = &H201
        Const WM_RBUTTONDOWN As Integer = &H204
        Const WM_DESTROY As Integer = &H2

        ' Enter is raised by hand for WM_SETFOCUS and for child mouse clicks, and WM_DESTROY
        ' disposes the control unless disposal is already under way.
        If m.Msg = WM_SETFOCUS Then
            'We get WM_SETFOCUS directly when we gets focus via tabbing or clicking either
            'a contained control or part of the form that's not covered by a child control,
            'but not if we have focus initialized programmatically (because the handle doesn't
            'exist, the call gets queued by Windows and not drained).  This is why we need
            'to handle both GotFocus and Enter. 

            OnEnter(New System.EventArgs())

        ElseIf m.Msg = WM_PARENTNOTIFY AndAlso _
            (m.WParam.ToInt32 = WM_LBUTTONDOWN OrElse m.WParam.ToInt32 = WM_RBUTTONDOWN) Then
            'A mouse click on a child control brings the focus into the UserControl
            If (Not ContainsFocus) Then
                ' Enter is raised only when focus came from outside, so clicks that move between
                ' child controls don't raise it again.
                OnEnter(New System.EventArgs)
            End If
        ElseIf (m.Msg = WM_DESTROY) AndAlso (Not Me.IsDisposed) AndAlso (Not Me.Disposing) Then
            'Check if the control's underlying handle is about to be destroyed
            Me.Dispose()
        End If

        ' Every message, including those handled above, still reaches the base WndProc.
        MyBase.WndProc(m)

    End Sub

    ''' <summary>
    ''' Wires each added child to ValidationHandler, so a child losing focus lets this control raise
    ''' its own Leave and validation events.
    ''' </summary>
    Private Sub InteropUserControl_ControlAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles MyBase.ControlAdded
        'This call is required for the focus handlers to be wired up onto new child controls
        ActiveXControlHelpers.WireUpHandlers(e.Control, AddressOf ValidationHandler)
    End Sub

    ''' <summary>
    ''' Does nothing while focus is still inside the control. Otherwise it raises Leave, and when
    ''' CausesValidation is set it raises Validating, then either returns focus to the active child
    ''' if a handler cancelled or raises Validated.
    ''' </summary>
    Friend Sub ValidationHandler(ByVal sender As Object, ByVal e As System.EventArgs)
        If (ContainsFocus) Then
            'Ignore things that we just forward to our child controls
            Return
        End If

        OnLeave(e)

        If (CausesValidation) Then
            Dim ceaValidation As New System.ComponentModel.CancelEventArgs()
            OnValidating(ceaValidation)
            If ceaValidation.Cancel AndAlso Me.ActiveControl IsNot Nothing Then
                Me.ActiveControl.Focus()
            Else
                OnValidated(e)
            End If
        End If

    End Sub
#End Region

    ''' <summary>
    ''' One host-supplied domain entry held in cboDomain. ToString returns Name, so the combo shows
    ''' the domain name, and selecting the entry copies its other fields into the text boxes.
    ''' </summary>
    Private Class Domain

        Public Name As String
        Public UserId As String
        Public Password As String
        Public GroupFilter As String

        Public Sub New()
            Me.Name = ""
            Me.UserId = ""
            Me.Password = ""
            Me.GroupFilter = ""
        End Sub

        Public Overrides Function ToString() As String
            Return Name
        End Function

    End Class

    ''' <summary>
    ''' Outcome of a search, set in DoWorkSynchronously and turned into a message and interface
    ''' state by SearchFinished.
    ''' </summary>
    Private Enum ActiveDirectoryQueryResult
        Success
        NoResults
        ServerNotFound
        NotAuthorised
        Other
    End Enum

    Dim dtSelectedUsers As DataTable = New DataTable
    Dim thisLocalDomain As String
    Dim thisPDC As String
    Dim sUnknownError As String
    ' Variables used for Searches
    Dim sDomain As String
    ''' <summary>
    ''' Together with sDomain, set trimmed by btnConnect_Click and read by DoWorkSynchronously, so
    ''' the search uses the inputs as they were when Connect was pressed.
    ''' </summary>
    Dim sUserName As String
    Dim sPassword As String
    ''' <summary>
    ''' Both dictionaries are keyed by each group's directory GUID. dicGroupNames feeds cboGroups
    ''' and dicGroupMembers holds the member table shown in the grid. DoWorkSynchronously clears and
    ''' refills them together.
    ''' </summary>
    Private dicGroupNames As Dictionary(Of Guid, String) = New Dictionary(Of Guid, String)
    Private dicGroupMembers As Dictionary(Of Guid, DataTable) = New Dictionary(Of Guid, DataTable)

    Private Delegate Sub interfaceControlsDelegate()

#Region "Setup"

    ''' <summary>
    ''' Drops the first three characters, the naming prefix such as CN=, cuts everything from the
    ''' first ",OU=" onward, then removes escaping backslashes. Example: "CN=Doe\,
    ''' Pat,OU=Staff,DC=example,DC=com" gives "Doe\, Pat", then "Doe, Pat".
    ''' </summary>
    Private Function GetFullNameFromPath(ByVal sPath) As String

        Dim intpos As Integer
        Dim strFullName As String

        strFullName = sPath.Remove(0, 3)

        intpos = strFullName.IndexOf(",OU=")

        If intpos >= 0 Then
            strFullName = strFullName.Remove(intpos)
        End If

        strFullName = strFullName.Replace("\", "")

        Return strFullName

    End Function

    ''' <summary>
    ''' Backslash is escaped first so the backslashes added by the later replacements aren't escaped
    ''' again. Leaving * as typed is what lets the user's text act as a wild card. Example: "Sales
    ''' (EU)*" becomes "Sales \28EU\29*".
    ''' </summary>
    Private Function EscapeLdapFilterValue(ByVal sValue As String) As String

        ' Escape filter syntax characters; the wild card (*) is left as typed
        Return sValue.Replace("\", "\5c").Replace("(", "\28").Replace(")", "\29").Replace(vbNullChar, "\00")

    End Function

    ''' <summary>
    ''' Runs the group search on the UI thread and stores, for each result, the group's display name
    ''' and a two-column Path and Full Name member table under its GUID. Once the Try is entered,
    ''' the Finally block hands a result code to SearchFinished on every path.
    ''' </summary>
    Private Sub DoWorkSynchronously()

        Dim searchResults As ActiveDirectoryQueryResult

        ' Clearing first keeps results from an earlier Connect out of this one, and lets the Add
        ' calls below accept groups that were seen before.
        dicGroupNames.Clear()
        dicGroupMembers.Clear()

        ' DirectoryEntry binds lazily, so a bad server or bad credentials only show up once the
        ' search runs inside the Try below.
        Dim adEntry As DirectoryEntry = New DirectoryEntry("LDAP://" & sDomain)

        adEntry.Username = sUserName
        adEntry.Password = sPassword

        Dim directorySearch As DirectorySearcher = New DirectorySearcher(adEntry)

        ' An empty filter lists every group, text containing * is used as typed, and other text
        ' gets * appended for a prefix match. Example: "Fin" gives
        ' (&(objectCategory=group)(cn=Fin*)).
        If txtFilter.Text.Length > 0 Then
            If txtFilter.Text.Contains("*") Then
                directorySearch.Filter = "(&(objectCategory=group)(cn=" & EscapeLdapFilterValue(txtFilter.Text) & "))"
            Else
                directorySearch.Filter = "(&(objectCategory=group)(cn=" & EscapeLdapFilterValue(txtFilter.Text) & "*))"
            End If
        Else
            directorySearch.Filter = "(objectCategory=group)"
        End If

        directorySearch.PropertiesToLoad.Add("name")
        directorySearch.PropertiesToLoad.Add("member")

        ' Counts every result, including ones whose processing fails, so the Finally block can
        ' warn about large result sets.
        Dim intCount As Integer = 0
        Dim groupResults As SearchResultCollection = Nothing

        Try
            Dim groupResult As System.DirectoryServices.SearchResult = Nothing

            ' Connection and logon errors from the search reach the outer Catch, while an error on
            ' a single group is caught inside, so the loop moves on to the next group.
            groupResults = directorySearch.FindAll()
            For Each groupResult In groupResults
                intCount += 1
                Try

                    Dim drow As DataRow
                    Dim entry As DirectoryEntry = groupResult.GetDirectoryEntry()
                    Dim dTableMemberNames As New DataTable

                    dTableMemberNames.Columns.Add("Path")
                    dTableMemberNames.Columns.Add("Full Name")

                    ' The member value is Nothing for no members, a single String for one member,
                    ' or an array for several, hence the branches below. In each case only paths
                    ' containing ",OU=" are listed.
                    Dim members As Object = entry.Properties("member").Value

                    If Not members Is Nothing Then
                        If members.GetType().Equals(GetType(String)) Then
                            If members.IndexOf(",OU=") <> -1 Then
                                drow = dTableMemberNames.NewRow()
                                drow(0) = members.ToString()
                                drow(1) = GetFullNameFromPath(members.ToString())
                                dTableMemberNames.Rows.Add(drow)
                            End If
                        Else
                            Dim sPath As String
                            For Each sPath In members
                                If sPath.IndexOf(",OU=") <> -1 Then
                                    Dim drowFromVariant As DataRow = dTableMemberNames.NewRow()
                                    drowFromVariant(0) = sPath
                                    drowFromVariant(1) = GetFullNameFromPath(sPath.ToString())
                                    dTableMemberNames.Rows.Add(drowFromVariant)
                                End If
                            Next
                        End If
                    End If

                    ' The group's display name is entry.Name without its first three characters,
                    ' the naming prefix. Add throws on a GUID already present, and the inner Catch
                    ' reports that.
                    dicGroupNames.Add(entry.Guid, entry.Name.Remove(0, 3))
                    dicGroupMembers.Add(entry.Guid, dTableMemberNames)
                    entry.Dispose()

                Catch ex As Exception
                    ' A failure before the Add calls leaves the group out of both dictionaries.
                    MsgBox(ex.Message & vbNewLine & ex.StackTrace, MsgBoxStyle.Exclamation)
                End Try
            Next

            ' groupResult still holds the last enumerated result, so Nothing here means the search
            ' yielded no groups. A last result with no properties also counts as no results.
            If groupResult Is Nothing Then
                searchResults = ActiveDirectoryQueryResult.NoResults
            Else
                If groupResult.Properties.Count > 0 Then
                    searchResults = ActiveDirectoryQueryResult.Success
                Else
                    searchResults = ActiveDirectoryQueryResult.NoResults
                End If
            End If

        Catch ex As Exception
            ' After the message is shown, the result code is chosen by matching the exception's
            ' message text. The code therefore depends on that exact wording.
            MsgBox(ex.Message, MsgBoxStyle.Critical)

            If ex.Message.Contains("The server is not operational.") Then
                searchResults = ActiveDirectoryQueryResult.ServerNotFound
            ElseIf ex.Message.Contains("Logon failure") Then
                searchResults = ActiveDirectoryQueryResult.NotAuthorised
            Else
                searchResults = ActiveDirectoryQueryResult.Other
            End If

        Finally
            ' SearchFinished runs whichever way the Try ends, including after the outer Catch.
            SearchFinished(searchResults)
            If groupResults IsNot Nothing Then groupResults.Dispose()
            directorySearch.Dispose()
            adEntry.Dispose()
            ' More than 999 results only adds a warning. The groups already gathered are still
            ' shown.
            If intCount > 999 Then
                MsgBox("There were a large number of groups returned and all of the groups may not be displayed." & vbNewLine & "Please enter a filter to reduce the number of results returned.", MsgBoxStyle.Exclamation, "Error: Too Many Groups Returned")
            ElseIf intCount = 0 Then
                searchResults = ActiveDirectoryQueryResult.NoResults
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Success binds the group list. Every other outcome shows a message and calls ResetInterface,
    ''' which re-enables the inputs and clears the groups and grid.
    ''' </summary>
    Private Sub SearchFinished(ByVal e As ActiveDirectoryQueryResult)

        Select Case e

            Case ActiveDirectoryQueryResult.Success
                PopulateLists()
            Case ActiveDirectoryQueryResult.NoResults
                MsgBox("No Results were returned." & vbNewLine & "Hint: Try a different filter.", MsgBoxStyle.Information, "No Results Returned")
                ResetInterface()
            Case ActiveDirectoryQueryResult.NotAuthorised
                MsgBox("Logon failure: unknown user name or bad password.", MsgBoxStyle.Exclamation, "Logon Failure")
                ResetInterface()
            Case ActiveDirectoryQueryResult.Other
                ' For Other, a message appears only when sUnknownError is Nothing or holds the
                ' null-reference text. Any other text goes straight to the reset.
                If Not sUnknownError Is Nothing Then
                    If sUnknownError = "Object reference not set to an instance of an object." Then
                        MsgBox("No Results for Query.", MsgBoxStyle.Information)
                    End If
                Else
                    MsgBox("Unknown Error", MsgBoxStyle.Exclamation)
                End If

                ResetInterface()
            Case ActiveDirectoryQueryResult.ServerNotFound
                MsgBox("The Active Directory server is not operational.", MsgBoxStyle.Exclamation, "Server is not operational")
                ResetInterface()
            Case Else
                MsgBox("Unknown Error", MsgBoxStyle.Exclamation)
                ResetInterface()
        End Select

    End Sub

    ''' <summary>
    ''' Re-enables the inputs that btnConnect_Click disabled. It binds cboGroups to dicGroupNames
    ''' through a BindingSource, which shows each Value and uses each GUID Key as the selected
    ''' value.
    ''' </summary>
    Private Sub PopulateLists()

        dataGridViewSearchResults.Enabled = True
        btnConnect.Enabled = True
        cboDomain.Enabled = True
        txtUsername.Enabled = True
        txtPassword.Enabled = True
        txtFilter.Enabled = True
        btnConnect.Text = "Connect"

        cboGroups.AutoCompleteCustomSource.Clear()
        ' With AutoCompleteSource set to ListItems in the designer, suggestions come from the
        ' bound items, so the custom list is dropped.
        cboGroups.AutoCompleteCustomSource = Nothing

        cboGroups.DataSource = New BindingSource(dicGroupNames, Nothing)
        cboGroups.DisplayMember = "Value"
        cboGroups.ValueMember = "Key"
        cboGroups.Enabled = True
        ' Selecting the first group raises SelectedIndexChanged, which fills the grid with that
        ' group's members.
        cboGroups.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Restores the state before a search: the group combo and grid are cleared and disabled, the
    ''' domain, credential and filter inputs are enabled, and focus moves to the domain box.
    ''' </summary>
    Private Sub ResetInterface()

        btnConnect.Text = "Connect"
        btnConnect.Enabled = True
        ' DataSource is cleared before Items.Clear because a bound ComboBox doesn't allow its
        ' Items to be changed directly.
        If Not cboGroups.DataSource Is Nothing Then
            cboGroups.DataSource = Nothing
            cboGroups.Items.Clear()
        End If
        If Not cboGroups.AutoCompleteCustomSource Is Nothing Then
            cboGroups.AutoCompleteCustomSource.Clear()
        End If
        cboGroups.Enabled = False
        dataGridViewSearchResults.Enabled = False
        dataGridViewSearchResults.DataSource = Nothing
        cboDomain.Enabled = True
        txtUsername.Enabled = True
        txtPassword.Enabled = True
        txtFilter.Enabled = True
        cboDomain.Focus()

    End Sub

    ''' <summary>
    ''' The browse panel starts hidden, so GetGroup reads txtGroup until the user opens it.
    ''' </summary>
    Private Sub onFormLoad(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        pnlBrowse.Visible = False
        cboDomain.Text = ""
        txtUsername.Text = ""
        txtPassword.Text = ""
        txtFilter.Text = ""
    End Sub

    Private Sub txtGroups_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        UpdateUsersInGroup()
    End Sub

    ''' <summary>
    ''' The selected item is a KeyValuePair bound from dicGroupNames, and its GUID Key looks up the
    ''' cached member table. When the key isn't cached, the grid is cleared.
    ''' </summary>
    Private Sub UpdateUsersInGroup()

        ' Get the current group selected
        Dim objSelectedItem As Object = cboGroups.SelectedItem
        Dim kvp As KeyValuePair(Of Guid, String)

        If objSelectedItem Is Nothing Then
            kvp = New KeyValuePair(Of Guid, String)
        Else
            kvp = CType(objSelectedItem, KeyValuePair(Of Guid, String))
        End If

        ' Display the users in this group
        If dicGroupMembers.ContainsKey(kvp.Key) Then
            dataGridViewSearchResults.DataSource = dicGroupMembers.Item(kvp.Key)
        Else
            dataGridViewSearchResults.DataSource = Nothing
        End If

        ' Resize columns
        If dataGridViewSearchResults.ColumnCount > 0 Then
            ' Column 0 holds the full Path and is hidden, leaving Full Name to fill the width. The
            ' check covers the cleared grid, which has no columns.
            dataGridViewSearchResults.Columns(0).Visible = False
            dataGridViewSearchResults.Columns(1).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Each call appends a new entry, even for a name already listed, and selects it. The selection
    ''' raises cboDomain_SelectedIndexChanged, which copies the user, password and group filter into
    ''' the text boxes.
    ''' </summary>
    Public Sub AddDomain(ByVal sDomain As String, ByVal sUserId As String, ByVal sPassword As String, ByVal sGroupFilter As String)

        Dim d As New Domain

        d.Name = sDomain
        d.UserId = sUserId
        d.Password = sPassword
        d.GroupFilter = sGroupFilter

        cboDomain.SelectedIndex = cboDomain.Items.Add(d)

    End Sub

    ''' <summary>
    ''' Returns what is in the inputs now, not the stored Domain entry, so the host receives any
    ''' edits the user made.
    ''' </summary>
    Public Sub GetDomain(ByRef sDomain As String, ByRef sUserId As String, ByRef sPassword As String, ByRef sGroupFilter As String)

        sDomain = cboDomain.Text
        sUserId = txtUsername.Text
        sPassword = txtPassword.Text
        sGroupFilter = txtFilter.Text

    End Sub

    ''' <summary>
    ''' With the browse panel open, the group picked in cboGroups is returned, or the filter text
    ''' when none is picked. With the panel closed, txtGroup is returned. The value is trimmed in
    ''' every case.
    ''' </summary>
    Public Sub GetGroup(ByRef sGroup As String)

        If pnlBrowse.Visible Then
            sGroup = Trim(cboGroups.Text)
            If Len(sGroup) = 0 Then
                sGroup = Trim(txtFilter.Text)
            End If
        Else
            sGroup = Trim(txtGroup.Text)
        End If

    End Sub

    ''' <summary>
    ''' Selects the first entry whose name matches the trimmed argument, ignoring case. With no
    ''' match the selection stays as it was. Every item is cast to Domain, so the list must hold
    ''' only AddDomain entries.
    ''' </summary>
    Public Sub SetDomain(ByVal sDomain As String)

        Dim iDomain As Integer
        Dim Domain As Domain
        For iDomain = 0 To cboDomain.Items.Count - 1
            Domain = cboDomain.Items(iDomain)
            If String.Compare(Domain.Name, Trim(sDomain), True) = 0 Then
                cboDomain.SelectedIndex = iDomain
                Exit For
            End If
        Next iDomain

    End Sub

    ''' <summary>
    ''' Closes the panel, clears earlier search results, and puts the trimmed name in both the
    ''' filter and txtGroup, so GetGroup returns it while the panel stays closed.
    ''' </summary>
    Public Sub SetGroup(ByVal sGroup As String)

        pnlBrowse.Visible = False
        ResetInterface()
        txtFilter.Text = Trim(sGroup)
        txtGroup.Text = txtFilter.Text

    End Sub


    ''' <summary>
    ''' GroupFilter goes into txtGroup, not txtFilter. txtFilter receives it when btnBrowseDomain
    ''' opens the panel.
    ''' </summary>
    Private Sub cboDomain_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboDomain.SelectedIndexChanged

        Dim Domain As Domain
        Domain = cboDomain.SelectedItem
        txtUsername.Text = Domain.UserId
        txtPassword.Text = Domain.Password
        txtGroup.Text = Domain.GroupFilter

    End Sub

    Private Sub txtGroups_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

        UpdateUsersInGroup()

    End Sub

    ''' <summary>
    ''' Closing the panel carries the choice back into txtGroup: the picked group, or else the
    ''' filter text, trimmed. This is the same rule GetGroup uses while the panel is open.
    ''' </summary>
    Private Sub btnHideBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHideBrowse.Click

        ' Hide the browse groups panel
        Dim sGroup As String
        pnlBrowse.Visible = False
        sGroup = Trim(cboGroups.Text)
        If Len(sGroup) = 0 Then
            sGroup = Trim(txtFilter.Text)
        End If
        txtGroup.Text = sGroup

    End Sub

    ''' <summary>
    ''' Copying txtGroup into the filter means Connect searches for that name, with * appended
    ''' unless it already contains one.
    ''' </summary>
    Private Sub btnBrowseDomain_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseDomain.Click

        ' Show the browse groups panel
        txtFilter.Text = txtGroup.Text
        pnlBrowse.Visible = True

    End Sub

    ''' <summary>
    ''' Refuses to search until the trimmed domain, user name and password are all present, and
    ''' focuses the first empty one. Inputs disabled here are enabled again by PopulateLists or
    ''' ResetInterface through SearchFinished.
    ''' </summary>
    Private Sub btnConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConnect.Click

        sDomain = cboDomain.Text.Trim()
        sUserName = txtUsername.Text.Trim()
        sPassword = txtPassword.Text.Trim()

        If sDomain.Length = 0 Then
            MsgBox("No address entered. Please enter the domain containing the Active Directory Server.", MsgBoxStyle.Exclamation, "Invalid Domain")
            cboDomain.Focus()
        ElseIf sUserName.Length = 0 Then
            MsgBox("No Username entered. Please enter a Username of a User that belongs to the domain containing the Active Directory Server.", MsgBoxStyle.Exclamation, "No Username")
            txtUsername.Focus()
        ElseIf sPassword.Length = 0 Then
            MsgBox("No Password entered. Please enter the Password for the User that belongs to the domain containing the Active Directory Server.", MsgBoxStyle.Exclamation, "No Password")
            txtPassword.Focus()
        Else
            Try
                btnConnect.Text = "Connecting.."
                btnConnect.Enabled = False
                cboDomain.Enabled = False
                txtUsername.Enabled = False
                txtPassword.Enabled = False
                dataGridViewSearchResults.Enabled = False
                cboGroups.Enabled = False

                ' The query runs on the UI thread, so the control doesn't respond until the
                ' directory returns.
                DoWorkSynchronously()

            Catch ex As Exception
                MsgBox(ex.Message, , "Security Manager Error")
                ResetInterface()
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Every change of selected group, including the one PopulateLists makes, refreshes the member
    ''' grid.
    ''' </summary>
    Private Sub cboGroups_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboGroups.SelectedIndexChanged

        UpdateUsersInGroup()

    End Sub

End Class
