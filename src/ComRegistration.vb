''' <summary>
''' Writes and removes the registry entries under HKEY_CLASSES_ROOT\CLSID\{guid} that a COM host
''' looks for to list a .NET class as an ActiveX control. RegisterControl adds an empty Control key
''' and default values for MiscStatus, TypeLib and Version. UnregisterControl deletes those same
''' four subkeys by name from SubKeys and leaves the CLSID key itself in place.
''' </summary>
Friend Module ComRegistration

    'OLEMISC_RECOMPOSEONRESIZE Or OLEMISC_INSIDEOUT Or OLEMISC_ACTIVATEWHENVISIBLE Or OLEMISC_SETCLIENTSITEFIRST
    Private Const OleMiscStatus As Integer = &H1 Or &H80 Or &H100 Or &H20000

    ''' <summary>
    ''' This must name every subkey that RegisterControl writes, or unregistering leaves that subkey
    ''' behind.
    ''' </summary>
    Private ReadOnly SubKeys As String() = {"Control", "MiscStatus", "TypeLib", "Version"}

    Private Function ClassKeyName(ByVal t As Type) As String
        ' The "B" format wraps the GUID in braces, the form used for CLSID key names.
        Return "CLSID\" & t.GUID.ToString("B")
    End Function

    Private Sub WriteDefaultValue(ByVal classKey As Microsoft.Win32.RegistryKey, ByVal name As String, ByVal value As String)
        Using key = classKey.CreateSubKey(name)
            key.SetValue("", value)
        End Using
    End Sub

    'Marks the class as an ActiveX control, so that a COM host lists and sites it.
    Friend Sub RegisterControl(ByVal t As Type)
        ' The assembly must carry a GuidAttribute, whose value is written as the TypeLib entry.
        Dim typeLibId = DirectCast(Attribute.GetCustomAttribute(t.Assembly, GetType(Runtime.InteropServices.GuidAttribute)), Runtime.InteropServices.GuidAttribute).Value
        Dim version As Version = t.Assembly.GetName().Version

        Using classKey = Microsoft.Win32.Registry.ClassesRoot.CreateSubKey(ClassKeyName(t))
            classKey.CreateSubKey("Control").Close()
            ' The four flags add up to 1 + 128 + 256 + 131072, written as the decimal string
            ' "131457".
            WriteDefaultValue(classKey, "MiscStatus", OleMiscStatus.ToString())
            WriteDefaultValue(classKey, "TypeLib", New Guid(typeLibId).ToString("B"))
            WriteDefaultValue(classKey, "Version", version.Major & "." & version.Minor)
        End Using
    End Sub

    Friend Sub UnregisterControl(ByVal t As Type)
        Using classKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(ClassKeyName(t), True)
            ' A class that was never registered has nothing to remove, so unregistering twice does
            ' not throw.
            If classKey Is Nothing Then
                Return
            End If

            For Each name As String In SubKeys
                ' Passing False means a subkey that is already gone raises no exception.
                classKey.DeleteSubKeyTree(name, False)
            Next
        End Using
    End Sub

End Module
