' Extends a form's window frame into its client area through the DWM API, using margins given in
' pixels. GlassifyWindow fills MARGINS and passes it to ExtendFrame, which makes the native call
' and discards any exception and the returned result.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Namespace Effects
Public Class Glassify

    ''' <summary>
    ''' The fields follow the order of the native MARGINS structure: left, right, top, bottom.
    ''' </summary>
    Public Structure MARGINS
        Public cxLeftWidth As Integer
        Public cxRightWidth As Integer
        Public cyTopHeight As Integer
        Public cyButtomheight As Integer
    End Structure
    <DllImport("dwmapi.dll")>
    Public Shared Function DwmExtendFrameIntoClientArea(hWnd As IntPtr, ByRef pMarinset As MARGINS) As Integer

    End Function


    Private Sub ExtendFrame(Area As MARGINS, OwnerForm As Form)
        Try

            DwmExtendFrameIntoClientArea(OwnerForm.Handle, Area)


        Catch ex As Exception

        End Try


    End Sub

    Public Sub GlassifyWindow(Top As Integer, Left As Integer, Width As Integer, Height As Integer, OwnerForm As Form)
        ' Width sets the right margin and Height the bottom margin, so each is a margin thickness
        ' measured from that edge.
        Dim MN As New MARGINS With {.cyTopHeight = Top, .cyButtomheight = Height, .cxLeftWidth = Left, .cxRightWidth = Width}
        ExtendFrame(MN, OwnerForm)
    End Sub

End Class
End Namespace
