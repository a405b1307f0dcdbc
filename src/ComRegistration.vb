Imports Microsoft.Win32

''' <summary>
''' Registry keys that mark a COM-visible class as an ActiveX control, under its CLSID.
''' </summary>
Friend Module ComRegistration

    Private Function ClsidKey(ByVal t As Type) As String
        Return "CLSID\{" & t.GUID.ToString().ToUpper() & "}"
    End Function

    Public Sub RegisterControl(ByVal t As Type)
        Using key As RegistryKey = Registry.ClassesRoot.CreateSubKey(ClsidKey(t))
            key.CreateSubKey("Control").Close()
            Using misc As RegistryKey = key.CreateSubKey("MiscStatus")
                ' OLEMISC: recompose on resize, can't link, inside out, activate when visible, set client site first.
                misc.SetValue("", "131457")
            End Using
            Using version As RegistryKey = key.CreateSubKey("Version")
                version.SetValue("", t.Assembly.GetName().Version.Major & "." & t.Assembly.GetName().Version.Minor)
            End Using
        End Using
    End Sub

    Public Sub UnregisterControl(ByVal t As Type)
        Using key As RegistryKey = Registry.ClassesRoot.OpenSubKey(ClsidKey(t), True)
            If key Is Nothing Then Exit Sub
            key.DeleteSubKey("Control", False)
            key.DeleteSubKey("MiscStatus", False)
            key.DeleteSubKey("Version", False)
        End Using
    End Sub

End Module
