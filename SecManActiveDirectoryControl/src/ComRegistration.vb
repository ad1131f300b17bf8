' Registers a control's class as an ActiveX control under HKEY_CLASSES_ROOT\CLSID, as regasm's
' ComRegisterFunction asks, and removes what it added on unregistration.
Imports Microsoft.Win32

Friend Module ComRegistration

    Private Function ClassKeyName(ByVal t As Type) As String
        Return "CLSID\" & t.GUID.ToString("B").ToUpper()
    End Function

    Friend Sub RegisterControl(ByVal t As Type)
        Using objKey As RegistryKey = Registry.ClassesRoot.CreateSubKey(ClassKeyName(t))
            objKey.CreateSubKey("Control").Close()
            Using objMiscStatus As RegistryKey = objKey.CreateSubKey("MiscStatus")
                ' OLEMISC_RECOMPOSEONRESIZE, CANTLINKINSIDE, INSIDEOUT, ACTIVATEWHENVISIBLE, SETCLIENTSITEFIRST
                objMiscStatus.SetValue("", "131457")
            End Using
            Using objVersion As RegistryKey = objKey.CreateSubKey("Version")
                objVersion.SetValue("", t.Assembly.GetName().Version.ToString(2))
            End Using
        End Using
    End Sub

    Friend Sub UnregisterControl(ByVal t As Type)
        Using objKey As RegistryKey = Registry.ClassesRoot.OpenSubKey(ClassKeyName(t), True)
            If objKey IsNot Nothing Then
                objKey.DeleteSubKey("Control", False)
                objKey.DeleteSubKey("MiscStatus", False)
                objKey.DeleteSubKey("Version", False)
            End If
        End Using
    End Sub

End Module
