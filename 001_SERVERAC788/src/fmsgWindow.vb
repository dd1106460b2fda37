' Receives WM_COPYDATA messages sent to a hidden message window and dispatches their string
' payload. Fixed strings drive the Asanet listener. Strings starting "REMOTE_ASSISTANCE_START" or
' "REMOTE_DESKTOP_START" are stored whole in globals when they have enough ";"-separated fields.
' "TODXP_MESSAGE" fields are forwarded, and anything else is treated as an "order;state" pair.
' Every message, matched or not, is then passed to the base WndProc.
Option Explicit On 
Option Strict On

Imports Microsoft.WindowsCE.Forms
Imports System.Runtime.InteropServices
Public Class fmsgWindow
    Inherits MessageWindow
    Public Sub New(ByVal f As frmTcpCE)
        msgform = f
        ' Gives the window a title that FindWindow can match.
        Me.Text = "SubClass Server AC788"
    End Sub

    Dim msgform As frmTcpCE

    Protected Overrides Sub WndProc(ByRef msg As Microsoft.WindowsCE.Forms.Message)

        Select Case msg.Msg

            Case modApp.WM_COPYDATA

                Dim m As COPYDATASTRUCT
                ' lParam points to a COPYDATASTRUCT; lpData is read as a null-terminated UTF-16
                ' string, and cbData is not consulted.
                m = CType(Marshal.PtrToStructure(msg.LParam, GetType(COPYDATASTRUCT)), COPYDATASTRUCT)
                Dim s As String = Marshal.PtrToStringUni(m.lpData)

                If s = "ASANETLIST_REQUEST" Then
                    AsynchronousSocketListenerAsanet.SendRequestAsaList()

                ElseIf s = "ASANET_NOT_RUNNING" Then
                    AsynchronousSocketListenerAsanet.ManageSTOPEvent()

                ElseIf s = "ASANET_RUNNING" Then
                    AsynchronousSocketListenerAsanet.SendOrderACUnitState(gstrOrderTest, "START")

                ElseIf s.StartsWith("REMOTE_ASSISTANCE_START") Then
                    Dim myArrayStr() As String

                    myArrayStr = s.Split(";"c)
                    ' A message with at least 15 fields, counting the command itself, is kept
                    ' whole; a shorter one clears the stored data.
                    If myArrayStr.Length >= 15 Then
                        gstrRemoteAssistanceData = s
                    Else
                        gstrRemoteAssistanceData = ""
                    End If

                ElseIf s.StartsWith("REMOTE_DESKTOP_START") Then
                    Dim myArrayStr() As String

                    myArrayStr = s.Split(";"c)
                    If myArrayStr.Length >= 4 Then
                        gstrRemoteDesktopData = s
                    Else
                        gstrRemoteDesktopData = ""
                    End If

                ElseIf s.StartsWith("TODXP_MESSAGE") Then
                    ' Print information
                    Dim myArrayStr() As String

                    myArrayStr = s.Split(";"c)
                    ' "TODXP_MESSAGE;a;b" forwards "a" and "b"; any further fields are ignored.
                    If myArrayStr.Length >= 3 Then
                        AsynchronousSocketListener.SendJobStatusToIXTEVIO(myArrayStr(1), myArrayStr(2))
                    End If

                Else
                    Dim myArrayStr() As String

                    myArrayStr = s.Split(";"c)
                    If myArrayStr.Length >= 2 Then
                        ' For "ORD12;START", ORD12 becomes gstrOrderTest, which a later
                        ' "ASANET_RUNNING" sends with "START". Every pair is forwarded whatever
                        ' its state.
                        If myArrayStr(1) = "START" Then
                            gstrOrderTest = myArrayStr(0)
                        End If
                        AsynchronousSocketListenerAsanet.SendOrderState(myArrayStr(0), myArrayStr(1))
                    End If

                End If

        End Select

        MyBase.WndProc(msg)

    End Sub

End Class
