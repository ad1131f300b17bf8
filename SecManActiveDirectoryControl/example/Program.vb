' Example host: one form holding both controls, filled through their public members.
' Arguments: domain (the directory's host), user and password; the README's command gives the test directory's.
Module Program

    Sub Main(ByVal args() As String)
        Dim sDomain As String = If(args.Length > 0, args(0), "localhost")
        Dim sUserId As String = If(args.Length > 1, args(1), "")
        Dim sPassword As String = If(args.Length > 2, args(2), "")

        Dim objGroup As New formADGroup With {.Dock = DockStyle.Top}
        objGroup.AddDomain(sDomain, sUserId, sPassword, "")

        Dim objImport As New formImportADusers With {.Dock = DockStyle.Fill}
        objImport.PrimaryDomainServer = sDomain
        objImport.AddGroup("Operators")
        objImport.AddGroup("Engineers")
        objImport.RefreshSecManGroups()

        Dim objForm As New Form With {.Text = "Security AD controls", .Width = 900, .Height = 900}
        objForm.Controls.Add(objImport)
        objForm.Controls.Add(objGroup)
        Application.Run(objForm)
    End Sub

End Module
