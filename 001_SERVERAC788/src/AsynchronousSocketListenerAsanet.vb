Imports System
Imports System.IO
Imports System.Threading
Imports System.Text
Imports System.Net
Imports System.Net.Sockets
Imports System.Windows.Forms

Class StateObjectAsanet
    ' Client socket.
    Public workSocketAsanet As Socket = Nothing
    ' Size of receive buffer.
    Public Const BufferSizeAsanet As Integer = 10240
    ' Receive buffer.
    Public bufferAsanet(10240) As Byte
    ' Received data string.
    Public sbAsanet As New StringBuilder
End Class

Class AsynchronousSocketListenerAsanet


    Public Shared listenerAsanet As Socket
    Private Const PORT_TCP_COMUNICATION As Integer = 4001
    Public Shared gHandlerAsanet As Socket

    ' Thread signal.
    Private Shared data As String = Nothing
    Private Shared allDone As New ManualResetEvent(False)
    Private Shared bufFile As Byte()
    Private Shared handler As Socket
    Private Shared state As StateObjectAsanet
    Private Shared fp As FileStream
    Public Shared gstrDebugAsanet As String = ""
    Private Shared content As String = String.Empty
    Private Shared content2 As String = String.Empty
    Private Shared gNum As Int32 = 0
    Private Shared gNumTot As Int32 = 0
    Private Shared TotFileSize As Int32 = 0
    Private Shared strName As String = Nothing
    Private Shared gCmd As CMD = CMD.NONE
    Private Shared buflen As Int32 = 0
    Private Shared bytesRead As Int32 = 0
    Private Shared arraySplit() As String = Nothing
    Private Shared blnTranfertFile As Boolean = False
    Private Shared retReceive As Int32 = 0

    'Timer invio risultati Asanet
    Public Shared WithEvents tmrAsanet As System.Windows.Forms.Timer

    'Var splitting file per tcp
    Private Shared AppArray() As String = Nothing
    Private Shared ind_app As Int32 = 0

    Enum CMD As Integer
        NONE = 0
        ASANETSERVICES = 1
    End Enum

    Private Shared byteData As Byte() = Nothing

    Public Shared Sub LaunchListeningAsanet()

        Dim t_comm_asanet As Thread

        t_comm_asanet = New Thread(AddressOf StartListeningAsanet)
        t_comm_asanet.IsBackground = True
        t_comm_asanet.Start()

    End Sub

    Public Shared Sub StartListeningAsanet()

        ' Establish the local endpoint for the socket.
        Dim ipHostInfoAsanet As IPHostEntry = Dns.GetHostEntry(Dns.GetHostName())
        Dim ipAddressAsanet As IPAddress = IPAddress.Parse("0.0.0.0")
        Dim localEndPointAsanet As New IPEndPoint(ipAddressAsanet, PORT_TCP_COMUNICATION)

        ' Create a TCP/IP socket.
        If listenerAsanet IsNot Nothing Then listenerAsanet.Close()
        listenerAsanet = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Try
            listenerAsanet.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, 1)

            ' Bind the socket to the local endpoint and listen for incoming connections.
            listenerAsanet.Bind(localEndPointAsanet)
            listenerAsanet.Listen(100)
            gHandlerAsanet = Nothing

            gstrDebugAsanet = "Waiting for a Asanet connection..."

            Dim result As [IAsyncResult] = listenerAsanet.BeginAccept(New AsyncCallback(AddressOf AcceptCallback), listenerAsanet)

            Do While result.AsyncState Is listenerAsanet ' until a relaunch replaces this listener
                ' Set the event to nonsignaled state.
                allDone.Reset()

                ' Wait until a connection is accepted.
                allDone.WaitOne()
            Loop
        Catch e As Exception
            Console.WriteLine(e.ToString())
        End Try

    End Sub

    Public Shared Sub AcceptCallback(ByVal ar As IAsyncResult)

        Try
            ' Signal the main thread to continue.
            allDone.Set()

            ' Get the socket that handles the client request.
            Dim listenerAsanet As Socket = CType(ar.AsyncState, Socket)
            If (Not listenerAsanet.IsBound) Then
                Exit Sub
            End If
            Dim handlerAsanet As Socket = listenerAsanet.EndAccept(ar)

            gHandlerAsanet = handlerAsanet
            gstrDebugAsanet = "Client Asanet Connected"

            'Chiamata evento
            app_SendEventToApp(91)

            ' Create the state object.
            Dim stateAsanet As New StateObjectAsanet
            stateAsanet.workSocketAsanet = handlerAsanet
            handlerAsanet.BeginReceive(stateAsanet.bufferAsanet, 0, 10240, 0, New AsyncCallback(AddressOf ReadCallback), stateAsanet)

        Catch e As Exception
            Console.WriteLine(e.ToString())
        End Try

    End Sub

    Public Shared Function Manage_exception(ByVal bytesRead As Integer, ByVal handler As Socket) As Boolean

        Dim blnRes As Boolean = True

        If bytesRead = 0 Then
            ' Remote Device Closed the connection
            If (handler.Connected) Then
                handler.Shutdown(SocketShutdown.Both)
                handler.Close()
                handler = Nothing
                gHandlerAsanet = Nothing
            End If

            LaunchListeningAsanet()

            blnRes = False
        End If

        Return blnRes

    End Function

    Public Shared Sub ReadCallback(ByVal ar As IAsyncResult)
        content = Nothing

        Try
            ' Retrieve the state object and the handler socket
            ' from the asynchronous state object.
            state = CType(ar.AsyncState, StateObjectAsanet)
            handler = state.workSocketAsanet


            bytesRead = 0

            Try
                If handler.Connected Then
                    ' Read data from the client socket. 
                    bytesRead = handler.EndReceive(ar)
                Else
                    ' Client disconnected
                    Exit Sub
                End If


            Catch exSock As SocketException
                'Manage errors
                Manage_exception(bytesRead, handler)
                Exit Sub
            Catch exIO As IOException
                'Manage errors
                Manage_exception(bytesRead, handler)
                Exit Sub
            Catch exDis As ObjectDisposedException
                'Manage errors
                Manage_exception(bytesRead, handler)
                Exit Sub
            Catch ex As Exception
                'Manage errors
                Manage_exception(bytesRead, handler)
                Exit Sub
            End Try



            If (Not Manage_exception(bytesRead, handler)) Then
                Exit Sub
            End If

            blnTranfertFile = False

            'Se è una nuova ricezione azzero bytes letti nel buffer  
            If buflen = 0 Then
                'Controllo
                content2 = System.Text.ASCIIEncoding.ASCII.GetString(state.bufferAsanet, 0, bytesRead)
            End If

            'Coda
            ReDim Preserve bufFile(0 To (bytesRead - 1) + buflen)
            Array.Copy(state.bufferAsanet, 0, bufFile, buflen, bytesRead)

            ' There  might be more data, so store the data received so far.
            buflen = bufFile.Length

            retReceive = 1 'Continuare ad aspettare buffer

            'Verifico la ricezione di tutto il buffer con dimensione legittima del file ricevuto
            'La dimensione complessiva del pacchetto è come minimo AC788#W#<ND>#<Name File>#<File Size>#

            AppArray = content2.Split("#")
            If (AppArray.Length > 8) Then
                'Ordine del env #0 Modello #1 W #2 # sequenziale ordine, # 3 I #4 file number, # 5 file count #6 nome ordine output #7 dimensione .zip
                If AppArray(0) = "AC788" And AppArray(1) = "W" And AppArray(3) = "I" Then
                    If IsNumeric(AppArray(7)) Then 'verifica numerica dimensione file
                        Dim intPos As Integer = (content2.IndexOf("AC788#W#" & AppArray(2) & "#D#") + ("AC788#W#" & AppArray(2) & "#D#").Length)
                        'Verifico dimensione in base a quella dichiarata e quella indicizzata dal buffer
                        If bufFile.Length >= (CType(AppArray(7), Integer) + intPos) Then
                            retReceive = 0 'Buffer ricevuto correttamente, fermare la ricezione
                        Else
                            blnTranfertFile = True
                            retReceive = 1
                        End If
                    Else
                        'Errore di trasmissione file
                        content2.Insert(0, "ERR")
                        retReceive = 2
                    End If
                Else
                    retReceive = 1
                End If
            Else
                retReceive = 1
            End If

            'Ricezione non completata
            If retReceive = 1 And handler.Available <> 0 Then
                ' Not all data received. Get more.
                handler.BeginReceive(state.bufferAsanet, 0, 10240, 0, New AsyncCallback(AddressOf ReadCallback), state)

            ElseIf blnTranfertFile And retReceive <> 0 Then
                handler.BeginReceive(state.bufferAsanet, 0, 10240, 0, New AsyncCallback(AddressOf ReadCallback), state)

            Else 'Ricezione completata correttamente

                'Azzero buffer contatore ricezione
                buflen = 0

                content = content2
                content2 = ""

                'Manage request message received
                If (content.Length > 1) Then

                    'Procedura richiesta informazioni scheda Asanet
                    If (content.StartsWith("AC788#R#")) Then ' indica che e' un comando

                        arraySplit = Nothing
                        arraySplit = content.Split("#")

                        ' Form a String
                        Select Case arraySplit(2)

                            Case "SN"

                                Dim SnAsanet As String = Nothing
                                Dim fwAsanet As String = Nothing

                                'Serial Number
                                SnAsanet = gstrSN

                                System.Threading.Thread.Sleep(200)
                                'Firmware
                                If System.IO.File.Exists("\Windows\osversion") Then
                                    Dim stValues As String() = app_ReadTextFile("\Windows\osversion", True).Split(Chr(13))
                                    If stValues.Length > 1 Then
                                        fwAsanet = stValues(1)
                                        fwAsanet = fwAsanet.Replace(vbLf, "")
                                        fwAsanet = fwAsanet.Replace(vbCr, "")
                                        fwAsanet = fwAsanet.Replace(" ", "")
                                    End If
                                End If

                                'Invia SN e firmware di lettore asanet
                                Send(handler, "AC788#R#SN#" & SnAsanet & "#" & fwAsanet)

                        End Select


                    'Procedura ricezione invio file di trasmissione richiesti
                    ElseIf (content.StartsWith("AC788#W#")) Then ' indica che e' un comando
                        arraySplit = content.Split("#")

                        ' Form a String
                        Select Case arraySplit(2)

                            Case "SE"
                                If (arraySplit(4) = "OK") Then
                                    'Elimino il file trasferito
                                    arraySplit(3) = Path.GetFileName(arraySplit(3))
                                    If (IO.File.Exists("NANDFlash\ac\" & arraySplit(3))) Then
                                        File.Delete("NANDFlash\ac\" & arraySplit(3))
                                    End If
                                    Dim vNames() As String = arraySplit(3).Split("_")
                                    If vNames.Length >= 4 Then
                                        Dim fStop As String = "NANDFlash\ac\" & vNames(0) & "_" & vNames(1) & ".STOP"
                                        If (IO.File.Exists(fStop)) Then
                                            File.Delete(fStop)
                                        End If
                                    End If
                                End If

                            Case "ASALIST"
                                'AC788#W#ASALIST#I#FILESIZE#FILENAME#AC788#W#ASALIST#D#CONTENUTO

                                'Controllo Asalist non cancellato se ancora processato
                                If (arraySplit.Length > 10) Then
                                    If (arraySplit.Length > 6) And arraySplit(3) = "I" Then
                                        'Verifico Header
                                        If arraySplit(8) = "AC788" And arraySplit(9) = "W" And arraySplit(10) = "ASALIST" And arraySplit(11) = "D" Then
                                            'Elimino (the list is kept in the app's folder, where the app reads it)
                                            arraySplit(6) = "NANDFlash\ac\" & Path.GetFileName(arraySplit(6))
                                            If (System.IO.File.Exists(arraySplit(6))) Then
                                                System.IO.File.Delete(arraySplit(6))
                                            End If
                                            'Scrivo su volume Asalist.xml
                                            fp = File.OpenWrite(arraySplit(6))
                                            ind_app = content.IndexOf("AC788#W#ASALIST#D#") + "AC788#W#ASALIST#D#".Length
                                            fp.Write(bufFile, ind_app, bufFile.Length - ind_app)
                                            fp.Close()

                                            'Free resources                                    
                                            GC.Collect()
                                            GC.WaitForPendingFinalizers()
                                            GC.Collect()

                                            Send(handler, "AC788#W#ASALIST#OK")
                                            'Chiamata evento
                                            app_SendEventToApp(93)
                                        Else
                                            'Invio codice errore
                                            Send(handler, "AC788#W#ERR")
                                        End If
                                    Else
                                        'Invio codice errore
                                        Send(handler, "AC788#W#ERR")
                                    End If
                                Else
                                    'Invio codice errore
                                    Send(handler, "AC788#W#ERR")
                                End If

                            Case "ASASERVICE"

                                If arraySplit.Length >= 5 Then
                                    If arraySplit(3) = "OK" Then
                                        If (arraySplit(4) = "START") Then
                                            app_SendEventToApp(92)
                                        End If

                                        If ((arraySplit(4) = "STOP")) Then
                                            Dim strSystemPath As String
                                            Dim fInf As String
                                            strSystemPath = "NANDFlash\ac\"

                                            'Elimina file stop
                                            Dim strOrder As String = arraySplit(5)
                                            strOrder = Path.GetFileName(strOrder.Replace("/", "_"))
                                            fInf = strSystemPath & strOrder & ".STOP"
                                            If (System.IO.File.Exists(fInf)) Then
                                                System.IO.File.Delete(fInf)
                                            End If

                                            'FLAG ASANET STOP acknowlodged
                                            modApp.gstrOrderTest = ""
                                        End If
                                    End If
                                End If

                            Case Else
                                'Invio codice errore
                                Send(handler, "AC788#W#ERR")

                        End Select

                        'Ricezione dati protocollo Asanet
                    ElseIf (content.StartsWith("SPXACSTATION#USB")) Then

                        arraySplit = content.Split("#")

                        If arraySplit.Length >= 2 Then

                            'Invio Dati
                            Dim strSN As String = Nothing
                            Dim strDataPack As String = Nothing
                            strSN = gstrSN
                            strDataPack = "SPXACSTATION#USB#AC788PRO#" & strSN

                            Send(handler, strDataPack)

                        Else
                            'Invio codice errore
                            Send(handler, "AC788#W#ERR")
                        End If

                    Else
                        'Invio codice errore
                        Send(handler, "AC788#W#ERR")
                    End If


                Else
                    handler.BeginReceive(state.bufferAsanet, 0, 10240, 0, New AsyncCallback(AddressOf ReadCallback), state)
                End If

            End If

        Catch e As Exception
            Console.WriteLine(e.ToString())
        End Try

    End Sub

    Public Shared Sub Send(ByVal handler As Socket, ByVal data As String)
        ' Convert the string data to byte data using ASCII encoding.
        byteData = Encoding.ASCII.GetBytes(data)
        ' Begin sending the data to the remote device.
        handler.BeginSend(byteData, 0, byteData.Length, 0, New AsyncCallback(AddressOf SendCallback), handler)
    End Sub

    Public Shared Sub SendFiles(ByVal handler As Socket, ByVal byteData As Byte())
        ' Begin sending the data to the remote device.
        handler.BeginSend(byteData, 0, byteData.Length, 0, New AsyncCallback(AddressOf SendCallback), handler)
    End Sub

    Public Shared Sub SendCallback(ByVal ar As IAsyncResult)
        Try
            ' Retrieve the handler socket
            ' from the asynchronous state object.
            handler = CType(ar.AsyncState, Socket)
            handler.EndSend(ar)
            state.workSocketAsanet = handler
            ' Read data from the remote device.
            handler.BeginReceive(state.bufferAsanet, 0, 10240, 0, New AsyncCallback(AddressOf ReadCallback), state)

        Catch e As Exception
            Console.WriteLine(e.ToString())
        End Try
    End Sub

    Public Shared Sub SendFileEsitoAsanet(ByVal handler As Socket, ByVal nf As String)
        If (System.IO.File.Exists(nf)) Then
            ' Open the stream:
            Dim fStream As FileStream = File.Open(nf, IO.FileMode.Open, FileAccess.Read)
            Dim contentFName As String = Nothing

            Dim reader As BinaryReader
            Dim header As Byte()
            Dim byteDataFileACK As Byte()
            Dim fileContent As Byte()
            Dim totalLength As Integer
            Dim fAppInfo As String

            fAppInfo = "AC788#W#SE#I#1#1#" & IO.Path.GetFileName(nf) & "#" & fStream.Length & "#"

            'Create readable Stream reader buffer for this file
            reader = New BinaryReader(fStream)
            'Read file contents
            fileContent = reader.ReadBytes(CInt(fStream.Length))
            'Releases handle and resources occupied by the FileStream instace
            reader.Close()
            fStream.Close()

            'Free resources 
            GC.Collect()
            GC.WaitForPendingFinalizers()
            GC.Collect()

            'Header di trasmissione: comando, nome file, dimensione file, inizio dati
            contentFName = fAppInfo & "AC788#W#SE#D#"

            'Converto l'header in byte
            header = Encoding.ASCII.GetBytes(contentFName)
            totalLength = header.Length + fileContent.Length - 1

            'Creo array in memoria da trasmettere con header custom
            byteDataFileACK = New Byte(0 To totalLength) {}
            'Appendo header di trasmissione custom
            header.CopyTo(byteDataFileACK, 0)
            'Appendo contenuto del file
            fileContent.CopyTo(byteDataFileACK, contentFName.Length)

            SendFiles(handler, byteDataFileACK)

        End If

    End Sub

    Public Shared Sub SendOrderState(ByVal ordine As String, stato As String)
        'si presuppone aperta la connessione Asanet

        If (gHandlerAsanet IsNot Nothing) Then
            Send(gHandlerAsanet, "AC788#W#ASASERVICE#" & ordine & "#" & stato)
        End If
    End Sub

    Public Shared Sub SendOrderACUnitState(ByVal ordine As String, stato As String)
        'si presuppone aperta la connessione Asanet
        If (gHandlerAsanet IsNot Nothing) Then
            Send(gHandlerAsanet, "AC788#W#ASASERVICESTATE#" & ordine & "#" & stato)
        End If
    End Sub

    Public Shared Sub SendRequestAsaList()
        'si presuppone aperta la connessione Asanet

        If (gHandlerAsanet IsNot Nothing) Then
            Send(gHandlerAsanet, "AC788#R#ASALIST")
        End If
    End Sub

    'Timer ricerca direttorio file xml asanet
    Private Shared Sub tmrAsanet_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrAsanet.Tick

        Dim ind As Integer = 0

        If System.IO.Directory.Exists("NANDFlash\ac\") Then

            Dim files As String() = Directory.GetFiles("NANDFlash\ac\", "*_AsanetResult.xml")

            If files.Length > 0 Then
                For ind = 0 To UBound(files)

                    If System.IO.File.Exists(files(ind)) Then
                        Dim LastTime As DateTime
                        LastTime = System.IO.File.GetLastWriteTime(files(ind))
                        Dim Now_date As New DateTime(DateAndTime.Now.Year, DateAndTime.Now.Month, DateAndTime.Now.Day)
                        'verifica se esiste data piu vecchia
                        If Now_date.Day <> LastTime.Day Then
                            'rimuovo il file
                            System.IO.File.Delete(files(ind))
                        Else

                            If (gHandlerAsanet IsNot Nothing) Then
                                SendFileEsitoAsanet(gHandlerAsanet, files(ind))
                                System.Threading.Thread.Sleep(300)
                                Application.DoEvents()
                            End If
                        End If


                    End If

                Next

            End If

        End If


    End Sub

    'Gestione file STOP
    Public Shared Sub ManageSTOPEvent()
        Dim ind As Integer = 0

        Dim files As String() = Directory.GetFiles("NANDFlash\ac\", "*.STOP")

        If files.Length > 0 Then
            For ind = 0 To UBound(files)

                If System.IO.File.Exists(files(ind)) Then
                    Dim LastTime As DateTime
                    LastTime = System.IO.File.GetLastWriteTime(files(ind))
                    Dim Now_date As New DateTime(DateAndTime.Now.Year, DateAndTime.Now.Month, DateAndTime.Now.Day)
                    'verifica se il file e' di un giorno diverso
                    If Now_date.Day <> LastTime.Day Then
                        'rimuovo il file
                        System.IO.File.Delete(files(ind))
                    Else
                        'Verifico se esistono file xml di questo ordine
                        Dim strNameFile As String
                        strNameFile = System.IO.Path.GetFileName(files(ind))
                        strNameFile = System.IO.Path.GetFileNameWithoutExtension(strNameFile)
                        'cerco tanti file quanti sono gli step
                        Dim filesFound As String() = Directory.GetFiles("NANDFlash\ac\", strNameFile & "*.xml")

                        'Se il file xml non esiste
                        If filesFound.Length = 0 Then
                            'C'è il file STOP inviare l'interruzione e attendere l'OK poi cancellare il file stop
                            If (gHandlerAsanet IsNot Nothing) Then
                                Dim OrderAsanet As String = System.IO.Path.GetFileName(files(ind))
                                OrderAsanet = System.IO.Path.GetFileNameWithoutExtension(OrderAsanet)
                                OrderAsanet = OrderAsanet.Replace("_", "/")
                                SendOrderState(OrderAsanet, "STOP")
                                System.Threading.Thread.Sleep(300)
                                Application.DoEvents()
                            End If
                        End If
                    End If


                End If

            Next

        End If

    End Sub

End Class
