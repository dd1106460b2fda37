' Stand-in for Microsoft.WindowsCE.Forms (MessageWindow, Message) of the .NET Compact Framework.
' A MessageWindow registers with the coredll stand-in (stubs/native), which gives it a window
' handle, finds it by its Text and delivers the messages posted or sent to it, from this or
' another program; they reach WndProc on the thread that created the window.
Namespace Microsoft.WindowsCE.Forms

    Public Structure Message
        Public HWnd As IntPtr
        Public Msg As Integer
        Public WParam As IntPtr
        Public LParam As IntPtr
        Public Result As IntPtr
    End Structure

    Public Class MessageWindow
        Implements IDisposable

        <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
        Private Delegate Function WndCallback(ByVal hwnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr, ByVal sync As Integer) As IntPtr

        <DllImport("coredll.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function CeMsgWindowCreate(ByVal cb As WndCallback, ByVal xwindow As IntPtr) As IntPtr
        End Function
        <DllImport("coredll.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Sub CeMsgWindowSetText(ByVal hwnd As IntPtr, ByVal text As String)
        End Sub
        <DllImport("coredll.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Sub CeMsgWindowDestroy(ByVal hwnd As IntPtr)
        End Sub

        Private ReadOnly mCallback As WndCallback
        Private ReadOnly mOwner As Control
        Private mHwnd As IntPtr
        Private mText As String = ""

        Public Sub New()
            mOwner = New Control()
            mOwner.CreateControl()
            mCallback = AddressOf Deliver
            mHwnd = CeMsgWindowCreate(mCallback, mOwner.Handle)
        End Sub

        Public ReadOnly Property Hwnd() As IntPtr
            Get
                Return mHwnd
            End Get
        End Property

        Public Property Text() As String
            Get
                Return mText
            End Get
            Set(ByVal value As String)
                mText = If(value, "")
                CeMsgWindowSetText(mHwnd, mText)
            End Set
        End Property

        ' Called by the coredll stand-in from any thread: a sent message waits for WndProc (at most
        ' as long as the sender waits) and returns its Result, a posted one is queued to the window's
        ' thread. Nothing may be thrown back into native code.
        Private Function Deliver(ByVal hwnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr, ByVal sync As Integer) As IntPtr
            Dim m As New Message With {.HWnd = hwnd, .Msg = msg, .WParam = wParam, .LParam = lParam}
            Try
                If mOwner.IsDisposed Then Return IntPtr.Zero
                If sync <> 0 AndAlso Not mOwner.InvokeRequired Then Return Dispatch(m)
                Dim r As IAsyncResult = mOwner.BeginInvoke(New Func(Of Message, IntPtr)(AddressOf Dispatch), m)
                If sync <> 0 AndAlso r.AsyncWaitHandle.WaitOne(10000) Then Return CType(mOwner.EndInvoke(r), IntPtr)
            Catch ex As Exception
                Console.Error.WriteLine(ex)
            End Try
            Return IntPtr.Zero
        End Function

        Private Function Dispatch(ByVal m As Message) As IntPtr
            WndProc(m)
            Return m.Result
        End Function

        Protected Overridable Sub WndProc(ByRef m As Message)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If mHwnd <> IntPtr.Zero Then CeMsgWindowDestroy(mHwnd)
            mHwnd = IntPtr.Zero
            mOwner.Dispose()
        End Sub

    End Class

End Namespace
