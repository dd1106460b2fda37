' Receives custom window messages and routes them. Value and logic messages run modApp's automaton
' with WParam and LParam, keyboard messages go to app_OnKey, and all other messages fall through
' to the base MessageWindow handling. The frmMain given to the constructor is used only to show a
' debug line in its lblDbg while gblnModeLayout is set. Static counters in WndProc track how many
' handlers are still running, so re-entered calls can be measured and a build-up of WParam 3
' messages can be shed.
Option Strict Off
Option Explicit On

Imports Microsoft.WindowsCE.Forms

Public Class fmsgWindow : Inherits MessageWindow

    ''' <summary>
    ''' Form whose lblDbg shows the debug trace. It is set once, by the constructor.
    ''' </summary>
    Private msgform As frmMain

    Public Sub New(ByVal f As frmMain)
        msgform = f
    End Sub

    Protected Overrides Sub WndProc(ByRef msg As Microsoft.WindowsCE.Forms.Message)

        ' Once set, all three custom messages skip the Select and go to the base WndProc. It is
        ' set when a WParam 3 message arrives while 20 WParam 3 handlers are still running, and
        ' cleared by the first WParam 3 message that finds none running.
        Static sblnIsOnKey As Boolean = False
        ' Number of handlers currently running. It is raised before each call and lowered after
        ' it, so it exceeds 1 only when a handler re-enters WndProc.
        Static sintCounterRCV As Integer = 0
        Static sintMsgs As Integer = 0

        ' Number of debug lines written so far, shown as the last field of the debug text.
        Static intCount As Integer = 0

        If msg.WParam = 3 Then
            If sintMsgs = 20 Then
                sblnIsOnKey = True
            End If
            If sblnIsOnKey Then
                If sintMsgs = 0 Then
                    sblnIsOnKey = False
                End If
            End If
        End If
        If Not sblnIsOnKey Then
            Select Case msg.Msg
                Case modApp.guiIdMsg_Ac_Eu_Value
                    sintCounterRCV += 1
                    If msg.WParam = 3 Then
                        sintMsgs += 1
                    End If
                    If gblnModeLayout Then
                        msgform.lblDbg.Text = "MV=" & msg.WParam.ToInt32 & "," & msg.LParam.ToInt32 & ":" & sintCounterRCV & ":" & intCount
                        intCount += 1
                    End If
                    ' The counters are lowered only after this call returns, so a message nested
                    ' inside it still sees the outer one counted.
                    Call modApp.app_LanciaAutoma(modApp.AUTOMA.IOMESSAGE, msg.WParam.ToInt32, msg.LParam.ToInt32)
                    sintCounterRCV -= 1
                    If msg.WParam = 3 Then
                        sintMsgs -= 1
                    End If
                    Exit Sub
                Case modApp.guiIdMsg_Ac_Eu_Logic
                    ' This status query is answered at once; unlike other logic messages it is
                    ' neither counted nor passed to the automaton.
                    If msg.WParam = 91 Then '&H5B
                        If gblnAsanetProcedure = False Then
                            Call modCe.ce_SendEventData("ASANET_NOT_RUNNING")
                        Else
                            Call modCe.ce_SendEventData("ASANET_RUNNING")
                        End If
                        Exit Sub
                    End If
                    sintCounterRCV += 1
                    If msg.WParam = 3 Then
                        sintMsgs += 1
                    End If
                    If gblnModeLayout Then
                        msgform.lblDbg.Text = "ML=" & msg.WParam.ToInt32 & "," & msg.LParam.ToInt32 & ":" & sintCounterRCV & ":" & intCount
                        intCount += 1
                    End If
                    ' For these five codes outside the STBY page, the busy phase is set and
                    ' reported to the server app before the automaton runs.
                    If msg.WParam = 95 Or msg.WParam = 97 Or msg.WParam = 98 Or msg.WParam = 96 Or msg.WParam = 99 Then
                        If gPag <> modApp.PAG.STBY Then
                            modApp.gstrPhaseProcedure = "PRC_BUSY"
                            Call modApp.app_SendIXTEVIOMessageToServerApp(True)
                        End If
                    End If
                    Call modApp.app_LanciaAutoma(modApp.AUTOMA.IOMESSAGE, msg.WParam.ToInt32, msg.LParam.ToInt32)
                    sintCounterRCV -= 1
                    If msg.WParam = 3 Then
                        sintMsgs -= 1
                    End If
                    Exit Sub
                Case modApp.guiIdMsg_Ac_Eu_Keyb
                    sintCounterRCV += 1
                    If msg.WParam = 3 Then
                        sintMsgs += 1
                    End If
                    If gblnModeLayout Then
                        msgform.lblDbg.Text = "MK=" & msg.WParam.ToInt32 & "," & msg.LParam.ToInt32 & ":" & sintCounterRCV & ":" & intCount
                        intCount += 1
                    End If
                    Call modApp.app_OnKey(msg.WParam.ToInt32)
                    sintCounterRCV -= 1
                    If msg.WParam = 3 Then
                        sintMsgs -= 1
                    End If
                    Exit Sub
            End Select
        End If

        ' Reached by unrouted message ids, and by all three routed ids while sblnIsOnKey is set.
        Call MyBase.WndProc(msg)

    End Sub

End Class
