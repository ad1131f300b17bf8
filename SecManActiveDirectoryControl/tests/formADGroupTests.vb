''' <summary>Runs against the test directory that stubs/ldap/start-slapd.sh starts.</summary>
<TestFixture>
Public Class formADGroupTests

    Public Const Domain As String = "localhost"
    Public Const UserId As String = "CN=admin,DC=secman,DC=test"
    Public Const Password As String = "secret"

    ''' <summary>Finds a child control of the shown control by its designer name.</summary>
    Public Shared Function Find(Of T As Control)(ByVal objControl As Control, ByVal sName As String) As T
        Return CType(objControl.Controls.Find(sName, True)(0), T)
    End Function

    ''' <summary>The Full Name column of the member grid.</summary>
    Public Shared Function Members(ByVal objControl As Control) As String()
        Dim objGrid As DataGridView = Find(Of DataGridView)(objControl, "dataGridViewSearchResults")
        Return objGrid.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells("Full Name").Value)).ToArray()
    End Function

    <Test>
    Public Sub ConnectListsMatchingGroupsAndTheirMembers()
        Using objForm As New Form, objControl As New formADGroup()
            objForm.Controls.Add(objControl)
            objForm.Show()
            objControl.AddDomain(Domain, UserId, Password, "Op")
            Find(Of Button)(objControl, "btnBrowseDomain").PerformClick()
            Find(Of Button)(objControl, "btnConnect").PerformClick()

            ' "Op" is searched as a prefix; members outside an OU-path are left out of the grid.
            Dim cboGroups As ComboBox = Find(Of ComboBox)(objControl, "cboGroups")
            Assert.AreEqual(1, cboGroups.Items.Count)
            Assert.AreEqual("Operators", cboGroups.Text)
            CollectionAssert.AreEqual({"Ann Smith", "Bob Jones", "Shift Leads"}, Members(objControl))

            ' Text holding * is used as typed; a group of one member lists it.
            Find(Of TextBox)(objControl, "txtFilter").Text = "*Lead*"
            Find(Of Button)(objControl, "btnConnect").PerformClick()
            CollectionAssert.AreEqual({"Carl Brown"}, Members(objControl))

            Find(Of Button)(objControl, "btnHideBrowse").PerformClick()
            Dim sGroup As String = Nothing
            objControl.GetGroup(sGroup)
            Assert.AreEqual("Shift Leads", sGroup)
        End Using
    End Sub

End Class
