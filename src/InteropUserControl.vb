Imports System.IO

<ComClass(InteropUserControl.ClassId, InteropUserControl.InterfaceId, InteropUserControl.EventsId)> _
Public Class InteropUserControl

    ''' <summary>
    ''' Holds the control that LoadControl creates. It stays Nothing until then, so ExecuteMethod
    ''' called first fails in ctrl.GetType, which is caught, and then throws the "ClassName is
    ''' invalid" exception.
    ''' </summary>
    Dim ctrl As Control = Nothing
    ''' <summary>
    ''' LoadControl records the loaded assembly and the type name here so that the UnLoadControl
    ''' branch of ExecuteMethod can look up the same type's events again.
    ''' </summary>
    Dim dllAssembly As Reflection.Assembly = Nothing
    Dim dllControlNamespace = String.Empty

#Region " Component Designer generated code "

    ''' <summary>
    ''' OnCreateControl runs only after InitializeComponent, so it sees the designer-built child
    ''' controls.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'add any initialization after the InitializeComponent() call

        OnCreateControl()
    End Sub

#End Region

#Region " OCX Registration "

    ''' <summary>
    ''' The ComClass attribute above uses these three GUIDs as the COM class, interface and events
    ''' identifiers. Changing any of them breaks clients bound to the old values.
    ''' </summary>
    Public Const ClassId As String = "201f421d-cad8-4b9a-bc9d-7ebfc4938624"
    Public Const InterfaceId As String = "7f514112-8d11-4df7-818d-1e0beae801d4"
    Public Const EventsId As String = "cd5787de-269a-49a1-9a50-e155e83e0cd1"

    ''' <summary>
    ''' Runs when the assembly is registered for COM, passing the class type to the ComRegistration
    ''' helper.
    ''' </summary>
    <Runtime.InteropServices.ComRegisterFunctionAttribute()> _
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Shared Sub Register(ByVal t As Type)
        ComRegistration.RegisterControl(t)
    End Sub

    <Runtime.InteropServices.ComUnregisterFunctionAttribute()> _
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    Private Shared Sub Unregister(ByVal t As Type)
        ComRegistration.UnregisterControl(t)
    End Sub

#End Region

#Region " Events "

    ''' <summary>
    ''' Shadows hides the base Click and DoubleClick events so that parameterless events are
    ''' declared on this class. The two handlers below re-raise them whenever the base events fire.
    ''' </summary>
    Public Shadows Event Click()
    Public Shadows Event DblClick()

    Private Sub InteropUserControl_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
        RaiseEvent Click()
    End Sub

    Private Sub InteropUserControl_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.DoubleClick
        RaiseEvent DblClick()
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Visible and Enabled are redeclared with Overloads so they are members of this class itself.
    ''' They only forward to the base properties.
    ''' </summary>
    Public Overloads Property Visible() As Boolean
        Get
            Return MyBase.Visible
        End Get
        Set(ByVal value As Boolean)
            MyBase.Visible = value
        End Set
    End Property

    Public Overloads Property Enabled() As Boolean
        Get
            Return MyBase.Enabled
        End Get
        Set(ByVal value As Boolean)
            MyBase.Enabled = value
        End Set
    End Property

    ''' <summary>
    ''' The colour is exchanged as an Integer. The getter converts ForeColor through
    ''' GetOleColorFromColor, and the setter converts back with GetColorFromOleColor.
    ''' </summary>
    Public Property ForegroundColor() As Integer
        Get
            Return ActiveXControlHelpers.GetOleColorFromColor(MyBase.ForeColor)
        End Get
        Set(ByVal value As Integer)
            MyBase.ForeColor = ActiveXControlHelpers.GetColorFromOleColor(value)
        End Set
    End Property

    Public Property BackgroundColor() As Integer
        Get
            Return ActiveXControlHelpers.GetOleColorFromColor(MyBase.BackColor)
        End Get
        Set(ByVal value As Integer)
            MyBase.BackColor = ActiveXControlHelpers.GetColorFromOleColor(value)
        End Set
    End Property

    ''' <summary>
    ''' The getter always returns Nothing. The setter shows a message only for a non-Nothing image,
    ''' and in every case it leaves the base image cleared.
    ''' </summary>
    Public Overrides Property BackgroundImage() As System.Drawing.Image
        Get
            Return Nothing
        End Get
        Set(ByVal Value As System.Drawing.Image)
            If Value IsNot Nothing Then
                MsgBox("Setting the background image of an Interop UserControl is not supported, please use a PictureBox instead.", MsgBoxStyle.Information)
            End If
            MyBase.BackgroundImage = Nothing
        End Set
    End Property

    Public Overrides Sub Refresh()
        MyBase.Refresh()
    End Sub

