' Main form that starts the server and then hides itself. Load reads settings and the unit serial
' and registers window messages. It then starts three services, each made of a UDP discovery
' thread, a TCP listener and a timer. Only after that does it create the WM_COPYDATA message
' window, then disable and minimize the form. A 200 ms timer polls debug strings that worker
' threads write, shows them and clears them. Closing the form closes all sockets.
Option Explicit On 
Option Strict On

Imports System
Imports System.Threading
Imports System.Threading.Thread
Imports System.Net.Sockets

Imports System.ComponentModel
Imports System.Windows.Forms

Imports System.IO
Imports System.Diagnostics


Imports Microsoft.WindowsCE.Forms

Public Class frmTcpCE
    ''' <summary>
    ''' Keeps the message window referenced for as long as the form exists.
    ''' </summary>
    Private fmsgWin As fmsgWindow
    Friend WithEvents tmrDisplay As System.Windows.Forms.Timer

    Public Shared thServerUDPAsanet As Thread
    Public Shared thServerUDPInterface As Thread
    Public Shared thServerUDPACSPC As Thread

    Public Shared Sub Main()
        ' Passes the form's Visual Basic default instance to the message loop.
        Application.Run(frmTcpCE)
    End Sub

    ''' <summary>
    ''' The UDP clients are closed without null checks because shared initializers create them. The
    ''' TCP listener sockets are closed only if they were created.
    ''' </summary>
    Private Sub frmTcpCE_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        UDPTestBroadcastAsanet.srvListenBroadCast.Close()
        UDPTestBroadcastAsanet.srvSendBroadCastAsanet.Close()
        If AsynchronousSocketListenerAsanet.listenerAsanet IsNot Nothing Then
            AsynchronousSocketListenerAsanet.listenerAsanet.Close()
        End If

        UDPTestBroadcastInterface.srvListenBroadCast.Close()
        UDPTestBroadcastInterface.srvSendBroadCastInterface.Close()
        If AsynchronousSocketListener.listener IsNot Nothing Then
            AsynchronousSocketListener.listener.Close()
        End If

        UDPTestBroadcastACSPC.srvListenBroadCast.Close()
        UDPTestBroadcastACSPC.srvSendBroadCastInterface.Close()
        If ACSPCSocketListener.listener IsNot Nothing Then
            ACSPCSocketListener.listener.Close()
        End If

    End Sub

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try

            Application.DoEvents()
            Me.Text = "Server AC788"
            Me.lblVer.Text = "v. 0.8"

            'Gets infos of compact
            guiIdMsg_Ac_Eu_Value = CUInt(ce_RegisterWindowMessage("MSG_AC_EU_VALUE"))
            ' The registered IDs are stored in the modApp globals and stay zero until this point.
            guiIdMsg_Ac_Eu_Keyb = CUInt(ce_RegisterWindowMessage("MSG_AC_EU_KEYB"))
            guiIdMsg_Ac_Eu_Logic = CUInt(ce_RegisterWindowMessage("MSG_AC_EU_LOGIC"))


            'Load app setting (IP address)
            app_LoadNetworkSetting()

            app_GetInfoUnit(gstrSN, gstrHW, gstrOS, gstrAPP, False)   'GET INFO APPLICATION AND SN
            ' A serial with X or x past index 8 has every X and x removed. For example,
            ' "123456789X01" has IndexOf("X") = 9, so it becomes "12345678901". An X at index 8 or
            ' lower leaves the serial unchanged.
            If gstrSN.IndexOf("X") > 8 Or gstrSN.IndexOf("x") > 8 Then       'x is part of serial
                gstrSN = gstrSN.Replace("X", "")
                gstrSN = gstrSN.Replace("x", "")
            End If

            ' REMOTE MANAGEMENT
            tmrDisplay = New System.Windows.Forms.Timer
            ' Assigning to the WithEvents field is what connects tmrDisplay_Tick, through its
            ' Handles clause, to this new timer.
            tmrDisplay.Interval = 200 ' set 200 ms
            tmrDisplay.Enabled = True

            ' Label1 and Label3 show debug text only when a debugger is attached; the timer
            ' updates them either way.
            gblnIde = Diagnostics.Debugger.IsAttached()


            If gblnIde = True Then
                Me.Label1.Visible = True
                Me.Label3.Visible = True
            End If

            'Create directory data ac folder is required
            If System.IO.Directory.Exists("NANDFlash\ac\") = False Then
                ' This folder holds FullPackageVers.txt, which the interface UDP responder reads
                ' for every discovery reply.
                System.IO.Directory.CreateDirectory("NANDFlash\ac\")
            End If

            'Start an asynchronous UDP server Asanets
            thServerUDPAsanet = New Thread(AddressOf UDPTestBroadcastAsanet.LaunchAsanetUdpThread)
            ' Each launch routine runs on this thread and can start further background threads of
            ' its own.
            thServerUDPAsanet.IsBackground = True
            thServerUDPAsanet.Start()

            'Start an asynchronous socket to listen for connections
            AsynchronousSocketListenerAsanet.LaunchListeningAsanet()
            'Set Timer
            AsynchronousSocketListenerAsanet.tmrAsanet = New System.Windows.Forms.Timer
            ' A Windows Forms timer raises Tick on the UI thread that created it, here the form's
            ' thread.
            AsynchronousSocketListenerAsanet.tmrAsanet.Interval = 5000 ' set 5 Sec
            AsynchronousSocketListenerAsanet.tmrAsanet.Enabled = True

            ' Set Timer keep alive monitoring
            UDPTestBroadcastAsanet.tmrKAAsanet = New System.Windows.Forms.Timer
            UDPTestBroadcastAsanet.tmrKAAsanet.Interval = 3000 ' set 3 sec
            UDPTestBroadcastAsanet.tmrKAAsanet.Enabled = True


            'Start an asynchronous UDP server to listen broadcasts from Interface
            UDPTestBroadcastInterface.gstrDebug = "Waiting for a UDP requests..."
            ' The status text is set before the thread starts, so the first display tick already
            ' has something to show.
            thServerUDPInterface = New Thread(AddressOf UDPTestBroadcastInterface.LaunchInterfaceUdpThread)
            thServerUDPInterface.IsBackground = True
            thServerUDPInterface.Start()

            'Start an asynchronous socket to listen for connections
            AsynchronousSocketListener.LaunchListeningInterface()
            'Set Timer
            AsynchronousSocketListener.tmrKAInterface = New System.Windows.Forms.Timer
            AsynchronousSocketListener.tmrKAInterface.Interval = 1000 ' set 1 Sec
            AsynchronousSocketListener.tmrKAInterface.Enabled = True

            'Start an asynchronous UDP server to listen broadcasts from ACSPC
            thServerUDPACSPC = New Thread(AddressOf UDPTestBroadcastACSPC.LaunchInterfaceUdpThread)
            thServerUDPACSPC.IsBackground = True
            thServerUDPACSPC.Start()

            'Start an asynchronous socket to listen for connections
            ACSPCSocketListener.LaunchListeningInterface()
            'Set Timer
            ACSPCSocketListener.tmrKAInterface = New System.Windows.Forms.Timer
            ACSPCSocketListener.tmrKAInterface.Interval = 1000 ' set 1 Sec
            ACSPCSocketListener.tmrKAInterface.Enabled = True


            'Minimize window and subclass Form
            fmsgWin = New fmsgWindow(Me)
            ' The message window is created only after every listener has started, so relayed
            ' commands never reach a service that is not yet running.
            Me.WindowState = FormWindowState.Normal
            Me.ControlBox = True
            Me.MinimizeBox = True
            Me.MaximizeBox = True

            ' Disable window DESKTOP
            EnableWindow(Me.Handle, False)
            ' The disabled, minimized form keeps running its message loop and timers but takes no
            ' user input.
            ShowWindow(Me.Handle, SW_MINIMIZE)

        Catch ex As Exception

            ' Any exception skips all later steps, so listeners started after the failing step are
            ' not running.
            MsgBox("General Problem" & Chr(10) & "Please restart AC Unit", MsgBoxStyle.Information, "Server AC788")

        End Try


    End Sub
    ' GESTIONE TIMER DISPLAY
    Private Sub tmrDisplay_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrDisplay.Tick

        If AsynchronousSocketListener.gblnAppKilled = True Then
            AsynchronousSocketListener.gblnAppKilled = False
        End If

        ' Worker threads only overwrite these strings, so each 200 ms tick shows the latest value
        ' and earlier ones written in between are lost.
        If AsynchronousSocketListener.gstrDebug <> "" Then

            ListBox1.Items.Add(AsynchronousSocketListener.gstrDebug)
            lblStatus.Text = AsynchronousSocketListener.gstrDebug
            Me.Label1.Text = AsynchronousSocketListener.gstrDebug
            AsynchronousSocketListener.gstrDebug = ""
            System.Windows.Forms.Application.DoEvents()
        End If


        ' Interface status goes only to Label3, which is visible only under a debugger.
        If UDPTestBroadcastInterface.gstrDebug <> "" Then
            Me.Label3.Text = UDPTestBroadcastInterface.gstrDebug
            UDPTestBroadcastInterface.gstrDebug = ""
            System.Windows.Forms.Application.DoEvents()
        End If

        If AsynchronousSocketListenerAsanet.gstrDebugAsanet <> "" Then
            ListBox1.Items.Add(AsynchronousSocketListenerAsanet.gstrDebugAsanet)
            lblStatusAsanet.Text = AsynchronousSocketListenerAsanet.gstrDebugAsanet
            AsynchronousSocketListenerAsanet.gstrDebugAsanet = ""
            System.Windows.Forms.Application.DoEvents()
        End If


    End Sub


    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Codes 95 to 99 map one to one to the five IXTEVIO buttons, which stay hidden unless made
        ' visible elsewhere.
        app_SendEventToApp(96)
        MessageBox.Show("IXTEVIO: Recovery request Inviato")
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        app_SendEventToApp(99)
        MessageBox.Show("IXTEVIO: Vacuum request Inviato")
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        app_SendEventToApp(95)
        MessageBox.Show("IXTEVIO: Automtic request Inviato")
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        app_SendEventToApp(97)
        MessageBox.Show("IXTEVIO: Charge request Inviato")
    End Sub

    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        app_SendEventToApp(98)
        MessageBox.Show("IXTEVIO: Flushing request Inviato")
    End Sub


    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Button1.Visible = False
        Button2.Visible = False
        Button3.Visible = False
        Button4.Visible = False
        Button5.Visible = False

    End Sub

End Class
