''' <summary>
''' xUnit tests that drive InteropUserControl the way a COM host would, loading HostedControl by
''' path and type name from this test assembly. Most tests start from LoadedControl and then call
''' ExecuteMethod, the listing methods or the colour properties, and check what reaches the host's
''' events. Other tests fire protected WinForms events through reflection. Registration is checked
''' by invoking the control's non-public static COM register and unregister functions against the
''' real registry.
''' </summary>
Public Class InteropUserControlTests

    ''' <summary>
    ''' HostedControl is compiled into this same assembly, so its file path is the DLL that gets
    ''' loaded.
    ''' </summary>
    Private ReadOnly HostedPath As String = GetType(HostedControl).Assembly.Location
    ''' <summary>
    ''' Must equal HostedControl's full name, because the first test compares it with
    ''' GetType().FullName.
    ''' </summary>
    Private Const HostedType As String = "DalvoNix.Tests.HostedControl"

    Private Function LoadedControl() As InteropUserControl
        Dim uc As New InteropUserControl()
        uc.LoadControl(HostedPath, HostedType)
        Return uc
    End Function

    'Raises a protected event of a control, as Windows would.
    Private Shared Sub Raise(ByVal ctl As Control, ByVal onEvent As String)
        ' OnClick, OnLostFocus and the like are protected on Control, so reflection calls them
        ' with empty EventArgs.
        GetType(Control).GetMethod(onEvent, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(ctl, {EventArgs.Empty})
    End Sub

    <Fact>
    Public Sub LoadControlDocksTheHostedControl()
        Dim uc = LoadedControl()

        ' Loading must add exactly one child control.
        Dim hosted = Assert.Single(uc.Controls.Cast(Of Control)())
        Assert.Equal(HostedType, hosted.GetType().FullName)
        Assert.Equal(DockStyle.Fill, hosted.Dock)
        ' A missing file surfaces as FileNotFoundException. A type that exists but is not a
        ' control, such as this test class, surfaces as InvalidCastException.
        Assert.Throws(Of FileNotFoundException)(Sub() uc.LoadControl(Path.Combine(Path.GetTempPath(), "missing.dll"), HostedType))
        Assert.Throws(Of InvalidCastException)(Sub() uc.LoadControl(HostedPath, GetType(InteropUserControlTests).FullName))
    End Sub

    <Fact>
    Public Sub HostedEventsReachTheHost()
        Dim uc = LoadedControl()
        Dim raised As New List(Of String)
        AddHandler uc.ControlRaisedEvent, Sub(ByRef EventName As String, ByRef EventData As String) raised.Add(EventName & "=" & EventData)

        ' Raise returns EventData as the handler left it, and this handler leaves it unchanged.
        Assert.Equal("<a/>", uc.ExecuteMethod("Raise", "Changed", "<a/>"))
        Assert.Equal({"Changed=<a/>"}, raised)
        Assert.Equal("Changed", uc.BELMEVELEvent)
        Assert.Equal("<a/>", uc.BELMEVELEventData)

        'Script and refresh data is handed over in a file.
        Dim data = uc.ExecuteMethod("Raise", "DoRefreshGrid", "<rows/>")
        ' For DoRefreshGrid the data arrives as "file:" plus a path, and Substring(5) strips that
        ' five-character prefix.
        Assert.StartsWith("file:", data)
        Assert.Equal("<rows/>", File.ReadAllText(data.Substring(5)))
        Assert.Equal("DoRefreshGrid=" & data, raised.Last())
        Assert.Equal(data, uc.BELMEVELEventData)
        ' The test deletes the temp file itself.
        File.Delete(data.Substring(5))
    End Sub

    <Fact>
    Public Sub ExecuteMethodCallsTheHostedMethodByName()
        Dim uc = LoadedControl()

        Assert.Equal("a+b", uc.ExecuteMethod("Echo", "a", "b"))
        ' Fail throws, yet ExecuteMethod is expected to return the exception's message instead.
        ' The second parameter is omitted here.
        Assert.Equal("bad input", uc.ExecuteMethod("Fail", "bad input"))
        Assert.Equal("The MethodName 'Nothing' is invalid", Assert.ThrowsAny(Of Exception)(Function() uc.ExecuteMethod("Nothing")).Message)
        ' With no LoadControl call, the class name is empty.
        Assert.Equal("The ClassName '' is invalid", Assert.ThrowsAny(Of Exception)(Function() New InteropUserControl().ExecuteMethod("Echo")).Message)
    End Sub

    <Fact>
    Public Sub UnLoadControlReleasesTheLoadedControl()
        Dim uc = LoadedControl()
        ' The reference is kept because unloading empties Controls.
        Dim hosted = DirectCast(uc.Controls(0), HostedControl)
        Dim raised As New List(Of String)
        AddHandler uc.ControlRaisedEvent, Sub(ByRef EventName As String, ByRef EventData As String) raised.Add(EventName)

        'UnLoadControl returns nothing, which reaches the host as an empty string.
        Assert.Equal("", uc.ExecuteMethod("UnLoadControl"))
        Assert.Equal("unloaded", hosted.Caption)
        Assert.Empty(uc.Controls)
        ' Raising on the detached control must not reach ControlRaisedEvent, which shows that the
        ' handlers were removed.
        hosted.Raise("Changed", "<a/>")
        Assert.Empty(raised)
    End Sub

    <Fact>
    Public Sub ListsTypesAndMethodsOfAnAssembly()
        Dim uc As New InteropUserControl()
        Dim missing = Path.Combine(Path.GetTempPath(), "missing.dll")

        ' Methods are listed in declaration order, each followed by a semicolon. Pad, whose second
        ' parameter is an Integer, is not in the expected list.
        Assert.Equal("Echo;Raise;Fail;UnLoadControl;", uc.GetValidMethods(HostedPath, HostedType))
        Assert.Contains(HostedType & ";", uc.GetValidNamespaces(HostedPath))
        ' Load errors are expected as returned text rather than exceptions, so the expected
        ' message is taken from Assembly.LoadFile directly.
        Dim loadError = Assert.ThrowsAny(Of Exception)(Function() Reflection.Assembly.LoadFile(missing)).Message
        Assert.Equal(loadError, uc.GetValidNamespaces(missing))
        Assert.Equal(loadError, uc.GetValidMethods(missing, HostedType))
    End Sub

    <Fact>
    Public Sub ColoursAreOleColours()
        Dim uc As New InteropUserControl()

        ' In an OLE colour red is the low byte, so &HFF is pure red.
        uc.BackgroundColor = &HFF
        Assert.Equal(Color.Red.ToArgb(), uc.BackColor.ToArgb())
        uc.ForeColor = Color.Blue
        ' Blue sits in the third byte, giving &HFF0000.
        Assert.Equal(&HFF0000, uc.ForegroundColor)
    End Sub

    <Fact>
    Public Sub ClicksReachTheHost()
        Dim uc As New InteropUserControl()
        Dim clicks As New List(Of String)
        AddHandler uc.Click, Sub() clicks.Add("Click")
        AddHandler uc.DblClick, Sub() clicks.Add("DblClick")

        Raise(uc, "OnClick")
        ' OnDoubleClick is expected to surface as DblClick.
        Raise(uc, "OnDoubleClick")

        Assert.Equal({"Click", "DblClick"}, clicks)
    End Sub

    <Fact>
    Public Sub LosingFocusValidatesTheControl()
        'Sited on no Form, as a COM host sites it: WinForms raises no validation by itself.
        Dim uc As New InteropUserControl()
        ' The TextBox sits two levels down, inside a panel, to check that nested controls are
        ' wired for focus loss too.
        Dim panel As New Panel()
        uc.Controls.Add(panel)
        Dim box As New TextBox()
        panel.Controls.Add(box)
        Dim cancel = False
        Dim raised As New List(Of String)
        AddHandler uc.Validating, Sub(sender As Object, e As ComponentModel.CancelEventArgs)
                                      raised.Add("Validating")
                                      e.Cancel = cancel
                                  End Sub
        AddHandler uc.Validated, Sub() raised.Add("Validated")

        Raise(box, "OnLostFocus")
        Assert.Equal({"Validating", "Validated"}, raised)

        'A cancelled validation gives the focus back to the active control.
        raised.Clear()
        ' A cancelled Validating must stop Validated from being raised.
        cancel = True
        uc.ActiveControl = panel
        Raise(uc, "OnLostFocus")
        Assert.Equal({"Validating"}, raised)
    End Sub

    <Fact>
    Public Sub RegistersAsAnActiveXControl()
        Dim t = GetType(InteropUserControl)
        Dim flags = Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic
        ' Exactly one non-public static method is expected to carry each attribute.
        Dim register = t.GetMethods(flags).Single(Function(m) m.IsDefined(GetType(Runtime.InteropServices.ComRegisterFunctionAttribute), False))
        Dim unregister = t.GetMethods(flags).Single(Function(m) m.IsDefined(GetType(Runtime.InteropServices.ComUnregisterFunctionAttribute), False))
        ' The trailing backslash lets subkey names be appended directly.
        Dim classKey = "CLSID\{" & InteropUserControl.ClassId & "}\"
        Dim typeLib = "{" & t.Assembly.GetCustomAttributes(GetType(Runtime.InteropServices.GuidAttribute), False).Cast(Of Runtime.InteropServices.GuidAttribute)().Single().Value & "}"

        register.Invoke(Nothing, {t})
        Try
            Assert.NotNull(Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(classKey & "Control"))
            Assert.Equal("131457", Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(classKey & "MiscStatus").GetValue(""))
            Assert.Equal(typeLib, Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(classKey & "TypeLib").GetValue(""))
            Assert.Equal("1.0", Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(classKey & "Version").GetValue(""))
        Finally
            ' Unregistering in Finally removes the keys even when an assert fails.
            unregister.Invoke(Nothing, {t})
        End Try

        For Each name In {"Control", "MiscStatus", "TypeLib", "Version"}
            Assert.Null(Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(classKey & name))
        Next
        ' A second unregister must not throw once the keys are gone.
        unregister.Invoke(Nothing, {t})
    End Sub

End Class