#End Region

#Region " MainHandler "


    ''' <summary>
    ''' Focus leaving the host is passed to ActiveXControlHelpers.HandleFocus together with this
    ''' instance.
    ''' </summary>
    Private Sub UserControl_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.LostFocus
        ActiveXControlHelpers.HandleFocus(Me)
    End Sub

    ''' <summary>
    ''' The LinkDemand requires the immediate caller to hold the unmanaged-code permission before it
    ''' can bind to this override.
    ''' </summary>
    <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.LinkDemand, Flags:=System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode)> _
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        If m.Msg = ActiveXControlHelpers.WM_SETFOCUS Then
            OnEnter(New EventArgs)
        ElseIf m.Msg = ActiveXControlHelpers.WM_PARENTNOTIFY Then
            ' A child control reports a mouse button press through WM_PARENTNOTIFY with the button
            ' message in WParam. Left and right presses then raise Enter, but only if focus is not
            ' already inside.
            If m.WParam.ToInt32 = ActiveXControlHelpers.WM_LBUTTONDOWN OrElse m.WParam.ToInt32 = ActiveXControlHelpers.WM_RBUTTONDOWN Then
                ' We don't want to give back the focus if we already have it.
                If Not ContainsFocus Then
                    OnEnter(New EventArgs)
                End If
            End If
        ElseIf m.Msg = ActiveXControlHelpers.WM_DESTROY Then
            ' The IsDisposed and Disposing checks stop Dispose from being entered again. Every
            ' message, including WM_DESTROY, still reaches the base WndProc below.
            If Not IsDisposed Then
                If Not Disposing Then
                    Dispose()
                End If
            End If
        End If
        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' LoadControl binds this method to the events of the loaded control through CreateDelegate.
    ''' Its shape of two ByRef strings must therefore match those event delegates, or binding
    ''' throws. Because both parameters are ByRef, any rewrite made here also flows back to the
    ''' control that raised the event.
    ''' </summary>
    Private Sub MainHandler(ByRef EventName As String, ByRef XmlString As String)
        Try

            ' The test ignores case. For example, the name "ExecuteScriptNow" matches, so its XML
            ' payload is written to a new temporary file. XmlString then becomes "file:" followed
            ' by that file's path, and the file is left in place for the receiver to read.
            If EventName.ToLower.StartsWith("executescript") Or EventName.ToLower.StartsWith("dorefresh") Then
                Dim tempfilepath As String = Path.GetTempFileName()
                File.AppendAllText(tempfilepath, XmlString)
                XmlString = "file:" & tempfilepath
            End If

            ' The handlers receive the same ByRef strings, so the public fields store the values
            ' as they stand after the handlers have run. Each event overwrites the previous ones.
            RaiseEvent ControlRaisedEvent(EventName, XmlString)
            BELMEVELEvent = EventName
            BELMEVELEventData = XmlString

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

#End Region

