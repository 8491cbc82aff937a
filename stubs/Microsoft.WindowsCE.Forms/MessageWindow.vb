' Stand-in for the Compact Framework's Microsoft.WindowsCE.Forms (MessageWindow, Message), which only
' Windows CE has. The window lives in the coredll stand-in: a message sent there to Hwnd comes back
' through the callback and is handed to WndProc on the thread that created the window.
Namespace Microsoft.WindowsCE.Forms

    Public Structure Message
        Public Msg As Integer
        Public WParam As IntPtr
        Public LParam As IntPtr
    End Structure

    Public Class MessageWindow

        Private Delegate Sub WindowProc(ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr)

        <DllImport("coredll")> _
        Private Shared Function CreateMessageWindow(ByVal proc As WindowProc) As IntPtr
        End Function

        ' Kept in a field so that the collector leaves the delegate that coredll calls.
        Private ReadOnly proc As WindowProc
        Private ReadOnly context As SynchronizationContext
        Private ReadOnly handle As IntPtr

        Public Sub New()
            context = SynchronizationContext.Current
            proc = AddressOf Receive
            handle = CreateMessageWindow(proc)
        End Sub

        Public ReadOnly Property Hwnd() As IntPtr
            Get
                Return handle
            End Get
        End Property

        Protected Overridable Sub WndProc(ByRef m As Message)
        End Sub

        Private Sub Receive(ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr)
            Dim m As New Message With {.Msg = msg, .WParam = wParam, .LParam = lParam}
            context.Post(Sub(state) WndProc(m), Nothing)
        End Sub

    End Class

End Namespace
