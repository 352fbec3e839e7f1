'The .NET UserControl that the tests, and the example, host inside InteropUserControl.
Public Class HostedControl
    Inherits UserControl

    Public Delegate Sub RequestEventHandler(ByRef EventName As String, ByRef EventData As String)

    'Never raised: a second delegate type, so that unloading must unwire each event with its own.
    Public Delegate Sub NotifyEventHandler(ByRef EventName As String, ByRef EventData As String)

    Public Event Request As RequestEventHandler
    Public Event Notify As NotifyEventHandler

    Public Property Caption As String

    Public Function Echo(ByVal First As String, ByVal Second As String) As String
        Return First & "+" & Second
    End Function

    'Raises Request and returns the data as the host's handler left it.
    Public Function Raise(ByVal EventName As String, ByVal EventData As String) As String
        RaiseEvent Request(EventName, EventData)
        Return EventData
    End Function

    Public Function Fail(ByVal Message As String, ByVal Unused As String) As String
        Throw New InvalidOperationException(Message)
    End Function

    'Not for ExecuteMethod, which hands over two strings.
    Public Function Pad(ByVal Text As String, ByVal Width As Integer) As String
        Return Text.PadLeft(Width)
    End Function

    Public Sub UnLoadControl(ByVal First As String, ByVal Second As String)
        Caption = "unloaded"
    End Sub

End Class