#Region " LoadControl "


    ''' <summary>
    ''' Each child control is wired to this handler. While focus is still somewhere inside the host
    ''' it does nothing. Otherwise it raises Leave and then Validating. If validation is cancelled
    ''' and an active control exists, focus goes back to that control and Validated is not raised.
    ''' </summary>
    Friend Sub ValidationHandler(sender As Object, e As EventArgs)
        ' Fire this on focus change or focus loss.
        If ContainsFocus Then
            Return
        End If

        OnLeave(e)

        If CausesValidation Then
            ' Give the contained control's validation routines a chance to run.
            Dim cancelArgs = New System.ComponentModel.CancelEventArgs()

            OnValidating(cancelArgs)

            If cancelArgs.Cancel AndAlso ActiveControl IsNot Nothing Then
                ActiveControl.Focus()
            Else
                OnValidated(e)
            End If

        End If
    End Sub

    ''' <summary>
    ''' This also fires for the control that LoadControl adds, so the loaded control gets the
    ''' validation wiring.
    ''' </summary>
    Private Sub InteropUserControl_ControlAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles MyBase.ControlAdded
        ActiveXControlHelpers.WireUpHandlers(e.Control, AddressOf ValidationHandler)
    End Sub

    Public Delegate Sub RequestEventHandler(ByRef BELMEVELEvent As String, ByRef BELMEVELEventData As String)

    Public Event ControlRaisedEvent As RequestEventHandler

    ''' <summary>
    ''' These fields hold the name and data of the most recent event that passed through
    ''' MainHandler.
    ''' </summary>
    Public BELMEVELEvent As String
    Public BELMEVELEventData As String

    ''' <summary>
    ''' Reassigned for each matching event in both LoadControl and the UnLoadControl branch, so it
    ''' keeps only the last delegate created.
    ''' </summary>
    Dim handlerDelegate As System.Delegate

    <Microsoft.InteropFormTools.InteropFormMethodAttribute()> _
    Public Sub LoadControl(ByVal ControlPath As String, ByVal ControlNamespace As String)

        ' A missing path throws FileNotFoundException before any load is attempted.
        If Not File.Exists(ControlPath) Then
            Throw New FileNotFoundException()
        End If

        Try

            dllAssembly = System.Reflection.Assembly.LoadFile(ControlPath)
            ' CreateInstance matches the type name ignoring case, but the GetType call below
            ' matches it exactly. The name must carry the type's exact casing, or _type is Nothing
            ' and GetEvents fails. A type that is not a Control fails the DirectCast.
            ctrl = DirectCast(dllAssembly.CreateInstance(ControlNamespace, True), Control)
            dllControlNamespace = ControlNamespace
            Dim _type As Type = dllAssembly.[GetType](ControlNamespace, False)

            ' This is an array containing the events for the control
            Dim AllEvents As System.Reflection.EventInfo() = _type.GetEvents()

            Dim aevent As Reflection.EventInfo
            For Each aevent In AllEvents

                ' Reflection writes nested type names with "+", as in
                ' "Lib.MyControl+RequestHandler". Only events whose delegate is declared inside
                ' another type are therefore hooked, while events such as Click with EventHandler
                ' are skipped.
                If aevent.EventHandlerType.FullName.Contains("+") Then

                    Dim mainHandlerMethod As Reflection.MethodInfo = GetType(InteropUserControl).GetMethod("MainHandler", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                    handlerDelegate = System.Delegate.CreateDelegate(aevent.EventHandlerType, Me, mainHandlerMethod)


                    Dim addMethod As Reflection.MethodInfo = aevent.GetAddMethod()

                    ' Invoking the event's add accessor on ctrl subscribes MainHandler to that
                    ' event.
                    addMethod.Invoke(ctrl, New Object() {handlerDelegate})


                End If
            Next

            ' Adding the control fires ControlAdded, which wires up ValidationHandler.
            ctrl.Dock = DockStyle.Fill
            Me.Controls.Add(ctrl)

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' The control method is found by public name with GetMethod. If the name is missing or has
    ''' several overloads, MyMethod ends up Nothing and an "invalid" exception is thrown. The result
    ''' is the method's return value as text, or the error message.
    ''' </summary>
    <Microsoft.InteropFormTools.InteropFormMethodAttribute()> _
    Public Function ExecuteMethod(ByVal MethodName As String, Optional ByVal ParamString1 As String = "", Optional ByVal ParamString2 As String = "") As String

        Dim Parameters As Object()
        Dim ReturnString = String.Empty

        'Get the type of the user control
        Dim classType As Type = Nothing

        Try
            classType = ctrl.[GetType]()
        Catch ex As Exception
            classType = Nothing
        End Try

        'If class name is incorrect 
        If classType Is Nothing Then
            Throw New Exception(String.Format("The ClassName '{0}' is invalid", dllControlNamespace))
        End If


        'Get the method
        Dim MyMethod As Reflection.MethodInfo = Nothing

        'Check the method name exists
        Try
            MyMethod = classType.GetMethod(MethodName)
        Catch ex As Exception
            MyMethod = Nothing
        End Try

        Try


            ' The host removes the control and unsubscribes before the method lookup is checked.
            ' The loaded control must still expose its own public UnLoadControl method, or the
            ' removal stands and an exception follows.
            If MethodName = "UnLoadControl" Then

                'Take the loaded control out of the host
                Me.Controls.Remove(ctrl)
                'Get the type
                Dim _type As Type = dllAssembly.[GetType](dllControlNamespace, False)

                ' This is an array containing the events for the control
                Dim AllEvents As System.Reflection.EventInfo() = _type.GetEvents()

                Dim aevent As Reflection.EventInfo
                For Each aevent In AllEvents

                    If aevent.EventHandlerType.FullName.Contains("+") Then

                        Dim mainHandlerMethod As Reflection.MethodInfo = GetType(InteropUserControl).GetMethod("MainHandler", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                        ' Delegate equality compares target and method, so this freshly created
                        ' delegate removes the subscription that LoadControl added.
                        handlerDelegate = System.Delegate.CreateDelegate(aevent.EventHandlerType, Me, mainHandlerMethod)

                        Dim removeMethod As Reflection.MethodInfo = aevent.GetRemoveMethod()

                        removeMethod.Invoke(ctrl, New Object() {handlerDelegate})

                    End If
                Next

            End If

        Catch ex As Exception
            Throw
        End Try

        If MyMethod Is Nothing Then
            Throw New Exception(String.Format("The MethodName '{0}' is invalid", MethodName))
        End If




        'Add our method parameters to our array.

        Parameters = New Object(1) {ParamString1, ParamString2}

        Try
            Dim InvokeReturn = MyMethod.Invoke(ctrl, Parameters)
            ' Methods returning nothing, such as Subs, yield an empty string.
            If InvokeReturn IsNot Nothing Then ReturnString = InvokeReturn.ToString
        Catch ex As Exception
            ' Invoke wraps exceptions thrown by the method in an outer exception, so the inner
            ' message is returned. Argument mismatches have no inner exception, and their own
            ' message is returned instead.
            Return If(ex.InnerException, ex).Message
        End Try

        Return ReturnString
    End Function


    ''' <summary>
    ''' The assembly is loaded into a local variable, so listing methods leaves the loaded control
    ''' and its fields untouched. Any failure, including an unknown type name, comes back as the
    ''' exception message.
    ''' </summary>
    <Microsoft.InteropFormTools.InteropFormMethodAttribute()> _
    Function GetValidMethods(ByVal PathToAssembly As String, ByVal ControlNameSpace As String) As String

        Dim ReturnString = ""

        Try

            Dim dllAssembly As Reflection.Assembly
            Dim _type As Type

            dllAssembly = System.Reflection.Assembly.LoadFile(PathToAssembly)
            _type = dllAssembly.GetType(ControlNameSpace, False)

            GetMethods(_type, ReturnString)

        Catch ex As Exception
            ReturnString = ex.Message
        End Try

        Return ReturnString

    End Function


    ''' <summary>
    ''' The result is built in ReturnString as names ending in ";", for example "Run;Save;". The
    ''' function's own return value is never set.
    ''' </summary>
    Public Function GetMethods(ByVal _Type As Type, ByRef ReturnString As String)

        Try

            For Each methodobj As Reflection.MethodInfo In _Type.GetMethods(Reflection.BindingFlags.DeclaredOnly Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)

                Dim IsValid As Boolean = False

                Dim parameters() As Reflection.ParameterInfo = methodobj.GetParameters

                If parameters.Length = 2 Then
                    IsValid = True

                    For Each parameterobj As Reflection.ParameterInfo In parameters

                        ' The Name check ignores case. A ByRef String parameter has the Name
                        ' "String&", so it does not match.
                        If parameterobj.ParameterType.Name.ToLower <> "string" Then
                            IsValid = False
                        End If

                    Next

                End If


                If IsValid Then

                    ' Accessor methods are excluded by prefix. Any ordinary method whose name
                    ' starts with one of these prefixes is excluded too.
                    If methodobj.Name.ToLower.StartsWith("add_") Or methodobj.Name.ToLower.StartsWith("remove_") Or methodobj.Name.ToLower.StartsWith("get_") Or methodobj.Name.ToLower.StartsWith("set_") Then
                    Else
                        ReturnString = ReturnString & methodobj.Name & ";"
                    End If

                End If

            Next

            ' The search recurses up the base types and stops at the first base whose name starts
            ' with "usercontrol", ignoring case. For MyControl → BaseControl → UserControl, it
            ' lists methods from MyControl and BaseControl.
            Dim baseType As Type = _Type.BaseType

            If baseType IsNot Nothing Then

                If Not baseType.Name.ToLower.StartsWith("usercontrol") Then
                    GetMethods(baseType, ReturnString)
                End If

            End If

        Catch ex As Exception
            ' An exception at any depth replaces the names collected so far with its message.
            ReturnString = ex.Message
        End Try

    End Function


    ''' <summary>
    ''' IsPublic is true only for top-level public types, so nested public types are not listed.
    ''' Failures such as a type load error return the exception message instead of the list.
    ''' </summary>
    <Microsoft.InteropFormTools.InteropFormMethodAttribute()> _
    Function GetValidNamespaces(ByVal PathToAssembly As String) As String

        Dim ReturnString = ""

        Try
            Dim dllAssembly As Reflection.Assembly
            Dim AllTypes As Type()
            dllAssembly = System.Reflection.Assembly.LoadFile(PathToAssembly)
            AllTypes = dllAssembly.GetTypes()

            For Each item As Type In AllTypes

                If Not item.IsNotPublic And item.IsPublic Then
                    ReturnString = ReturnString & item.FullName & ";"
                End If

            Next

        Catch ex As Exception

            ReturnString = ex.Message

        End Try

        Return ReturnString

    End Function

#End Region


    ''' <summary>
    ''' Accepts only types whose direct base is MulticastDelegate and reads the return type of their
    ''' Invoke method.
    ''' </summary>
    Private Function GetDelegateReturnType(ByVal EventHandlerDelegate As System.Type) As System.Type

        Try
            If EventHandlerDelegate.BaseType IsNot GetType(System.MulticastDelegate) Then

                Throw New ApplicationException("Not a delegate.")

            End If

            Dim invokeMethodInfo As System.Reflection.MethodInfo = EventHandlerDelegate.GetMethod("Invoke")

            If invokeMethodInfo Is Nothing Then

                Throw New ApplicationException("Not a delegate.")


            End If


            Return invokeMethodInfo.ReturnType

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    Private Function GetDelegateParameterTypes(ByVal EventHandlerDelegate As System.Type) As System.Type()

        Try

            If EventHandlerDelegate.BaseType IsNot GetType(System.MulticastDelegate) Then

                Throw New ApplicationException("Not a delegate.")

            End If

            Dim invokeMethodInfo As System.Reflection.MethodInfo = EventHandlerDelegate.GetMethod("Invoke")

            If invokeMethodInfo Is Nothing Then

                Throw New ApplicationException("Not a delegate.")


            End If

            Dim parmBuilder = invokeMethodInfo.GetParameters()
            Dim availIndex As Integer

            ' The array is sized from the Invoke parameter count. A parameterless delegate gives
            ' typearray(-1), an empty array, and MainHandler's shape gives {String&, String&}.
            Dim typearray(parmBuilder.Length - 1) As System.Type

            For availIndex = 0 To parmBuilder.Length - 1
                typearray(availIndex) = parmBuilder(availIndex).ParameterType
            Next

            Return typearray

        Catch ex As Exception
            Throw ex
        End Try

    End Function

End Class
