' Helpers the two controls share for living inside an ActiveX host: OLE colour conversion and
' the focus bookkeeping that the host does not do for a Windows Forms UserControl.
Friend Module ActiveXControlHelpers

    Friend Function GetOleColorFromColor(ByVal objColor As Color) As Integer
        Return ColorTranslator.ToOle(objColor)
    End Function

    Friend Function GetColorFromOleColor(ByVal iOleColor As Integer) As Color
        Return ColorTranslator.FromOle(iOleColor)
    End Function

    ''' <summary>
    ''' Once focus has left the control altogether, forgets the child that had it, so the next
    ''' Enter starts afresh.
    ''' </summary>
    Friend Sub HandleFocus(ByVal objControl As UserControl)
        If objControl.ActiveControl IsNot Nothing AndAlso Not objControl.ContainsFocus Then
            objControl.ActiveControl = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Hands the LostFocus of a child, and of every control inside it now or later, to the handler.
    ''' </summary>
    Friend Sub WireUpHandlers(ByVal objControl As Control, ByVal objHandler As EventHandler)
        AddHandler objControl.LostFocus, objHandler
        AddHandler objControl.ControlAdded, Sub(sender As Object, e As ControlEventArgs) WireUpHandlers(e.Control, objHandler)
        For Each objChild As Control In objControl.Controls
            WireUpHandlers(objChild, objHandler)
        Next
    End Sub

End Module
