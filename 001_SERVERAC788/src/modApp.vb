' Declares coredll.dll functions and shared constants and globals used across the server.
' ShowWindow and EnableWindow let the form minimize and lock itself, and FindWindow, GetWindowText
' and SendMessage work on other windows by handle. COPYDATASTRUCT gives the layout fmsgWindow uses
' to unpack WM_COPYDATA. The three UInt32 globals hold message IDs that the form registers at
' load.
Option Explicit On 
Option Strict On

Public Partial Module modApp

    ' CONTROL PANEL SETTING

    Public Declare Function ShowWindow Lib "coredll.dll" (ByVal handel As IntPtr, ByVal nCmdShow As Integer) As Boolean
    ''' <summary>
    ''' Passing False stops the window from receiving mouse and keyboard input.
    ''' </summary>
    Public Declare Function EnableWindow Lib "coredll.dll" (ByVal hWnd As IntPtr, ByVal blnEnable As Boolean) As Boolean

    Public Const SW_HIDE As Integer = 0
    Public Const SW_SHOWNORMAL As Integer = 1
    Public Const SW_NORMAL As Integer = 1
    Public Const SW_SHOWMINIMIZED As Integer = 2
    Public Const SW_SHOWMAXIMIZED As Integer = 3
    Public Const SW_MAXIMIZE As Integer = 3
    Public Const SW_SHOWNOACTIVATE As Integer = 4
    Public Const SW_SHOW As Integer = 5
    ''' <summary>
    ''' These are the standard ShowWindow command codes; the form passes SW_MINIMIZE.
    ''' </summary>
    Public Const SW_MINIMIZE As Integer = 6
    Public Const SW_SHOWMINNOACTIVE As Integer = 7
    Public Const SW_SHOWNA As Integer = 8
    Public Const SW_RESTORE As Integer = 9
    Public Const SW_SHOWDEFAULT As Integer = 10
    Public Const SW_FORCEMINIMIZE As Integer = 11
    Public Const SW_MAX As Integer = 11


    ' MESSAGGES
    ''' <summary>
    ''' Private window messages start at this value.
    ''' </summary>
    Public Const WM_USER As Integer = &H400

    ''' <summary>
    ''' Field order and types must match the native structure, because Marshal.PtrToStructure copies
    ''' memory in declaration order.
    ''' </summary>
    Structure COPYDATASTRUCT
        Public dwData As IntPtr
        Public cbData As Integer
        Public lpData As IntPtr
    End Structure

    ' FINDWINDOW
    Public Declare Function FindWindow Lib "coredll.dll" Alias "FindWindowW" (ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    ''' <summary>
    ''' cbMaxCount should not exceed the StringBuilder's capacity, since the native call writes up
    ''' to that many characters into it.
    ''' </summary>
    Public Declare Function GetWindowText Lib "coredll.dll" Alias "GetWindowTextW" (ByVal hWnd As IntPtr, ByVal lpString As System.Text.StringBuilder, ByVal cbMaxCount As Integer) As Short

    Public Declare Function SetWindowPos Lib "coredll.dll" Alias "SetWindowPos" (ByVal hwnd As IntPtr, ByVal hwndInsertAfter As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal fuFlags As Integer) As Boolean


    ' SEND MESSAGES
    ''' <summary>
    ''' SendMessage waits until the target window has processed the message; PostMessage only queues
    ''' it and returns.
    ''' </summary>
    Public Declare Function SendMessage Lib "coredll.dll" Alias "SendMessageW" (ByVal hWnd As IntPtr, ByVal Msg As Int32, ByVal wParam As Int32, ByVal lParam As Int32) As Int32


#Region "User message"
    'RADIO OPERATIVO

    Public Const SM_CX_SCREEN As Integer = 0
    Public Const SM_CY_SCREEN As Integer = 1



    'RADIO OPERATIVO
    Public guiIdMsg_Ac_Eu_Value As UInt32
    ''' <summary>
    ''' All three IDs are zero until frmTcpCE's Load registers them.
    ''' </summary>
    Public guiIdMsg_Ac_Eu_Keyb As UInt32
    Public guiIdMsg_Ac_Eu_Logic As UInt32


#End Region
    'DELL4100 keyboard
    Public Const KEY_ESC = &H1B
    ''' <summary>
    ''' Returns the active window attached to the calling thread's message queue.
    ''' </summary>
    Public Declare Function GetActiveWindow Lib "coredll.dll" Alias "GetActiveWindow" () As IntPtr

End Module
