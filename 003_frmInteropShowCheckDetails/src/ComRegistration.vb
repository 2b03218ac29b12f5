''' <summary>
''' Called by COM registration (regasm) only: adds to or removes from the class's CLSID key the
''' entries that mark it as an ActiveX control for COM hosts.
''' </summary>
Friend Module ComRegistration

    ''' <summary>
    ''' Builds the CLSID key path from the class's Guid in braced form, and both register and
    ''' unregister use this same name.
    ''' </summary>
    Private Function ClsidKeyName(ByVal t As Type) As String
        Return "CLSID\" & t.GUID.ToString("B")
    End Function

    ''' <summary>
    ''' A failure at any step is rethrown wrapped with the type's name, so subkeys created before
    ''' the failure stay in place.
    ''' </summary>
    Public Sub RegisterControl(ByVal t As Type)
        Try
            Using oKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(ClsidKeyName(t))
                ' Creates an empty Control subkey and closes its handle at once.
                oKey.CreateSubKey("Control").Close()
                Using oSub As Microsoft.Win32.RegistryKey = oKey.CreateSubKey("MiscStatus")
                    ' OLEMISC_RECOMPOSEONRESIZE, CANTLINKINSIDE, INSIDEOUT, ACTIVATEWHENVISIBLE, SETCLIENTSITEFIRST
                    oSub.SetValue("", "131457")
                End Using
                Using oSub As Microsoft.Win32.RegistryKey = oKey.CreateSubKey("TypeLib")
                    ' This is the type library of the whole assembly, not of the single type.
                    oSub.SetValue("", Runtime.InteropServices.Marshal.GetTypeLibGuidForAssembly(t.Assembly).ToString("B"))
                End Using
                Using oSub As Microsoft.Win32.RegistryKey = oKey.CreateSubKey("Version")
                    Dim oVersion As Version = t.Assembly.GetName().Version
                    ' Only major and minor are written, for example 2.1 for assembly version
                    ' 2.1.0.0.
                    oSub.SetValue("", oVersion.Major & "." & oVersion.Minor)
                End Using
            End Using
        Catch ex As Exception
            Throw New ComRegistrationException("Fail to register " & t.FullName & " as an ActiveX control", ex)
        End Try
    End Sub

    Public Sub UnregisterControl(ByVal t As Type)
        Try
            Using oKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(ClsidKeyName(t), True)
                ' When the class was never registered there is no key, so this returns without
                ' error.
                If oKey Is Nothing Then Exit Sub
                For Each sName As String In New String() {"Control", "MiscStatus", "TypeLib", "Version"}
                    ' Passing False skips a missing subkey, so a partly registered class is still
                    ' cleaned.
                    oKey.DeleteSubKeyTree(sName, False)
                Next
            End Using
        Catch ex As Exception
            Throw New ComRegistrationException("Fail to unregister " & t.FullName & " as an ActiveX control", ex)
        End Try
    End Sub

End Module
