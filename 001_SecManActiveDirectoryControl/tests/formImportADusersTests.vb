<TestFixture>
Public Class formImportADusersTests

    <Test>
    Public Sub GroupsAreSortedIntoTheImportList()
        Using objControl As New formImportADusers()
            objControl.AddGroup("Operators")
            objControl.AddGroup("Engineers")
            objControl.AddGroup("Supervisors")
            CollectionAssert.AreEqual({"Engineers", "Operators", "Supervisors"}, objControl.GroupsList)
            objControl.RefreshSecManGroups()
            Assert.AreEqual("Engineers", objControl.ImportToGroupName())
        End Using
    End Sub

End Class
