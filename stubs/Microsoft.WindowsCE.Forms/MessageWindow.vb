' Stand-in for the MessageWindow and Message types of the .NET Compact Framework's
' Microsoft.WindowsCE.Forms assembly. Messages posted to Hwnd through the coredll stand-in's
' PostMessageW reach WndProc on the thread that created the window, each time that thread
' pumps with System.Windows.Forms.Application.DoEvents.
Imports System.Runtime.InteropServices
Imports System.Threading

Public Structure Message
    Public Msg As Integer
    Public LParam As IntPtr
    Public Result As IntPtr
End Structure

Public Class MessageWindow

    Private Const PM_REMOVE As Integer = 1

    Private Structure MSG
        Dim hwnd As IntPtr
        Dim message As Integer
        Dim wParam As IntPtr
        Dim lParam As IntPtr
    End Structure

    <DllImport("coredll")> _
    Private Shared Function PeekMessageW(ByRef msg As MSG, ByVal hwnd As IntPtr, ByVal min As Integer, ByVal max As Integer, ByVal remove As Integer) As Boolean
    End Function

    Private Shared _lastHwnd As Integer
    Private _hwnd As IntPtr = New IntPtr(Interlocked.Increment(_lastHwnd))
    Private WithEvents _pump As New System.Windows.Forms.Timer With {.Interval = 100, .Enabled = True}

    Public ReadOnly Property Hwnd() As IntPtr
        Get
            Return _hwnd
        End Get
    End Property

    Private Sub Pump(ByVal sender As Object, ByVal e As EventArgs) Handles _pump.Tick
        Dim posted As MSG
        While PeekMessageW(posted, _hwnd, 0, 0, PM_REMOVE)
            Dim m As New Message With {.Msg = posted.message, .LParam = posted.lParam}
            WndProc(m)
        End While
    End Sub

    Protected Overridable Sub WndProc(ByRef m As Message)
    End Sub

End Class
