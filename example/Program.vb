'Plays the COM host's part, as a VB6 form would: sites an InteropUserControl on a Form and prints what it hands back.
Module Program

    Private WithEvents Host As InteropUserControl

    Sub Main(ByVal args As String())
        ' A DLL path and a type name are required. The method name and its two parameters are
        ' optional, and any that are missing are passed as empty strings below.
        If args.Length < 2 Then
            Console.WriteLine("usage: DalvoNix.Example <dll> <type> [method [p1 [p2]]]")
            Return
        End If

        ' The path is made absolute against the current directory before all three calls use it.
        Dim dll = Path.GetFullPath(args(0))
        Host = New InteropUserControl() With {.Dock = DockStyle.Fill}
        Console.WriteLine("GetValidNamespaces: " & Host.GetValidNamespaces(dll))
        Console.WriteLine("GetValidMethods: " & Host.GetValidMethods(dll, args(1)))

        Dim hostForm As New Form() With {.Text = "DalvoNix host"}
        hostForm.Controls.Add(Host)
        Host.LoadControl(dll, args(1))

        If args.Length > 2 Then
            ' A failing call is only printed, so the form still opens and the control's events can
            ' still be watched.
            Try
                Console.WriteLine("ExecuteMethod: " & Host.ExecuteMethod(args(2), If(args.Length > 3, args(3), ""), If(args.Length > 4, args(4), "")))
            Catch ex As Exception
                Console.WriteLine("ExecuteMethod threw: " & ex.Message)
            End Try
        End If

        ' Keeps a message loop running until the form closes; without it the Click, DblClick and
        ' ControlRaisedEvent handlers would never print.
        Application.Run(hostForm)
    End Sub

    ''' <summary>
    ''' The parameters are ByRef to match the event's delegate.
    ''' </summary>
    Private Sub Host_ControlRaisedEvent(ByRef EventName As String, ByRef EventData As String) Handles Host.ControlRaisedEvent
        Console.WriteLine("ControlRaisedEvent: " & EventName & " " & EventData)
    End Sub

    Private Sub Host_Click() Handles Host.Click
        Console.WriteLine("Click")
    End Sub

    Private Sub Host_DblClick() Handles Host.DblClick
        Console.WriteLine("DblClick")
    End Sub

End Module
