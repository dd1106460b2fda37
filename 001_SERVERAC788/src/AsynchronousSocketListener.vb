Option Explicit On

Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text
Imports System.Runtime.InteropServices

Class AsynchronousSocketListener
    Public Shared listener As Socket
    Private Const PORT As Integer = 4007
    Enum CMD
        NONE
        RESET
        INSTALL
        RESTORE
        UPDATE

    End Enum
    Public Shared hWindowRD As IntPtr
    Private Shared data As String = Nothing
    Private Shared allDone As New ManualResetEvent(False)
    Public Shared gstrDebug As String = ""
    Public Shared gstrDaSpedireAlIXTEVIO As String = ""
    Public Shared gblnAppKilled As Boolean = False
    Public Shared blnKAInterface As Boolean = False
    Public Shared canIsendCONTINUE As Boolean = True
    Private Shared count_no_comunication As Integer = 0
    Public Shared blnComunicationAppDownload As Boolean = False
    Public Shared WithEvents tmrKAInterface As System.Windows.Forms.Timer

    Private Shared bufFile As Byte()

    Private Shared content As String = String.Empty
    Private Shared content2 As String = String.Empty
    Private Shared gNum As Integer = 0
    Private Shared gNumTot As Integer = 0
    Private Shared TotFileSize As Integer = 0
    Private Shared strName As String = Nothing
    Private Shared gCmd As CMD = CMD.NONE
    Private Shared buflen As Integer = 0
    Private Shared bytesRead As Integer = 0
    Private Shared arraySplit As String() = Nothing
    Private Shared blnTranfertFile As Boolean = False
    Private Shared retReceive As Integer = 0
    Private Shared AppArray() As String = Nothing
    Private Shared ind_app As Integer = 0
    Private Shared byteData As Byte() = Nothing

    Public Shared handler As Socket
    Private Shared state As StateObject
    Private Shared fp As IO.FileStream

    Public Shared Sub LaunchListeningInterface()

        Dim t As New Thread(AddressOf AsynchronousSocketListener.StartListening_Interface)
        t.IsBackground = True
        t.Start()

    End Sub
    Public Shared Sub StartListening_Interface()
        ' Establish the local endpoint for the socket.
        Dim localip As IPAddress
        Dim ipHostInfo As IPHostEntry = Dns.GetHostEntry(Dns.GetHostName)
        localip = IPAddress.Parse("0.0.0.0")
        Dim localEndPoint As New IPEndPoint(localip, PORT)

        ' Create a TCP/IP socket.
        If Not listener Is Nothing Then listener.Close()
        listener = New Socket(AddressFamily.InterNetwork, _
            SocketType.Stream, ProtocolType.Tcp)

        ' Bind the socket to the local endpoint and listen for incoming connections.
        Try
            listener.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, 1)
            listener.Bind(localEndPoint)
            listener.Listen(100)
            gstrDebug = "Waiting for a TCP client connection..."
            gblnAppKilled = False
            ' Start an asynchronous socket to listen for connections.

            Dim result As IAsyncResult = listener.BeginAccept(New AsyncCallback(AddressOf AcceptCallback), listener)

            ' Set the event to nonsignaled state.
            While result.AsyncState Is listener ' until a relaunch replaces this listener
                allDone.Reset()
                ' Wait until a connection is made before continuing.
                allDone.WaitOne()
            End While
        Catch e As Exception
            Console.WriteLine(e.ToString())
        End Try
    End Sub 'StartListening


    Public Shared Sub AcceptCallback(ByVal ar As IAsyncResult)

        Dim handlerLoc As Socket
        Try
            If blnKAInterface = False And blnComunicationAppDownload = False Then
                ' Signal the main thread to continue.
                allDone.Set()

                ' Get the socket that handles the client request.
                Dim listener As Socket = CType(ar.AsyncState, Socket)
                If listener.IsBound = False Then
                    gstrDebug = "AcceptCallback Sub: listener NOT connected"
                    Exit Sub
                End If
                handlerLoc = listener.EndAccept(ar)
                blnKAInterface = False
                blnComunicationAppDownload = False
                gstrDebug = "AcceptCallback: TCP Client Connected"

                ' Create the state object.
                Dim Localstate As New StateObject
                Localstate.workSocket = handlerLoc
                handlerLoc.BeginReceive(Localstate.buffer, 0, StateObject.BufferSize, 0, New AsyncCallback(AddressOf ReadCallback), Localstate)
            End If

        Catch e As Exception
            Console.WriteLine(e.ToString())
        End Try
    End Sub 'AcceptCallback


    Public Shared Function Manage_exception(ByVal bytesRead As Integer, ByVal handler As Socket) As Boolean
        Dim blnReturn As Boolean = True
        If bytesRead = 0 Then
            If handler.Connected Then
                gstrDebug = "Manage_exception: shutdown socket handler"
                handler.Shutdown(SocketShutdown.Both)
            End If
            If Not handler Is Nothing Then
                handler.Close()
                gstrDebug = "Manage_exception: close socket handler"
                handler = Nothing
            End If
            If Not modApp.blnNewComunication Then
                If Not listener Is Nothing Then
                    gstrDebug = "Manage_exception: close socket listener"
                    listener.Close()
                    listener = Nothing
                End If
            End If

            blnKAInterface = False
            blnComunicationAppDownload = False
            LaunchListeningInterface()
            blnReturn = False
            Exit Function
        End If
        Return blnReturn
    End Function


    Public Shared Sub ReadCallback(ByVal ar As IAsyncResult)
        ' Retrieve the state object and the handler socket
        ' from the asynchronous state object.


        content = Nothing

        Try
            state = CType(ar.AsyncState, StateObject)

            handler = state.workSocket

            bytesRead = 0
            ' Read data from the client socket.
            Try
                If handler.Connected Then
                    bytesRead = handler.EndReceive(ar)
                Else
                    Exit Sub
                End If
            Catch exSocket As SocketException
                Manage_exception(bytesRead, handler)
                Exit Sub
            Catch exIO As System.IO.IOException
                Manage_exception(bytesRead, handler)
                Exit Sub
            Catch exObject As ObjectDisposedException
                Manage_exception(bytesRead, handler)
                Exit Sub
            Catch ex As Exception
                Manage_exception(bytesRead, handler)
                Exit Sub
            End Try
            If Manage_exception(bytesRead, handler) = False Then
                Exit Sub
            End If
            'quando mi arriva data io l'azzero perch devo reagire in base a come mi viene inviato
            count_no_comunication = 0

            blnTranfertFile = False
            If buflen = 0 Then
                content2 = Encoding.ASCII.GetString(state.buffer, 0, bytesRead)
            End If

            If content2.Length > 0 Then
                If content2.ToLower.IndexOf("nk_") > -1 And content2.ToLower.IndexOf(".bin") > -1 Then
                    buflen = 0
                End If
            End If

            ReDim Preserve bufFile(bytesRead + buflen - 1)
            Array.Copy(state.buffer, 0, bufFile, buflen, bytesRead)
            buflen = bufFile.Length

            retReceive = 1

            AppArray = content2.Split("#"c)

            'se contiene i caratteri AC788 non posso mancare i campi della posizione 5 e della posizione 0
            If AppArray.Length > 8 Then
                If AppArray(0) = "AC788" And AppArray(1) = "W" And AppArray(3) = "I" Then

                    If IsNumeric(AppArray(7)) Then
                        Dim pos As Integer = content2.IndexOf("AC788#W#" & AppArray(2) & "#D#") + ("AC788#W#" & AppArray(2) & "#D#").Length
                        If AppArray(6).ToLower.IndexOf("nk_") > -1 And AppArray(6).ToLower.IndexOf(".bin") > -1 Then
                            Dim fp As FileStream = IO.File.OpenWrite(AppArray(6))

                            If fp.Length + bufFile.Length >= CInt(AppArray(7)) Then
                                retReceive = 0
                            Else
                                blnTranfertFile = True
                                retReceive = 1
                            End If

                            gstrDebug = "dim buf: " & fp.Length.ToString & "-" & retReceive.ToString & "-" & CInt(bufFile.Length)

                            If fp.Length > 0 Then
                                fp.Seek(0, SeekOrigin.End)
                                fp.Write(bufFile, 0, bufFile.Length)
                            Else
                                Dim tok As String = "AC788#W#OSPROGRAM#D#"
                                Dim pos2 As Integer = content2.IndexOf(tok) + tok.Length
                                fp.Write(bufFile, pos2, bufFile.Length - pos2)
                            End If
                            fp.Close()
                            GC.Collect()
                            GC.WaitForPendingFinalizers()
                            GC.Collect()
                            ReDim bufFile(0)
                        Else
                            If bufFile.Length >= CInt(AppArray(7)) + pos Then
                                retReceive = 0
                            Else
                                blnTranfertFile = True
                                retReceive = 1
                            End If
                        End If
                    Else
                        content2.Insert(0, "ERR")
                        retReceive = 2
                    End If
                Else
                    retReceive = 1
                End If
            Else
                retReceive = 1
            End If

            If retReceive = 1 And handler.Available <> 0 Then
                handler.BeginReceive(state.buffer, 0, StateObject.BufferSize, 0, New AsyncCallback(AddressOf ReadCallback), state)
            Else
                If blnTranfertFile And retReceive <> 0 Then
                    handler.BeginReceive(state.buffer, 0, StateObject.BufferSize, 0, New AsyncCallback(AddressOf ReadCallback), state)
                Else
                    buflen = 0


                    content = content2
                    content2 = ""

                    'PARSER USED BY PCWinLoad.exe and Ac788app.exe

                    If content.Length > 1 Then
                        If content.StartsWith("AC788#R#") Then
                            arraySplit = (content.Split("#"c))
                            Select Case arraySplit(2)


                                Case "SN" ' AC788#R#SN#B.2.1#0000000000001
                                    'SI RICERCA DAL BASE IL SERIAL NUMBER E LE INFO DI SISTEMA E SPEDISCE
                                    Dim cpu As String = Nothing
                                    Dim sver As String = Nothing
                                    Dim SWver As String = Nothing
                                    Dim SNstr As String = Nothing

                                    SNstr = modApp.gstrSN
                                    If SNstr = Space(13) Or SNstr.Length <> 13 Then SNstr = "ERR_SNWRONG"
                                    If IO.File.Exists("\Windows\osversion") Then
                                        Dim filecontent As String = modApp.app_ReadTextFile("\Windows\osversion", True)
                                        Dim split1() As String = filecontent.Split(vbCrLf)
                                        If split1.Length > 1 Then
                                            sver = split1(1)
                                            sver = sver.Replace(vbLf, "")
                                            sver = sver.Replace(vbCr, "")
                                            sver = sver.TrimEnd(" ")
                                            If InStr(sver, " ") > 0 Then SWver = Mid(sver, InStr(sver, " ") + 1) Else SWver = sver

                                        Else
                                            SWver = "ERR_OSWRONG"
                                        End If
                                    Else
                                        SWver = "ERR_OSFILE"
                                    End If
                                    If IO.File.Exists("NANDFlash\ac\FullPackageVers.txt") Then
                                        cpu = modApp.app_ReadTextFile("NANDFlash\ac\FullPackageVers.txt", False)
                                    Else
                                        cpu = "ERR_APPNOFILEVER"
                                    End If
                                    If IO.File.Exists("NANDFlash\ac\Ac788app.exe") = False Then cpu = "ERR_APPNOFILEEXE"
                                    If IO.Directory.Exists("NANDFlash\ac\") = False Then
                                        cpu = "ERR_APPNOPATH"
                                    Else
                                        Dim filelist() As String = IO.Directory.GetFiles("NANDFlash\ac\", "*.*")
                                        If filelist.Length < 1 Then
                                            cpu = "ERR_APPNOFILES"
                                        End If
                                    End If
                                    Dim strHW As String = ""
                                    strHW = modApp.gstrHW
                                    If Not IsNumeric(strHW) Then strHW = "ERR_HWWRONG"
                                    blnComunicationAppDownload = True
                                    Send(handler, "AC788#R#SN#" & SNstr & "#" & SWver & "#" & cpu & "#" & strHW)

                                Case "DT" ' AC788#R#DT FRQUENTE Ritorna all'Ac788App la Data e l'ora del SO
                                    Dim dow As Integer
                                    Dim month As Integer
                                    Dim yeay As Integer
                                    Dim hour As Integer
                                    Dim min As Integer
                                    Dim sec As Integer
                                    If arraySplit.Length >= 4 Then
                                        If arraySplit(3) = "A" Then
                                            ' la data arriva dal dallo strumento applicativo arrichito con la getdate.exe

                                            dow = CInt(Now.Day.ToString.PadLeft(2, "0"))
                                            month = CInt(Now.Month.ToString.PadLeft(2, "0"))
                                            yeay = CInt(Now.Year.ToString.PadLeft(4, "0"))
                                            hour = CInt(Now.Hour.ToString.PadLeft(2, "0"))
                                            min = CInt(Now.Minute.ToString.PadLeft(2, "0"))
                                            sec = CInt(Now.Second.ToString.PadLeft(2, "0"))
                                        Else
                                            ' la data arriva dallo strumento sviluppo senza getdate.exe
                                            Try
                                            Catch ex As Exception
                                                dow = CInt(Now.Day.ToString.PadLeft(2, "0"))
                                                month = CInt(Now.Month.ToString.PadLeft(2, "0"))
                                                yeay = CInt(Now.Year.ToString.PadLeft(4, "0"))
                                                hour = CInt(Now.Hour.ToString.PadLeft(2, "0"))
                                                min = CInt(Now.Minute.ToString.PadLeft(2, "0"))
                                                sec = CInt(Now.Second.ToString.PadLeft(2, "0"))
                                            End Try
                                        End If
                                    End If
                                    Thread.Sleep(200)
                                    Send(handler, "AC788#R#DT#" & arraySplit(3) & "#" & dow.ToString & "#" & month.ToString & "#" _
                                         & yeay.ToString & "#" & hour.ToString & "#" & min.ToString & "#" & sec.ToString)

                                Case "UL" ' AC788#R#UL Informa l'Ac788app della necessit di effettuare l'update
                                    Dim ind As Short = 0
                                    Thread.Sleep(200)
                                    Send(handler, "AC788#R#UL#" & ind.ToString)

                                Case "REPORTS" ' AC788#R#REPORTS Richiede il download dei reports dall'Ac788APP
                                    If IO.File.Exists("NANDFlash\ac\AC788reports.csv") Then
                                        SendFileReport(handler)
                                    Else
                                        Send(handler, "AC788#R#REPORTS#NO")
                                    End If

                                Case "GR" ' AC788#R#GR RICHIESTA GAS
                                    If IO.File.Exists("NANDFlash\ac\AC788_values.ini") Then
                                        Dim strGas As String = modApp.app_ReadIni("NANDFlash\ac\AC788_values.ini", "", "bRefrigerantType")
                                        Send(handler, "AC788#R#GR#" & strGas)
                                    Else
                                        If Not IO.File.Exists("NANDFlash\AC788_values.ini") And Not IO.File.Exists("NANDFlash\AC788_values.iniupd") Then
                                            Send(handler, "AC788#R#GR#2")
                                        Else
                                            Send(handler, "AC788#R#GR#3")
                                        End If
                                    End If

                                Case Else
                                    Send(handler, "AC788#R#ERR")
                            End Select


                        ElseIf content.StartsWith("AC788#W#") Then
                            arraySplit = (content.Split("#"c))

                            Select Case arraySplit(2)
                                Case "COMUNICATION"
                                    Send(handler, "AC788#W#COMUNICATION#OK")
                                Case "APPRUNNING" 'determina se l'app  su in memoria
                                    Dim h As IntPtr
                                    h = modApp.FindWindow(IntPtr.Zero, "AC788PRO")
                                    If h <> 0 Then
                                        Send(handler, "AC788#W#APPRUNNING#YES")
                                    Else
                                        Send(handler, "AC788#W#APPRUNNING#NO")
                                        gblnAppKilled = True
                                    End If

                                Case "KILLAPP" 'Uccide se necessario il processo AC788PRO
                                    modApp.KillProcessbyWindowName("AC788PRO")
                                    Send(handler, "AC788#W#KILLAPP#OK")
                                    gblnAppKilled = True
                                Case "LA" 'LA = LANCIA APPLICATIVO
                                    If arraySplit.Length >= 5 Then
                                        Dim si As New ProcessStartInfo
                                        si.WorkingDirectory = arraySplit(3)
                                        si.FileName = arraySplit(3) + arraySplit(4)
                                        si.UseShellExecute = True
                                        Try
                                            System.Diagnostics.Process.Start(si)
                                        Catch ex As Exception

                                        End Try
                                        Send(handler, "AC788#W#LA#OK#" & arraySplit(4))
                                    Else
                                        Send(handler, "AC788#W#LA#ERR")
                                    End If

                                Case "TA" 'TA= TEST ACCESS e restituisce il file di validazione sincrono
                                    If arraySplit.Length <= 4 Then
                                        Send(handler, "AC788#W#TA#OK")
                                    Else
                                        If arraySplit.Length > 4 Then
                                            If arraySplit(8) = "AC788" And arraySplit(9) = "W" And arraySplit(10) = "TA" And arraySplit(11) = "D" Then
                                                If IO.File.Exists(arraySplit(6)) Then IO.File.Delete(arraySplit(6))
                                                Dim fp As FileStream = IO.File.OpenWrite(arraySplit(6))
                                                Dim tok As String = "AC788#W#TA#D#"
                                                Dim pos As Integer = content.IndexOf(tok) + tok.Length
                                                fp.Write(bufFile, pos, bufFile.Length - pos)
                                                fp.Close()
                                            End If
                                            'ql file viene scritto nella directory NANDFlash\ac\ ed avr un nome formμalmente uguale
                                            'a quello di input ma estensione VAL
                                            Dim valfilename As String = Nothing
                                            If IO.File.Exists(arraySplit(6)) Then
                                                valfilename = IO.Path.GetFileNameWithoutExtension(arraySplit(6)) & ".val"
                                                modApp.app_TestActivation(arraySplit(6), valfilename)
                                            End If
                                            If IO.File.Exists("NANDFlash\ac\" & valfilename) Then SendFileEsito("TA", handler, "NANDFlash\ac\" & valfilename)
                                            If IO.File.Exists(arraySplit(6)) Then IO.File.Delete(arraySplit(6))
                                        End If
                                    End If

                                Case "SE" ' SE = SEND ESITO e restituisce il file ResultDataFile.xml prodotto dalla suite
                                    If IO.File.Exists("NANDFlash\ac\ResultDataFile.xml") Then
                                        SendFileEsito("SE", handler, "NANDFlash\ac\ResultDataFile.xml")
                                    Else
                                        Send(handler, "AC788#W#SE#NO")
                                    End If

                                Case "SEDXP" ' SEDXP = SEND ESITO IXTEVIO e restituisce il file ResultIXTEVIO.xml generato nella cartella NandFlash \Ac
                                    If IO.File.Exists("NANDFlash\ac\ResultIXTEVIO.xml") Then
                                        SendFileEsitoIXTEVIO("SEDXP", handler, "NANDFlash\ac\ResultIXTEVIO.xml")
                                    Else
                                        Send(handler, "AC788#W#SEDXP#NO")
                                    End If
                                Case "SN"
                                    ' AC788#W#SN cx SPEDISCE IL SERIALE AD AC788APP   

                                    If arraySplit(3).Length = 13 Then
                                        Dim SN As Byte() = Encoding.ASCII.GetBytes(arraySplit(3))
                                        Send(handler, "AC788#W#SN#ERR")
                                    Else
                                        Send(handler, "AC788#W#SN#ERR")
                                    End If

                                Case "DT" 'AC788#W#DT Sets the iMx Date and Time
                                    Dim retsetDAT As Boolean = False
                                    If arraySplit.Length >= 9 Then

                                        If arraySplit(3) = "A" Then ' la data arriva dal dallo strumento applicativo arrichito con la getdate.exe
                                            retsetDAT = modApp.SetDateTime(arraySplit(4), arraySplit(5), arraySplit(6), arraySplit(7), arraySplit(8))
                                        Else 'la data arriva dallo strumento di sviluppo senza getdate.exe

                                        End If
                                    End If


                                    If retsetDAT = False Then
                                        Send(handler, "AC788#W#DT#ERR")
                                    Else
                                        Send(handler, "AC788#W#DT#OK")
                                    End If

                                Case "UL"
                                    Send(handler, "AC788#W#UL#OK")
                                    Thread.Sleep(200)


                                Case "BA", "RE", "BI", "BU"   'BACKUP, RESET, INSTALL, UPDATE
                                    Dim blnEndCmd As Boolean = False
                                    If arraySplit.Length <= 4 Then 'AC788#W#BA#OK sposto questo comando perchè pilotato dall'interfaccia manuale

                                        If arraySplit(2) = "RE" Then
                                            gCmd = CMD.RESET
                                        Else
                                            If arraySplit(2) = "BI" Then
                                                gCmd = CMD.INSTALL
                                                modApp.app_Reset(1)
                                                'se viene chiamato con il comando RS l'Ac788app provvede a preservare i ini dall'overwrite con il default
                                            Else
                                                If arraySplit(2) = "BU" Then
                                                    gCmd = CMD.UPDATE
                                                Else
                                                    gCmd = CMD.NONE
                                                End If
                                            End If
                                        End If
                                        modApp.di = New IO.DirectoryInfo("NANDFlash\ac\")
                                        modApp.aryFi = modApp.di.GetFiles("*.*")

                                        Application.DoEvents()
                                        Thread.Sleep(100)
                                        If modApp.aryFi.Length > 0 Then
                                            app_Backup(handler, 1, gCmd) 'inizia col primo file
                                        Else
                                            blnEndCmd = True
                                        End If


                                    Else
                                        If arraySplit(3) = "OK" And arraySplit(4) = arraySplit(5) Then
                                            blnEndCmd = True
                                        Else
                                            app_Backup(handler, CInt(arraySplit(4)) + 1, gCmd)
                                        End If
                                    End If

                                    If blnEndCmd Then
                                        If gCmd = CMD.RESET Then
                                            modApp.app_Reset(0)
                                            Send(handler, "AC788#W#RE#OK")
                                            gCmd = CMD.NONE
                                        Else
                                            If gCmd = CMD.INSTALL Then
                                                Send(handler, "AC788#W#IN#GO")
                                            Else
                                                If gCmd = CMD.UPDATE Then
                                                    Send(handler, "AC788#W#UP#GO")
                                                Else
                                                    Send(handler, "AC788#W#BA#ENDOK")
                                                    gCmd = CMD.NONE
                                                End If
                                            End If
                                        End If
                                    End If

                                Case "IXTEVIO_AUTOMATIC"


                                    blnKAInterface = False
                                    count_no_comunication = 0
                                    modApp.app_WriteTaskIXTEVIODetails(arraySplit)
                                    modApp.app_SendEventToApp(&H5F)
                                    Send(handler, "AC788#R#TODXP#AUTOMATICA#PRC_START#endl")


                                Case "IXTEVIO_VACUUM"


                                    blnKAInterface = False
                                    count_no_comunication = 0
                                    modApp.app_WriteTaskIXTEVIODetails(arraySplit)
                                    modApp.app_SendEventToApp(&H63)
                                    Send(handler, "AC788#R#TODXP#VUOTO#PRC_START#endl")


                                Case "IXTEVIO_CHARGE"

                                    blnKAInterface = False
                                    count_no_comunication = 0
                                    modApp.app_WriteTaskIXTEVIODetails(arraySplit)
                                    modApp.app_SendEventToApp(&H61)
                                    Send(handler, "AC788#R#TODXP#CARICA#PRC_START#endl")

                                Case "IXTEVIO_RECOVERY"

                                    blnKAInterface = False
                                    count_no_comunication = 0
                                    modApp.app_WriteTaskIXTEVIODetails(arraySplit)
                                    modApp.app_SendEventToApp(&H60)
                                    Send(handler, "AC788#R#TODXP#RECUPERO#PRC_START#endl")

                                Case "IXTEVIO_FLUSH"

                                    blnKAInterface = False
                                    count_no_comunication = 0
                                    modApp.app_WriteTaskIXTEVIODetails(arraySplit)
                                    modApp.app_SendEventToApp(&H62)
                                    Send(handler, "AC788#R#TODXP#FLUSHING#PRC_START#endl")
                                Case "IXTEVIO_CONTINUE"


                                    blnKAInterface = True
                                    count_no_comunication = 0
                                    If gstrDaSpedireAlIXTEVIO = "" Then
                                        System.Diagnostics.Debug.WriteLine("CONTINUE OK")
                                        Send(handler, "AC788#R#TODXP#CONTINUE#OK#endl")
                                    Else


                                        Send(handler, gstrDaSpedireAlIXTEVIO)
                                        System.Diagnostics.Debug.WriteLine(gstrDaSpedireAlIXTEVIO)
                                        gstrDaSpedireAlIXTEVIO = ""

                                    End If

                                Case "IXTEVIO_STOP"


                                    If Not handler Is Nothing Then
                                        If handler.Connected Then handler.Shutdown(SocketShutdown.Both)
                                        handler.Close()
                                        handler = Nothing
                                        LaunchListeningInterface()
                                        blnKAInterface = False
                                    End If

                                Case "UP", "IN", "RS"
                                    If arraySplit(2) = "UP" Then 'AC788#W#UP attende una Risposta alla richiesta di Update AC788#W#OK
                                        If arraySplit.Length = 3 Then

                                            Send(handler, "AC788#W#UP#GO")
                                        ElseIf arraySplit.Length > 6 And _
                                           arraySplit(3) = "I" Then 'AC788#W#UP#I#1#1#SPCDCUCS.dll#19456# Arrivato il primo blocco del file
                                            If arraySplit(8) = "AC788" And arraySplit(9) = "W" And arraySplit(10) = "UP" And arraySplit(11) = "D" Then
                                                'Invio il file Windows\IMXVAC780.exe perchè allegato al comando AC788#W#UP#D# 
                                                If IO.File.Exists(arraySplit(6)) Then IO.File.Delete(arraySplit(6))
                                                Dim fp As FileStream = IO.File.OpenWrite(arraySplit(6))
                                                Dim tok As String = "AC788#W#UP#D#"
                                                Dim pos As Integer = content.IndexOf(tok) + tok.Length
                                                fp.Write(bufFile, pos, bufFile.Length - pos)
                                                fp.Close()
                                                GC.Collect()
                                                GC.WaitForPendingFinalizers()
                                                GC.Collect()
                                                'AC788#W#UP#OK#1#1#SPCDCUCS.dll#19456#
                                                Send(handler, "AC788#W#UP#OK#" & arraySplit(4) & "#" & arraySplit(5) & "#")
                                            Else
                                                Send(handler, "AC788#W#ERR")
                                            End If
                                        Else
                                            Send(handler, "AC788#W#ERR")
                                        End If

                                    ElseIf arraySplit(2) = "IN" Then 'AC788#W#IN#I#1#1#PCD.CUCO.dll#19456# Arrivato il primo blocco del file
                                        If arraySplit.Length > 6 And _
                                            arraySplit(3) = "I" Then
                                            If arraySplit(8) = "AC788" And arraySplit(9) = "W" And arraySplit(10) = "IN" And arraySplit(11) = "D" Then
                                                'Invio il file Windows\IMXVAC780.exe perchè allegato al comando AC788#W#UP#D# 

                                                Dim fp As FileStream = IO.File.OpenWrite(arraySplit(6))
                                                Dim tok As String = "AC788#W#IN#D#"
                                                Dim pos As Integer = content.IndexOf(tok) + tok.Length
                                                fp.Write(bufFile, pos, bufFile.Length - pos)
                                                fp.Close()
                                                GC.Collect()
                                                GC.WaitForPendingFinalizers()
                                                GC.Collect()
                                                Send(handler, "AC788#W#IN#OK#" & arraySplit(4) & "#" & arraySplit(5) & "#")

                                            Else
                                                Send(handler, "AC788#W#ERR")
                                            End If
                                        Else
                                            Send(handler, "AC788#W#ERR")
                                        End If

                                    ElseIf arraySplit(2) = "RS" Then 'AC788#W#IN#I#1#1#PCD.CUCO.dll#19456# Arrivato il primo blocco del file
                                        If arraySplit.Length = 3 Then 'AC788#W#IN ATTENDE L'INFORMAZIONE COMPLETA DEI COMPONENTI DA COMPONENTI PRESENTI NELLA CARTELLA DI INSTALLAZIONE
                                            gCmd = CMD.RESTORE
                                            modApp.app_Reset(0)
                                            Send(handler, "AC788#W#RS#GO")
                                        ElseIf arraySplit.Length > 6 And _
                                            arraySplit(3) = "I" Then
                                            If arraySplit(8) = "AC788" And arraySplit(9) = "W" And arraySplit(10) = "RS" And arraySplit(11) = "D" Then
                                                'Invio il file Windows\IMXVAC780.exe perchè allegato al comando AC788#W#UP#D# 

                                                Dim fp As FileStream = IO.File.OpenWrite(arraySplit(6))
                                                Dim tok As String = "AC788#W#RS#D#"
                                                Dim pos As Integer = content.IndexOf(tok) + tok.Length
                                                fp.Write(bufFile, pos, bufFile.Length - pos)
                                                fp.Close()
                                                GC.Collect()
                                                GC.WaitForPendingFinalizers()
                                                GC.Collect()
                                                Send(handler, "AC788#W#RS#OK#" & arraySplit(4) & "#" & arraySplit(5) & "#")

                                            Else
                                                Send(handler, "AC788#W#ERR")
                                            End If
                                        Else
                                            Send(handler, "AC788#W#ERR")
                                        End If
                                    End If

                                Case "REMOTEDESKTOP" 'AC788#W#REMOTEDESKTOP#STOP comando per fermare l'invio delle schermate
                                    If arraySplit(3) = "START" Then
                                        If Not IO.File.Exists("NANDFlash\ac\RD.txt") Then
                                            Dim fp As FileStream = IO.File.OpenWrite("NANDFlash\ac\RD.txt")
                                            Dim b() As Byte = Encoding.ASCII.GetBytes("RD")
                                            fp.Write(b, 0, b.Length)
                                            fp.Close()
                                        End If
                                        hWindowRD = modApp.FindWindow(IntPtr.Zero, "AC788PRO")
                                        If hWindowRD <> 0 Then SendScreenImage(handler)
                                        blnKAInterface = True
                                    Else
                                        If arraySplit(3) = "CONTINUE" Then
                                            If hWindowRD <> 0 Then SendScreenImage(handler)
                                        Else
                                            If IO.File.Exists("NANDFlash\ac\RD.txt") Then IO.File.Delete("NANDFlash\ac\RD.txt")
                                            modApp.gstrRemoteDesktopData = ""
                                            Send(handler, "AC788#W#RD#STOP")
                                            blnKAInterface = False
                                        End If
                                    End If
                                Case "REMOTE_ASSISTANCE_START"
                                    If Not IO.File.Exists("NANDFlash\ac\RA.txt") Then
                                        Dim fp As FileStream = IO.File.OpenWrite("NANDFlash\ac\RA.txt")
                                        Dim b() As Byte = Encoding.ASCII.GetBytes("RA")
                                        fp.Write(b, 0, b.Length)
                                        fp.Close()
                                    End If
                                    hWindowRD = modApp.FindWindow(IntPtr.Zero, "AC788PRO")
                                    If hWindowRD = 0 Then modApp.gstrRemoteAssistanceData = ""
                                    If modApp.gstrRemoteAssistanceData.Split(";").Length >= 15 Then
                                        Send(handler, "AC788#W#REMOTE_ASSISTANCE_START#" & modApp.gstrRemoteAssistanceData)
                                    Else
                                        Send(handler, "AC788#W#REMOTE_ASSISTANCE_START#DATAERR")
                                    End If

                                Case "REMOTE_ASSISTANCE_STOP"
                                    If IO.File.Exists("NANDFlash\ac\RA.txt") Then IO.File.Delete("NANDFlash\ac\RA.txt")
                                    If IO.File.Exists("NANDFlash\ac\RD.txt") Then IO.File.Delete("NANDFlash\ac\RD.txt")
                                    modApp.gstrRemoteAssistanceData = ""

                                    Send(handler, "AC788#W#REMOTE_ASSISTANCE_STOP#OK")
                                    blnKAInterface = False

                                Case "KEY" 'AC788#W#KEY#OBJ 0. Invia il KEY DOWN dell tasto identificato dal suo numereico
                                    If IsNumeric(arraySplit(3)) Then
                                        If Not hWindowRD = 0 Then
                                            If CType(arraySplit(3), Integer) = 20 Or CType(arraySplit(3), Integer) = 144 Or CType(arraySplit(3), Integer) = 145 Then
                                                modApp.keybd_event(CType(arraySplit(3), Integer), 0, &H0, 0)
                                                Application.DoEvents()
                                                modApp.keybd_event(CType(arraySplit(3), Integer), 0, &H2, 0)
                                            Else
                                                modApp.keybd_event(CType(arraySplit(3), Integer), 0, &H0, 0)
                                                If Not CType(arraySplit(3), Integer) = 16 And Not CType(arraySplit(3), Integer) = 65536 And Not CType(arraySplit(3), Integer) = 161 And Not CType(arraySplit(3), Integer) = 160 Then
                                                    modApp.keybd_event(CType(arraySplit(3), Integer), 0, &H2, 0)
                                                End If
                                            End If
                                        End If
                                        Send(handler, "AC788#W#KEY#OK")
                                    End If
                                Case "KEYUP" 'AC788#W#KEY#OBJ 2. Invia il KEY UP dell tasto identificato dal suo numereico
                                    If IsNumeric(arraySplit(3)) Then
                                        If Not hWindowRD = 0 Then
                                            modApp.keybd_event(CType(arraySplit(3), Integer), 0, &H2, 0)
                                        End If
                                        Send(handler, "AC788#W#KEYUP#OK")
                                    End If

                                Case "OSPROGRAM" 'AC788#W#OSPROGRAM#I#1#1#NK.BIN#30576KB di dati

                                    If arraySplit.Length <= 4 Then
                                        If arraySplit.Length = 4 Then
                                            If arraySplit(3) = "GO" Then
                                                Dim nk As String = "nk.bin"
                                                Dim fncollection() As String = IO.Directory.GetFiles("NANDFlash\", "nk*.bin")
                                                If fncollection.Length > 0 Then nk = IO.Path.GetFileName(fncollection(0))
                                            Else
                                                Send(handler, "AC788#W#ERR")
                                            End If
                                        Else
                                            Send(handler, "AC788#W#OSPROGRAM#INIT") 'conferma al C# la ricezione del comando 
                                        End If
                                    ElseIf arraySplit.Length > 4 Then
                                        If arraySplit(8) = "AC788" And arraySplit(9) = "W" And arraySplit(10) = "OSPROGRAM" And arraySplit(11) = "D" Then
                                            If AppArray(6).ToLower.IndexOf("nk_") < 0 And AppArray(6).ToLower.IndexOf(".bin") < 0 Then
                                                If IO.File.Exists(arraySplit(6)) Then IO.File.Delete(arraySplit(6))
                                                Dim fp As FileStream = IO.File.OpenWrite(arraySplit(6))
                                                Dim tok As String = "AC788#W#OSPROGRAM#D#"
                                                Dim pos As Integer = content.IndexOf(tok) + tok.Length
                                                fp.Write(bufFile, pos, bufFile.Length - pos)
                                                fp.Close()
                                            End If
                                        End If
                                        GC.Collect()
                                        GC.WaitForPendingFinalizers()
                                        GC.Collect()
                                        If AppArray(6).ToLower.IndexOf("nk_") > -1 And AppArray(6).ToLower.IndexOf(".bin") > -1 Then
                                            Send(handler, "AC788#W#OSPROGRAM#OSOK") 'conferma al C# la ricezione della patch di sistema operativo
                                        Else
                                            If arraySplit(6).IndexOf("splash.bmp") > -1 Then Send(handler, "AC788#W#OSPROGRAM#SPLASHOK")
                                        End If
                                    End If

                                Case Else
                                    Send(handler, "AC788#W#ERR")

                            End Select

                        ElseIf content.StartsWith("SPXACSTATION#USB") Then
                            arraySplit = (content.Split("#"c))

                            If arraySplit.Length >= 2 Then
                                Dim SNstr As String = Nothing
                                Dim conts As String
                                SNstr = modApp.gstrSN
                                conts = "SPXACSTATION#USB#AC788#" & SNstr
                                Send(handler, conts)
                            Else
                                Send(handler, "AC788#W#ERR")

                            End If

                        Else
                            Send(handler, "AC788#W#ERR")

                        End If
                    Else
                        handler.BeginReceive(state.buffer, 0, StateObject.BufferSize, 0, New AsyncCallback(AddressOf ReadCallback), state)
                    End If
                End If
            End If

        Catch ex As Exception
            Debug.WriteLine("ECCEZIONE nella ReadCallback " & ex.ToString)
        End Try


    End Sub 'ReadCallback


    Public Shared Sub Send(ByVal handler As Socket, ByVal data As String)
        ' Convert the string data to byte data using ASCII encoding.
        Try
            byteData = Encoding.ASCII.GetBytes(data)
            ' Begin sending the data to the remote device.
            handler.BeginSend(byteData, 0, byteData.Length, 0, _
                     New AsyncCallback(AddressOf SendCallback), handler)

        Catch e As Exception
            Console.WriteLine("Errore nella Send()")
        End Try
    End Sub 'Send


    Public Shared Sub SendFiles(ByVal handler As Socket, ByVal byteData As Byte())
        ' Begin sending the data to the remote device.
        handler.BeginSend(byteData, 0, byteData.Length, SocketFlags.None, _
                 New AsyncCallback(AddressOf SendCallback), handler)

    End Sub 'SendFiles

    Public Shared Sub SendCallback(ByVal ar As IAsyncResult)

        Try
            ' Retrieve the socket from the state object.
            handler = CType(ar.AsyncState, Socket)

            state.workSocket = handler
            handler.BeginReceive(state.buffer, 0, StateObject.BufferSize, 0, New AsyncCallback(AddressOf ReadCallback), state)

        Catch e As Exception
            Debug.WriteLine("ECCEZIONE nella SendCallBack " & e.ToString)
        End Try
    End Sub

    Public Shared Function app_Backup(ByVal handler As Socket, ByVal ii As Integer, ByVal command As CMD) As Integer
        Dim fileName As String = Nothing
        app_Backup = 0

        Try
            Dim blnReturn As Boolean
            Dim dirExist As Boolean = IO.Directory.Exists("NANDFlash\ac\")
            If dirExist Then
                If modApp.aryFi.Length > 0 Then
                    Dim appdata As String = Nothing
                    Dim fi As IO.FileInfo = modApp.aryFi(ii - 1)
                    Dim fs As IO.FileStream
                    Select Case fi.Name.ToLower
                        Case ("Ac788app.exe").ToLower
                            fileName = modApp.gstrSN
                            modApp.CreateFileSigned("NANDFlash\ac\" & fi.Name, "NANDFlash\ac\" & fi.Name & "CRYPT", fileName, False)
                            fs = IO.File.Open("NANDFlash\ac\" & fi.Name & "CRYPT", IO.FileMode.Open, IO.FileAccess.Read)
                        Case ("AC788_values.ini").ToLower, ("AC788_gz.ini").ToLower, ("AC788app.ini").ToLower _
                            , ("R1234YF_values.fs").ToLower, ("R1234YF_gz.fs").ToLower
                            modApp.CryptFile("NANDFlash\ac\" & fi.Name, 55, "NANDFlash\ac\" & fi.Name & "CRYPT")
                            fs = IO.File.Open("NANDFlash\ac\" & fi.Name & "CRYPT", IO.FileMode.Open, IO.FileAccess.Read)
                        Case Else
                            fs = IO.File.Open("NANDFlash\ac\" & fi.Name, IO.FileMode.Open, IO.FileAccess.Read)
                    End Select

                    Dim strcont As String = "AC788#W#BA#I#" & ii & "#" & modApp.aryFi.Length & "#" & fi.Name & "#" & fs.Length & "#"
                    Dim reader As New IO.BinaryReader(fs)

                    Dim bin() As Byte = reader.ReadBytes(CInt(fs.Length))
                    reader.Close()
                    fs.Close()
                    If IO.File.Exists("NANDFlash\ac\" & fi.Name & "CRYPT") Then IO.File.Delete("NANDFlash\ac\" & fi.Name & "CRYPT")
                    If command = CMD.INSTALL Then
                        Dim appo As String = fi.Name
                        If appo.IndexOf(".exe", StringComparison.CurrentCultureIgnoreCase) = -1 And appo.IndexOf(".dll", StringComparison.CurrentCultureIgnoreCase) = -1 Then
                            blnReturn = IO.File.Exists("NANDFlash\" & appo)
                            If blnReturn Then IO.File.Delete("NANDFlash\" & appo)
                            If IO.File.Exists("NANDFlash\ac\" & appo) Then IO.File.Copy("NANDFlash\ac\" & appo, "NANDFlash\" & appo, True)
                        End If
                        If IO.File.Exists("NANDFlash\ac\" & appo) Then IO.File.Delete("NANDFlash\ac\" & appo)
                    End If

                    appdata = strcont & "AC788#W#BA#D#"
                    Dim enc As Encoding = Encoding.ASCII
                    Dim bytes() As Byte
                    Dim lenBuf As Integer
                    bytes = enc.GetBytes(appdata)
                    lenBuf = bin.Length + bytes.Length - 1
                    Dim buf(lenBuf) As Byte
                    bytes.CopyTo(buf, 0)
                    bin.CopyTo(buf, appdata.Length)

                    SendFiles(handler, buf)

                End If
            End If
            blnReturn = True
        Catch ex As Exception
            Debug.WriteLine("ECCEZIONE nella appBackup " & ex.ToString)
        End Try

    End Function

    Public Shared Sub SendFileEsito(ByVal strCmd As String, ByVal handler As Socket, ByVal nf As String)


        If IO.File.Exists(nf) Then
            Dim fn As String = IO.Path.GetFileName(nf)
            Dim fs As IO.FileStream

            fs = IO.File.Open(nf, IO.FileMode.Open, IO.FileAccess.Read)
            Dim strcont As String = "AC788#W#" & strCmd & "#I#1#1#" & fn & "#" & fs.Length & "#"

            Dim reader As New IO.BinaryReader(fs)

            Dim bin() As Byte = reader.ReadBytes(CInt(fs.Length))
            reader.Close()
            fs.Close()
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            System.GC.Collect()
            strcont = strcont & "AC788#W#" & strCmd & "#D#"
            Dim enc As Encoding = Encoding.ASCII
            Dim bytes() As Byte
            Dim lenBuf As Integer
            bytes = enc.GetBytes(strcont)
            lenBuf = bin.Length + bytes.Length - 1
            Dim buf(lenBuf) As Byte
            bytes.CopyTo(buf, 0)
            bin.CopyTo(buf, strcont.Length)

            SendFiles(handler, buf)

            If IO.File.Exists(nf) Then IO.File.Delete(nf)
        End If
    End Sub

    Public Shared Sub SendFileEsitoIXTEVIO(ByVal strCmd As String, ByVal handler As Socket, ByVal nf As String)

        Try
            If IO.File.Exists(nf) Then
                Dim fs As IO.FileStream

                fs = IO.File.Open(nf, IO.FileMode.Open, IO.FileAccess.Read)
                Dim fn As String = IO.Path.GetFileName(nf)
                Dim strcont As String = "AC788#W#SEDXP#I#1#1#" & fn & "#" & fs.Length & "#"

                Dim reader As New IO.BinaryReader(fs)

                Dim bin() As Byte = reader.ReadBytes(CInt(fs.Length))
                reader.Close()
                fs.Close()
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
                System.GC.Collect()
                strcont = strcont & "AC788#W#SEDXP#D#"
                Dim enc As Encoding = Encoding.ASCII
                Dim bytes() As Byte
                Dim lenBuf As Integer
                bytes = enc.GetBytes(strcont)
                lenBuf = bin.Length + bytes.Length - 1
                Dim buf(lenBuf) As Byte
                bytes.CopyTo(buf, 0)
                bin.CopyTo(buf, strcont.Length)

                SendFiles(handler, buf)

                If IO.File.Exists(nf) Then IO.File.Delete(nf)
            End If
        Catch ex As Exception
            Debug.WriteLine("ECCEZIONE nella SendFileEsitoIXTEVIO " & ex.ToString)
        End Try
    End Sub

    Public Shared Sub SendFileReport(ByVal handler As Socket)
        Dim nf As String = "NANDFlash\ac\AC788reports.csv"

        If IO.File.Exists(nf) Then
            Dim fs As IO.FileStream
            fs = IO.File.Open(nf, IO.FileMode.Open, IO.FileAccess.Read)
            Dim strcont As String = "AC788#R#REPORTS#I#1#1#AC788reports.csv#" & fs.Length & "#"
            Dim reader As New IO.BinaryReader(fs)
            Dim bin() As Byte = reader.ReadBytes(CInt(fs.Length))
            reader.Close()
            fs.Close()
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            System.GC.Collect()
            strcont = strcont & "AC788#R#REPORTS#D#"
            Dim enc As Encoding = Encoding.ASCII
            Dim bytes() As Byte
            Dim lenBuf As Integer
            bytes = enc.GetBytes(strcont)
            lenBuf = bin.Length + bytes.Length - 1
            Dim buf(lenBuf) As Byte
            bytes.CopyTo(buf, 0)
            bin.CopyTo(buf, strcont.Length)
            SendFiles(handler, buf)
        End If
    End Sub

    Private Shared Sub SendScreenImage(ByVal hndSocket As Socket)
        Dim hndDeviceContext As IntPtr = modApp.GetDC(hWindowRD)

        Dim screenBitmap As New Bitmap(320, 240)
        Dim screenGraphics As Graphics = Graphics.FromImage(screenBitmap)
        Dim screenGraphicsDc As IntPtr = screenGraphics.GetHdc()

        modApp.BitBlt(screenGraphicsDc, 0, 0, screenBitmap.Width, screenBitmap.Height, hndDeviceContext, 0, 0, 13369376)
        modApp.ReleaseDC(hWindowRD, hndDeviceContext)
        screenGraphics.ReleaseHdc(screenGraphicsDc)
        screenGraphics.Dispose()
        Dim rdJPegimage As Byte()
        Dim str As System.IO.MemoryStream
        str = New System.IO.MemoryStream()
        screenBitmap.Save(str, System.Drawing.Imaging.ImageFormat.Jpeg)
        rdJPegimage = str.GetBuffer()

        rdJPegimage = str.GetBuffer()

        screenBitmap.Dispose()
        str.Close()
        Dim strcont As String
        strcont = "AC788#W#RD#I#1#1#img.jpg#" & rdJPegimage.Length & "#"

        Dim strcont2 As String = strcont & "AC788#W#RD#D#"
        If modApp.gstrRemoteDesktopData = "" Then
            strcont2 = strcont2 & "REMOTE_DESKTOP_START;;;@"
        Else
            strcont2 = strcont2 & modApp.gstrRemoteDesktopData & "@"
        End If

        Dim enc As Encoding = Encoding.ASCII
        Dim bytes() As Byte
        Dim lenBuf As Integer
        bytes = enc.GetBytes(strcont2)
        lenBuf = rdJPegimage.Length + bytes.Length - 1
        Dim buf(lenBuf) As Byte
        bytes.CopyTo(buf, 0)
        rdJPegimage.CopyTo(buf, strcont2.Length)

        If Not hndSocket Is Nothing Then
            SendFiles(hndSocket, buf)
        End If

    End Sub 'SendScreenImage

    Public Shared Sub SendJobStatusToIXTEVIO(ByVal procedura As String, ByVal stato As String)
        gstrDaSpedireAlIXTEVIO = "AC788#R#TODXP#" & procedura & "#" & stato & "#endline"
    End Sub

    Private Shared Sub tmrKAInterface_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrKAInterface.Tick
        If blnKAInterface = True Then
            count_no_comunication += 1

            If Not handler Is Nothing Then
                gstrDebug = "tmrKAInterface: lost " & count_no_comunication.ToString & " count"
                If count_no_comunication > 20 Then 'pi di x cicli senza comunicazione 
                    '> 20 secondi
                    If handler.Connected = True Then
                        gstrDebug = "tmrKAInterface: socket NOT connected"
                        handler.Shutdown(SocketShutdown.Both)
                    Else
                        gstrDebug = "tmrKAInterface: socket connected"
                    End If

                    handler.Close()
                    handler = Nothing
                    count_no_comunication = -1

                End If
                If count_no_comunication = -1 Then
                    Application.DoEvents()
                    Thread.Sleep(2000)
                    gstrDebug = "tmrKAInterface: CLOSING socket..."
                    Application.DoEvents()
                    Thread.Sleep(1000)
                    LaunchListeningInterface()
                    count_no_comunication = 0
                    blnKAInterface = False
                End If
            End If

        End If
    End Sub

End Class 'AsynchronousSocketListener
