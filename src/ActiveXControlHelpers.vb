Friend Module ActiveXControlHelpers

#Region " Window Messages "

    Friend Const WM_DESTROY As Integer = &H2
    Friend Const WM_SETFOCUS As Integer = &H7
    Friend Const WM_LBUTTONDOWN As Integer = &H201
    Friend Const WM_RBUTTONDOWN As Integer = &H204
    Friend Const WM_PARENTNOTIFY As Integer = &H210

#End Region

#Region " OLE Colors "

    'A COM host passes colours as OLE colours (&H00BBGGRR).
    Friend Function GetOleColorFromColor(ByVal value As Color) As Integer
        Return ColorTranslator.ToOle(value)
    End Function

    Friend Function GetColorFromOleColor(ByVal oleColor As Integer) As Color
        Return ColorTranslator.FromOle(oleColor)
    End Function

#End Region

#Region " Focus and Validation "

    'A COM host raises no Leave, Validating or Validated for an ActiveX control,
    'so the handler runs whenever the control, or any control inside it, loses focus.
    Friend Sub WireUpHandlers(ByVal ctl As Control, ByVal handler As EventHandler)
        AddHandler ctl.LostFocus, handler
        AddHandler ctl.ControlAdded, Sub(sender As Object, e As ControlEventArgs) WireUpHandlers(e.Control, handler)

        For Each child As Control In ctl.Controls
            WireUpHandlers(child, handler)
        Next
    End Sub

    Friend Sub HandleFocus(ByVal ctl As InteropUserControl)
        ctl.ValidationHandler(ctl, EventArgs.Empty)
    End Sub

#End Region

End Module
