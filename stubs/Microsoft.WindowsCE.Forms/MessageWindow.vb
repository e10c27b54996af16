' Stand-in for Microsoft.WindowsCE.Forms, which no package registry serves: only the members
' that CECommPort calls. A posted message is handed to the target window's WndProc on the
' thread that posts it; there is no Windows CE message queue here.
Namespace Microsoft.WindowsCE.Forms

    Public Structure Message
        Public HWnd As IntPtr
        Public Msg As Integer
        Public WParam As IntPtr
        Public LParam As IntPtr
    End Structure

    Public Class MessageWindow
        Private Shared ReadOnly s_oWindows As New Dictionary(Of IntPtr, MessageWindow)
        Private Shared s_iNextHandle As Integer = 0
        Private ReadOnly m_hWnd As IntPtr

        Public Sub New()
            SyncLock s_oWindows
                s_iNextHandle += 1
                m_hWnd = New IntPtr(s_iNextHandle)
                s_oWindows(m_hWnd) = Me
            End SyncLock
        End Sub

        Public ReadOnly Property Hwnd() As IntPtr
            Get
                Return m_hWnd
            End Get
        End Property

        Protected Overridable Sub WndProc(ByRef m As Message)
        End Sub

        Public Shared Sub PostMessage(ByRef m As Message)
            Dim oWindow As MessageWindow = Nothing
            SyncLock s_oWindows
                s_oWindows.TryGetValue(m.HWnd, oWindow)
            End SyncLock
            If oWindow IsNot Nothing Then oWindow.WndProc(m)
        End Sub
    End Class
End Namespace
