''' <summary>
''' Helpers that let InteropUserControl behave in a COM host: OLE colour conversion and the focus and
''' validation events that such a host does not raise for the control's children.
''' </summary>
Friend Module ActiveXControlHelpers

    Public Function GetOleColorFromColor(ByVal oColor As Color) As Integer
        Return ColorTranslator.ToOle(oColor)
    End Function

    Public Function GetColorFromOleColor(ByVal iOleColor As Integer) As Color
        Return ColorTranslator.FromOle(iOleColor)
    End Function

    ''' <summary>
    ''' When focus has left the control for the host, the control forgets its active child, so the
    ''' next entry raises the child's Enter again.
    ''' </summary>
    Public Sub HandleFocus(ByVal oControl As UserControl)
        If oControl.ActiveControl IsNot Nothing AndAlso Not oControl.ContainsFocus Then
            oControl.ActiveControl = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Hands the LostFocus of the added control and of every control inside it to the handler.
    ''' </summary>
    Public Sub WireUpHandlers(ByVal oControl As Control, ByVal oHandler As EventHandler)
        AddHandler oControl.LostFocus, oHandler
        For Each oChild As Control In oControl.Controls
            WireUpHandlers(oChild, oHandler)
        Next
    End Sub

End Module
