Module Start
    Sub Main()
        Application.Run(New Viewer_Form1)
    End Sub
End Module

' Rückruf des systemweiten Tastaturhakens, wie ihn TasteLokal erfüllt
Public Delegate Function TastaturHaken(code As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
