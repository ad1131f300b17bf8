''' <summary>
''' Tests formImportADusers, using the child-finding helpers and test-directory credentials of
''' formADGroupTests. The first test needs no directory: groups added by name come back sorted, and
''' refreshing picks the first as the import group. The other two connect to the directory and drive
''' the child controls: connecting lists groups, and choosing one fills the search grid, whose rows
''' move into the import list through Add, Add All, Remove and Remove All. The last test checks that
''' a search finding nothing resets what was queued for import.
''' </summary>
<TestFixture>
Public Class formImportADusersTests

    <Test>
    Public Sub GroupsAreSortedIntoTheImportList()
        Using objControl As New formImportADusers()
            objControl.AddGroup("Operators")
            objControl.AddGroup("Engineers")
            objControl.AddGroup("Supervisors")
            ' Groups go in as Operators, Engineers, Supervisors and are expected back
            ' alphabetically, so the list is kept sorted rather than in adding order.
            CollectionAssert.AreEqual({"Engineers", "Operators", "Supervisors"}, objControl.GroupsList)
            objControl.RefreshSecManGroups()
            ' After a refresh with no group chosen, the expected import group is the first in
            ' sorted order.
            Assert.AreEqual("Engineers", objControl.ImportToGroupName())
        End Using
    End Sub

    ''' <summary>Runs against the test directory that stubs/ldap/start-slapd.sh starts.</summary>
    <Test>
    Public Sub SearchListsMembersThatAreAddedAndRemovedForImport()
        Using objForm As New Form, objControl As New formImportADusers()
            objForm.Controls.Add(objControl)
            objForm.Show()
            objControl.AddGroup("Operators")
            objControl.RefreshSecManGroups()
            formADGroupTests.Find(Of TextBox)(objControl, "txtDomain").Text = formADGroupTests.Domain
            formADGroupTests.Find(Of TextBox)(objControl, "txtUsername").Text = formADGroupTests.UserId
            formADGroupTests.Find(Of TextBox)(objControl, "txtPassword").Text = formADGroupTests.Password
            formADGroupTests.Find(Of Button)(objControl, "btnConnect").PerformClick()

            Dim txtGroups As ComboBox = formADGroupTests.Find(Of ComboBox)(objControl, "txtGroups")
            ' Connecting is expected to list all three groups in the test directory.
            Assert.AreEqual(3, txtGroups.Items.Count)
            ' Choosing a group fills the search grid, which lists the nested group beside the
            ' users.
            txtGroups.SelectedIndex = txtGroups.FindStringExact("Operators")
            CollectionAssert.AreEqual({"Ann Smith", "Bob Jones", "Shift Leads"}, formADGroupTests.Members(objControl))

            ' Add takes the selected member under its user principal name, Add All the rest once
            ' each; a member without one (the nested group) is added under its account name.
            Dim objResults As DataGridView = formADGroupTests.Find(Of DataGridView)(objControl, "dataGridViewSearchResults")
            ' Row 1 is Bob Jones by the grid order asserted above.
            objResults.ClearSelection()
            objResults.Rows(1).Selected = True
            formADGroupTests.Find(Of Button)(objControl, "btnAdd").PerformClick()
            Assert.AreEqual({{"Bob Jones", "bob"}}, objControl.strUsersToImport)
            formADGroupTests.Find(Of Button)(objControl, "btnAddAll").PerformClick()
            ' Add All appends Ann Smith and Shift Leads after the Bob Jones already queued,
            ' keeping grid order and skipping Bob.
            Assert.AreEqual({{"Bob Jones", "bob"}, {"Ann Smith", "ann"}, {"Shift Leads", "ShiftLeads"}}, objControl.strUsersToImport)
            Assert.IsTrue(objControl.ReadyToImport)

            Dim objImport As DataGridView = formADGroupTests.Find(Of DataGridView)(objControl, "dataGridViewUsersToImport")
            objImport.ClearSelection()
            objImport.Rows(0).Selected = True
            formADGroupTests.Find(Of Button)(objControl, "btnRemove").PerformClick()
            ' Removing row 0 (Bob Jones) leaves the other two in their order.
            Assert.AreEqual({{"Ann Smith", "ann"}, {"Shift Leads", "ShiftLeads"}}, objControl.strUsersToImport)

            formADGroupTests.Find(Of CheckBox)(objControl, "chkImportToGroup").Checked = True
            Assert.IsTrue(objControl.ImportUsersToGroupChecked())
            ' With the box ticked, the import group follows the group chosen in txtGroups rather
            ' than the first sorted one.
            Assert.AreEqual("Operators", objControl.ImportToGroupName())

            formADGroupTests.Find(Of Button)(objControl, "btnRemoveAll").PerformClick()
            ' Once the import list is empty, the control reports it is not ready.
            Assert.IsFalse(objControl.ReadyToImport)
        End Using
    End Sub

    ''' <summary>A search that finds nothing shows a message box, which the timer closes, and resets the form.</summary>
    <Test>
    Public Sub SearchThatFindsNothingEmptiesTheImportList()
        Using objForm As New Form, objControl As New formImportADusers(), objTimer As New Timer()
            objForm.Controls.Add(objControl)
            objForm.Show()
            ' The list is copied before closing because each Close changes OpenForms while it is
            ' being walked.
            AddHandler objTimer.Tick, Sub() Application.OpenForms.Cast(Of Form).Where(Function(f) f IsNot objForm).ToList().ForEach(Sub(f) f.Close())
            objTimer.Interval = 200
            objTimer.Start()
            ' Credentials are refilled on every pass so each search starts from the same input,
            ' whatever the previous one left.
            For Each sFilter As String In {"Operators", "Nobody", "Engineers"}
                formADGroupTests.Find(Of TextBox)(objControl, "txtDomain").Text = formADGroupTests.Domain
                formADGroupTests.Find(Of TextBox)(objControl, "txtUsername").Text = formADGroupTests.UserId
                formADGroupTests.Find(Of TextBox)(objControl, "txtPassword").Text = formADGroupTests.Password
                formADGroupTests.Find(Of TextBox)(objControl, "txtFilter").Text = sFilter
                formADGroupTests.Find(Of Button)(objControl, "btnConnect").PerformClick()
                If sFilter = "Nobody" Then
                    Assert.IsFalse(objControl.ReadyToImport)
                Else
                    formADGroupTests.Find(Of Button)(objControl, "btnAddAll").PerformClick()
                End If
            Next
            ' Only the Engineers member remains; the Operators members queued on the first pass
            ' were dropped by the empty search.
            Assert.AreEqual({{"Ann Smith", "ann"}}, objControl.strUsersToImport)
        End Using
    End Sub

End Class
