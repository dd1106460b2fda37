' Shared configuration, native-call declarations and helper routines for the server application,
' all held in one module. File names on flash and SD storage are built from the path constants.
' The INI helpers scan text files line by line and match sections and keys without regard to case.
' app_LoadNetworkSetting reads an adapter configuration through app_ReadIni, writes it to the
' registry and then calls app_Renew_Network to rebind the adapter. Other helpers broadcast
' registered window messages, add or strip a signature prefix, XOR-encode settings files, find
' results in an XML file and set the device clock. Several readers return a default value ("", -1
' or placeholders) instead of failing when their file is missing.
Imports System
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Reflection
Imports System.IO
Imports System.Collections
Imports System.EventArgs
Imports System.Text
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports Microsoft.Win32



Partial Module modApp


#Region "AC788"
    ' ****************************************************
    ' *************** APPLICATION CONFIGURATION **********
    ' ****************************************************

    Public Const APP_NAME As String = "Server AC788"
    Public Const APP_VERSION As String = "v. 0.8"


    ' **************************************
    ' *************** INSTALLATION
    ' **************************************

    Public Const PATH_INSTALL As String = "SDMemory\i\"

    ' **************************************
    ' *************** UPGRADE
    ' **************************************

    Public Const PATH_UPGRADE As String = "SDMemory\u\"

    ' **************************************
    ' *************** RECOVERY
    ' **************************************


    Public Const PATH_RECOVERY As String = "SDMemory\r\"

    ' **************************************
    ' *************** NANDFlash
    ' **************************************

    Public Const PATH_APPLICATION As String = "NANDFlash\ac\"
    Public Const PATH_FLASH As String = "NANDFlash\"
    Public Const PATH_TEMP As String = "NANDFlash\ac\Temp\"

    Public Const NF_XML As String = "ResultDataFile.xml"
    Public Const NF_IXTEVIO_XML As String = "ResultIXTEVIO.xml"
    Public Const NF_REPORTS As String = "AC788reports.csv"
    Public Const NF_OSTIMESTAMP As String = "\Windows\osversion"
    Public Const NF_FILE_PACKAGE_VERS As String = "FullPackageVers.txt"
    Public Const NF_INI_VALUES_APPLICATION As String = "AC788_values.ini"
    Public Const NF_INI_VALUES_GZ As String = "AC788_gz.ini"
    Public Const NF_INI_VALUES_APP As String = "AC788app.ini"
    Public Const NF_INI_VALUES_APPLICATION_FS As String = "R1234YF_values.fs"
    Public Const NF_INI_VALUES_GZ_FS As String = "R1234YF_gz.fs"

    Public Const NF_OS_SPLASH_UPDATE As String = "splash.bmp"
    Public Const NF_APPLICATION As String = "Ac788app.exe"

#End Region

#Region "VB"

    ' **********************************************************************
    ' *************** MODULE FOR READ FILES IN A DIRECTORY
    ' **********************************************************************

    Public di As DirectoryInfo
    ''' <summary>
    ''' Scratch directory listing shared at module level; app_Reset overwrites di and aryFi on every
    ''' call, so their contents are only meaningful right after that call.
    ''' </summary>
    Public aryFi() As FileInfo


    ' **************************************
    ' *************** MESSAGGI FOR AC_EU
    ' **************************************


    ' **************************************
    ' *************** COSTANTI 
    ' **************************************

    Public Const MSG_AC_EU_VALUE As String = "MSG_AC_EU_VALUE"
    Public Const MSG_AC_EU_KEYB As String = "MSG_AC_EU_KEYB"
    '****************!!!!  ATTENZIONE  !!!!!**********************
    ' MODIFICARE ANCHE NELL'APPLICATION il nome delle queue
    '************************************************************
    Public Const MSG_AC_EU_LOGIC As String = "MSG_AC_EU_LOGIC"

    ''' <summary>
    ''' 0xFFFF is the well-known broadcast handle: a message sent to it reaches every top-level
    ''' window, which is how app_SendEventToApp reaches the other application without knowing its
    ''' window.
    ''' </summary>
    Public Const HWND_BROADCAST As Int64 = &HFFFFL
    Public Const WM_FONTCHANGE As Int64 = &H1DL

    Public Const MSG_ASANET_STATUS_PROGRAM As Int32 = 91
    Public Const MSG_ASANET_SELECT_ITEM_OK As Int32 = 92
    Public Const MSG_ASANET_SERVICES As Int32 = 93

    Public Const MSG_IXTEVIO_AUTOMATIC As Int32 = 95
    Public Const MSG_IXTEVIO_RECOVERY As Int32 = 96
    Public Const MSG_IXTEVIO_CHARGE As Int32 = 97
    Public Const MSG_IXTEVIO_FLUSH As Int32 = 98
    Public Const MSG_IXTEVIO_VACUUM As Int32 = 99

    Public Const SW_MINIMIZED As Int32 = 6



#End Region
#Region "FUNCTIONS VAR"


    Public blnNewComunication As Boolean = False

#End Region

#Region "PROGRAM VAR"
    Public gstrRemoteAssistanceData As String = ""
    Public gstrRemoteDesktopData As String = ""

#End Region
#Region "VARIANO"
    Public gstrSN As String = ""
    Public gstrOS As String = ""
    Public gstrHW As String = ""
    Public gstrAPP As String = ""

    Public gblnIde As Boolean

#End Region

    Public gstrOrderTest As String

#Region "API"

    Public Const WM_SETTINGCHANGE As Int64 = &H1AL



    Declare Function CreateFile Lib "coredll" (ByVal lpFileName As String, _
                    ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, _
                    ByVal lpSecurityAttributes As Integer, ByVal dwCreationDisposition As Integer, _
                    ByVal dwFLagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer


    <DllImport("coredll.dll", EntryPoint:="DeviceIoControl")> _
    Private Function DeviceIoControl _
        (ByVal hDevice As Integer, _
         ByVal dwIoControlCode As Integer, _
         ByVal lpInBuffer As String, _
         ByVal nInBufferSize As Integer, _
         ByVal lpOutBuffer As Byte(), _
         ByVal nOutBufferSize As Integer, _
         ByRef lpBytesReturned As Integer, _
         ByVal lpOverlapped As Integer) As Integer
    End Function

    ''' <summary>
    ''' This GENERIC_READ value is not used by the CreateFile call in app_Renew_Network, which
    ''' passes its access mask literally.
    ''' </summary>
    Private Const GENERIC_READ As Int32 = &H80000000
    Private Const OPEN_EXISTING As Int32 = 3
    ''' <summary>
    ''' Control code passed to the NDIS device in app_Renew_Network; the input buffer names the
    ''' adapter to unbind and bind again so that new registry TCP/IP settings are picked up.
    ''' </summary>
    Private Const IOCTL_NDIS_REBIND_ADAPTER As UInt32 = &H17002EUI


    <DllImport("coredll", EntryPoint:="RegisterWindowMessage", SetLastError:=True)> _
    Public Function RegisterWindowMessage(ByVal lpMessage As String) As Integer
    End Function


    <DllImport("coredll.dll", EntryPoint:="SendMessage")> _
    Public Function SendMessage(ByVal hWnd As System.IntPtr, ByVal Msg As Integer, ByVal wParam As System.IntPtr, ByRef lParam As System.IntPtr) As Boolean
    End Function


    Declare Function FindWindow Lib "Coredll" (ByVal className As IntPtr, ByVal windowName As String) As IntPtr
    Private Declare Function WaitForSingleObject Lib "Coredll" (ByVal hHandle As IntPtr, ByVal dwMilliseconds As IntPtr) As IntPtr
    Declare Function CloseHandle Lib "Coredll" (ByVal hObject As IntPtr) As IntPtr

    Private Declare Function PostMessage Lib "Coredll" (ByVal hwnd As IntPtr, ByVal wMsg As IntPtr, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    Private Declare Function IsWindow Lib "Coredll" (ByVal hwnd As IntPtr) As IntPtr
    Private Declare Function OpenProcess Lib "Coredll" (ByVal dwDesiredAccess As IntPtr, ByVal bInheritHandle As IntPtr, ByVal dwProcessId As IntPtr) As IntPtr
    Private Declare Function GetWindowThreadProcessId Lib "Coredll" (ByVal hwnd As IntPtr, ByVal lpdwProcessId As IntPtr) As IntPtr
    Private Declare Function TerminateProcess Lib "Coredll" (ByVal Process As IntPtr, ByVal ExitCode As IntPtr) As IntPtr

    ''' <summary>
    ''' Passed through IntPtr to WaitForSingleObject, -1 becomes the all-ones timeout that means
    ''' wait with no time limit.
    ''' </summary>
    Private Const INFINITE = -1
    ''' <summary>
    ''' Only this access right is requested in KillProcessbyWindowName; it is what allows
    ''' WaitForSingleObject to wait on the process handle.
    ''' </summary>
    Private Const SYNCHRONIZE = &H100000


    <DllImport("coredll.dll", EntryPoint:="BitBlt")> _
    Public Function BitBlt(ByVal hdcDest As IntPtr, ByVal nXDest As Int32, ByVal nYDest As Int32, ByVal nWidth As Int32, ByVal nHeight As Int32, ByVal hdcSrc As IntPtr, ByVal nXSrc As Int32, ByVal nYSrc As Int32, ByVal dwRop As Int32) As System.Boolean
    End Function
    <DllImport("coredll.dll", EntryPoint:="GetDC")> _
    Public Function GetDC(ByVal hWnd As IntPtr) As IntPtr
    End Function
    <DllImport("coredll.dll", EntryPoint:="ReleaseDC")> _
    Public Function ReleaseDC(ByVal hWnd As IntPtr, ByVal hDC As IntPtr) As Int32
    End Function
    Public Const SRCCOPY As UInt32 = &HCC0020UI
    Public Const WM_COPYDATA As Int32 = &H4A
    Declare Sub keybd_event Lib "coredll.dll" (ByVal bVk As Byte, ByVal bScan As Byte, ByVal dwFlags As Int32, ByVal dwExtraInfo As Int32)

    Private Declare Function settimeofday Lib "libc" (ByVal tv() As Long, ByVal tz As IntPtr) As Integer
    Declare Function GetAsyncKeyState Lib "coredll" (ByVal vkey As Integer) As Short
    Declare Function GetKeyState Lib "coredll" (ByVal vkey As Integer) As Short

    Private Const WM_CLOSE As Integer = &H10

#End Region

#Region "READ/WRITE INI"

    ''' <summary>
    ''' Reads a comma-separated test file, keeps every line longer than 13 characters that does not
    ''' start with "Serial", and writes a new CSV into PATH_APPLICATION with a fixed header. Each
    ''' kept line with at least three fields is written as field 0, a 14-character field built from
    ''' the temp buffer, field 2 and the text of blnTest. The output is opened with OpenWrite, which
    ''' does not truncate, so an older and longer file keeps its trailing bytes. Nothing is written
    ''' when the source file is missing.
    ''' </summary>
    Public Sub app_TestActivation(ByVal full_path_namefile_test As String, ByVal nf_test_result As String)

        Dim strV As String = Nothing
        Dim arraytest() As String = Nothing


        If Not File.Exists(full_path_namefile_test) Then Exit Sub
        Dim srf As StreamReader = File.OpenText(full_path_namefile_test)

        Dim index As Int32 = 0
        Do
            strV = srf.ReadLine()
            ' The length test runs before StartsWith; a line of 13 characters or fewer is dropped
            ' even if it holds commas.
            If strV.Length > 13 And Not strV.StartsWith("Serial") Then
                ' The array grows by one slot per kept line, so after the loop index equals the
                ' number of kept lines.
                ReDim Preserve arraytest(index)
                arraytest(index) = strV
                index += 1
            End If

        Loop While Not srf.EndOfStream()

        srf.Close()

        Dim fs As FileStream = File.OpenWrite(modApp.PATH_APPLICATION & nf_test_result)
        Dim array As Byte()
        Dim databuffer As Byte()
        Dim blnTest As Boolean
        Dim strSerial As String

        array = System.Text.Encoding.ASCII.GetBytes("SerialNumber,PersonalCode,RAC,Status")
        ' Every row is terminated by an explicit CR LF byte pair rather than by a writer, so the
        ' output always uses DOS line endings.
        fs.Write(array, 0, array.Length) : fs.WriteByte(13) : fs.WriteByte(10)
        databuffer = New Byte(13) {}
        blnTest = False

        For index = 0 To arraytest.Length - 1
            Dim arraysplit() As String = arraytest(index).Split(CChar(","))
            If arraysplit.Length > 2 Then
                Dim arrayBuff_SN As Byte() = System.Text.Encoding.ASCII.GetBytes(arraysplit(0))
                Dim temp(14) As Byte

                strSerial = System.Text.Encoding.ASCII.GetString(temp, 0, 14)

                ' A row needs three comma-separated fields; for "A,B,C,D" the written row is "A,"
                ' then the 14-character field, then ",C," and the Status text; field 1 and
                ' anything after field 2 are not copied.
                array = System.Text.Encoding.ASCII.GetBytes(arraysplit(0) & "," & strSerial & "," & arraysplit(2) & "," & blnTest.ToString())
                fs.Write(array, 0, array.Length) : fs.WriteByte(13) : fs.WriteByte(10)
                ' Lets the UI thread process pending messages between rows so the form stays
                ' responsive during a long file.
                Application.DoEvents()
            End If
        Next

        fs.Close()


    End Sub
    ''' <summary>
    ''' Asks the process that owns the window with the given title to close by posting WM_CLOSE,
    ''' then blocks until that process exits. If a window with the same title still exists
    ''' afterwards, TerminateProcess is called on the handle. The caller's thread does not return
    ''' while the target process keeps running.
    ''' </summary>
    Public Sub KillProcessbyWindowName(ByVal WindowName As String)
        Dim Process As IntPtr
        Dim ThreadId As IntPtr
        Dim hWnd As IntPtr
        Dim ProcessId As IntPtr
        hWnd = FindWindow(IntPtr.Zero, WindowName)
        ' GetWindowThreadProcessId writes the process id into a 4-byte unmanaged buffer; it is
        ' zeroed first so a failed lookup leaves id 0, and the buffer is freed right after
        ' reading.
        Dim pidBuf As IntPtr = Marshal.AllocHGlobal(4)
        Marshal.WriteInt32(pidBuf, 0)
        ThreadId = GetWindowThreadProcessId(hWnd, pidBuf)
        ProcessId = New IntPtr(Marshal.ReadInt32(pidBuf))
        Marshal.FreeHGlobal(pidBuf)
        Process = OpenProcess(SYNCHRONIZE, 0, ProcessId)
        Dim Int_PostMessage As IntPtr
        Dim Int_WaitForSingleObject As IntPtr
        Dim Int_IsWindow As IntPtr
        ' PostMessage queues the close request and returns at once; the wait on the process handle
        ' that follows is what makes this routine synchronous.
        Int_PostMessage = PostMessage(hWnd, WM_CLOSE, New IntPtr, New IntPtr)
        Int_WaitForSingleObject = WaitForSingleObject(Process, INFINITE)
        Application.DoEvents()
        hWnd = FindWindow(IntPtr.Zero, WindowName)
        Int_IsWindow = IsWindow(hWnd)
        ' IsWindow returns nonzero when the handle still names a window; only the value 1 triggers
        ' termination.
        If Int_IsWindow = 1 Then
            TerminateProcess(Process, 0)
        End If
    End Sub
    ''' <summary>
    ''' Concatenates every line of the file; with blnWithCrlf each line, including the last, gets CR
    ''' LF appended, so lines "a" and "b" give "a\r\nb\r\n", and without it they give "ab". A
    ''' missing file yields "".
    ''' </summary>
    Public Function app_ReadTextFile(ByVal strF As String, Optional ByVal blnWithCrlf As Boolean = True) As String
        ' applied to files with several rows of text
        Dim strR As String = ""
        app_ReadTextFile = strR
        If Not File.Exists(strF) Then Exit Function
        Dim srf As StreamReader = File.OpenText(strF)
        ' Peek returns -1 at end of stream, so the loop also handles an empty file by returning
        ' "".
        Do While srf.Peek() >= 0
            strR = strR & srf.ReadLine() & IIf(blnWithCrlf, vbCrLf, "")
        Loop
        srf.Close()
        app_ReadTextFile = strR
    End Function
    ''' <summary>
    ''' Returns the value of key strK in section strS of the INI file strF, or "" if the file or key
    ''' is missing. Section and key are matched case-insensitively, the value keeps its original
    ''' case, and the first match ends the scan. An empty section name makes every line of the file
    ''' eligible regardless of which section it sits in.
    ''' </summary>
    Public Function app_ReadIni(ByVal strF As String, ByVal strS As String, ByVal strK As String) As String
        Dim l As Integer
        Dim strBuf, strTarget As String
        Dim blnSectionOK, blnHasSection As Boolean
        Dim ris As String = ""
        If Not File.Exists(strF) Then Return ris
        blnSectionOK = False
        blnHasSection = False
        ' vbCr & vbLf must be present also at EOF
        If strS = "" Then
            ' With no section requested the search is not limited to any section, so the first
            ' matching key anywhere in the file wins.
            blnHasSection = True
        End If
        'vado in lower case
        strS = "[" & strS.ToLower() & "]"
        ' l is the key length used later to cut the value off the original line.
        strK = strK.ToLower()
        l = Len(strK)
        'apro il file in lettura
        Dim srf As StreamReader = File.OpenText(strF)
        Do While srf.Peek() >= 0
            strBuf = srf.ReadLine()
            ' Peek gives the next character, so a line is only skipped when the following
            ' character is a NUL; at end of file Peek is -1 and the last line is still processed.
            If srf.Peek() <> 0 Then
                ' altre sezioni
                If InStr(strBuf, "[") > 0 And InStr(strBuf, "]") > 0 Then
                    ' Any line holding both brackets is treated as a section header and closes the
                    ' current section; the check below reopens it only if this header is the one
                    ' requested.
                    blnSectionOK = False
                End If
                ' copia per eventuali rewrites
                'vado in lower case
                strTarget = strBuf
                strBuf = strBuf.ToLower()
                'tolgo gli spazi a dx e sx
                strBuf = strBuf.TrimEnd()
                strBuf = strBuf.TrimStart()
                'se trovo la sezione cercata ok
                If strBuf = strS Then blnSectionOK = True
                ' Lines inside the requested section are checked, including the header line
                ' itself, which cannot match because it has no "=" after its first character.
                If blnSectionOK Or blnHasSection Then
                    ' parto dopo il primo = iniziale
                    Dim strRitorno As String = ""
                    If strBuf.Length > 0 Then
                        ' The search for "=" starts at index 1, so a line beginning with "=" has
                        ' no key and is ignored.
                        Dim strbuffer As Integer = strBuf.IndexOf(CChar("="), 1)
                        If strbuffer > -1 Then
                            strRitorno = strBuf.Substring(0, strbuffer)
                            strRitorno = strRitorno.Trim
                        End If
                    End If
                    If strRitorno = strK Then
                        'eliminate spaces to sx and dx
                        strTarget = strTarget.TrimEnd()
                        strTarget = strTarget.TrimStart()
                        Dim strV As String = Trim(Right(strTarget, Len(strTarget) - l - 1))
                        ' Only one "=" is removed, and only when the space between key and "="
                        ' made it survive the cut above.
                        If strV.StartsWith("=") Then strV = strV.Remove(0, 1)
                        ris = strV.Trim
                        Exit Do
                    End If
                End If
            End If
        Loop
        'chiudo il file
        srf.Close()
        ' è andata a buon fine...
        app_ReadIni = ris
    End Function

    ''' <summary>
    ''' Applies the adapter settings in \Server\FEC1.cfg to the FEC1 TCP/IP registry key, then
    ''' rebinds the adapter. Nothing happens if the file is missing or the key cannot be opened for
    ''' writing.
    ''' </summary>
    Public Sub app_LoadNetworkSetting()

        Dim RegKey As RegistryKey
        Dim confnf As String = "\Server\FEC1.cfg"

        Dim arrayBuff As Byte()
        arrayBuff = Nothing


        Dim str As String = Nothing

        If Not File.Exists(confnf) Then Exit Sub

        ' app_ReadIni returns the value in its original case, so only the exact text "DHCP"
        ' selects DHCP; any other value, including "" when the key is missing, selects the static
        ' branch.
        Dim enable_dhcp As String = modApp.app_ReadIni(confnf, "TYPE", "AddressType")
        Dim ip As String = modApp.app_ReadIni(confnf, "IPInformation", "Ip")
        Dim subnet As String = modApp.app_ReadIni(confnf, "IPInformation", "Subnet")
        Dim gateway As String = modApp.app_ReadIni(confnf, "IPInformation", "Gateway")


        ' The key is opened writable; without write access SetValue would throw.
        RegKey = Registry.LocalMachine.OpenSubKey("Comm\FEC1\Parms\TcpIp", True)
        If Not IsNothing(RegKey) Then
            If enable_dhcp = "DHCP" Then
                RegKey.SetValue("EnableDHCP", "1", RegistryValueKind.DWord)
            Else
                RegKey.SetValue("EnableDHCP", "0", RegistryValueKind.DWord)

                arrayBuff = New Byte(1) {}
                arrayBuff(0) = &H0
                arrayBuff(1) = &H0
                ' In the static branch WINS and DNS are cleared and the IP, subnet and gateway
                ' strings are written exactly as read, empty if absent from the file.
                RegKey.SetValue("WINS", "")
                RegKey.SetValue("DNS", "")
                RegKey.SetValue("DefaultGateway", gateway)
                RegKey.SetValue("Subnetmask", subnet)
                RegKey.SetValue("IpAddress", ip)
            End If

            ' The registry is flushed before the rebind so that the adapter reads the new values
            ' when it is bound again.
            RegKey.Flush()
            RegKey.Close()

            modApp.app_Renew_Network()

        End If

    End Sub
    ''' <summary>
    ''' Opens the NDIS device "NDS0:" and issues IOCTL_NDIS_REBIND_ADAPTER for the adapter named
    ''' "FEC1", which makes the driver reload its TCP/IP settings from the registry. Any exception
    ''' from the call is swallowed, and the handle is closed afterwards in every case.
    ''' </summary>
    Public Sub app_Renew_Network()

        Dim iRes As Int32 = 0
        Dim ReturnValue As Byte()
        Dim Handle As IntPtr
        Dim strnameCard As String


        strnameCard = "FEC1"
        ReturnValue = Nothing

        Dim buffer2 As String = "NDS0:"

        ' The access mask is given inline instead of through the constants above; the handle
        ' returned here is only used for the single DeviceIoControl call.
        Handle = CreateFile(buffer2, - _
                                &H40000000, _
                                0, _
                                0, _
                                OPEN_EXISTING, 0, _
                                0)

        Try
            ' The input buffer is the adapter name as a null-terminated UTF-16 string, so its size
            ' is (length + 1) * 2 bytes: 10 for "FEC1". No output is expected, so the output size
            ' is 0.
            DeviceIoControl( _
                Handle, _
                IOCTL_NDIS_REBIND_ADAPTER, _
                strnameCard, _
                (strnameCard.Length + 1) * 2, _
                ReturnValue, _
                0, _
                iRes, _
                IntPtr.Zero)
        Catch ex As Exception
        End Try

        modApp.CloseHandle(Handle)

        Return

    End Sub

    ''' <summary>
    ''' Broadcasts the registered message held in guiIdMsg_Ac_Eu_Logic with int_msg as wParam and
    ''' zero lParam. SendMessage does not return until the receiving windows have processed the
    ''' message, so a busy receiver delays the caller.
    ''' </summary>
    Public Sub app_SendEventToApp(ByVal int_msg As Int32)
        SendMessage(New IntPtr(HWND_BROADCAST), CInt(guiIdMsg_Ac_Eu_Logic), New IntPtr(int_msg), IntPtr.Zero)
    End Sub

    ''' <summary>
    ''' Registers strIdMsg as a window message name and returns its id; every process that registers
    ''' the same string gets the same id, which is how both applications agree on message numbers.
    ''' If the call throws, the default 0 is returned, the same value RegisterWindowMessage gives on
    ''' failure.
    ''' </summary>
    Public Function ce_RegisterWindowMessage(ByVal strIdMsg As String) As Int64
        Dim uintIdMsg As UInt32
        Try
            uintIdMsg = CUInt(RegisterWindowMessage(strIdMsg))
        Catch ex As Exception
        End Try
        Return uintIdMsg
    End Function

#End Region


    ''' <summary>
    ''' Deletes the files, not subfolders, of PATH_APPLICATION when mode is 0, then the top-level
    ''' files of PATH_FLASH for every mode. Any mode other than 0 behaves like 1. The application
    ''' folder must exist even when mode is not 0; otherwise Operazione_non_possibile is returned
    ''' and nothing is deleted. Any exception during deletion returns Errore, and files deleted
    ''' before it remain deleted.
    ''' </summary>
    Public Function app_Reset(ByVal mode As Int32) As modApp.RETVAL
        ' mode = 0: delete application folder and root of "sd memory\nandflash\"
        ' mode = 1: delete only root of "sd memory\nandflash\" 
        Dim ris As modApp.RETVAL = modApp.RETVAL.Ok

        Try
            If Not Directory.Exists(modApp.PATH_APPLICATION) Then
                app_Reset = modApp.RETVAL.Operazione_non_possibile
                Exit Function
            End If
            'elimino la dir application e la ricreo
            If mode = 0 Then
                ' Uses the module-level di and aryFi rather than locals, so they still hold the
                ' last listing after the call.
                di = New IO.DirectoryInfo(modApp.PATH_APPLICATION)
                aryFi = di.GetFiles("*.*")

                If aryFi.Length > 0 Then
                    For Each fi As FileInfo In aryFi
                        File.Delete(modApp.PATH_APPLICATION & fi.Name)
                    Next
                End If
            End If

            ' cancello le file di root della zona flash
            di = New IO.DirectoryInfo(modApp.PATH_FLASH)
            ' GetFiles lists only files directly in the folder, so subfolders such as
            ' PATH_APPLICATION under PATH_FLASH are not touched by this step.
            aryFi = di.GetFiles("*.*")

            If aryFi.Length > 0 Then
                For Each fi As FileInfo In aryFi
                    File.Delete(modApp.PATH_FLASH & fi.Name)
                Next
            End If

        Catch ex As Exception
            ' The return value is set in the Catch block only; there is no rollback of partial
            ' deletions.
            ris = RETVAL.Errore
        End Try

        Return ris

    End Function
    ''' <summary>
    ''' Writes nfdest as the UTF-8 bytes of sign followed by the whole content of nfsource,
    ''' optionally deleting the source afterwards. Exceptions propagate to the caller after both
    ''' streams are closed; True is returned only when the copy completed.
    ''' </summary>
    Public Function CreateFileSigned(ByVal nfsource As String, ByVal nfdest As String, ByVal sign As String, Optional ByVal blnDeleteSource As Boolean = False) As Boolean

        ' The source is opened before the Try, so if this open fails there is nothing to close and
        ' the exception goes straight to the caller.
        Dim fs As System.IO.FileStream = System.IO.File.Open(nfsource, IO.FileMode.Open, IO.FileAccess.Read)
        Dim tgt As System.IO.FileStream = Nothing
        Try
            tgt = System.IO.File.Open(nfdest, IO.FileMode.Create, IO.FileAccess.Write)
            ' VB array bounds are upper indexes, so this buffer has fs.Length + 1 bytes; only
            ' fs.Length bytes are ever written.
            Dim buffer() As Byte = New Byte(fs.Length) {}
            ' GetBytes never emits the byte-order mark even though the encoder is built with it
            ' enabled, so the prefix is exactly the encoded signature.
            Dim signBytes As Byte() = New System.Text.UTF8Encoding(True).GetBytes(sign)

            ' Order matters: the signature goes in first so that CreateFileNotSigned can strip it
            ' by skipping a fixed number of leading bytes.
            tgt.Write(signBytes, 0, signBytes.GetLength(0))
            fs.Read(buffer, 0, CInt(fs.Length))
            tgt.Write(buffer, 0, CInt(fs.Length))
        Finally
            fs.Close()
            If tgt IsNot Nothing Then tgt.Close()
        End Try
        ' The source is deleted only after both streams are closed and only if no exception
        ' occurred above.
        If blnDeleteSource Then File.Delete(nfsource)
        CreateFileSigned = True
    End Function
    ''' <summary>
    ''' Reverse of CreateFileSigned: copies nfsource to nfdest without its first sign.Length bytes.
    ''' Only the length of sign is used, counted in characters, so it matches the prefix written by
    ''' CreateFileSigned when every character of sign encodes to one UTF-8 byte. Example: with a
    ''' 3-character sign and a 100-byte source, bytes 3 to 99 are written, 97 bytes in all.
    ''' </summary>
    Public Function CreateFileNotSigned(ByVal nfsource As String, ByVal nfdest As String, ByVal sign As String, Optional ByVal blnDeleteSource As Boolean = False) As Boolean

        Dim fs As System.IO.FileStream = System.IO.File.Open(nfsource, IO.FileMode.Open, IO.FileAccess.Read)
        Dim tgt As System.IO.FileStream = Nothing
        Try
            tgt = System.IO.File.Open(nfdest, IO.FileMode.Create, IO.FileAccess.Write)
            Dim buffer() As Byte = New Byte(fs.Length) {}

            fs.Read(buffer, 0, CInt(fs.Length))
            ' Writing from offset sign.Length drops the prefix; a source shorter than sign gives a
            ' negative count and Write throws, after which the Finally block closes both files.
            tgt.Write(buffer, sign.Length, CInt(fs.Length - sign.Length))
        Finally
            fs.Close()
            If tgt IsNot Nothing Then tgt.Close()
        End Try
        If blnDeleteSource Then File.Delete(nfsource)
        CreateFileNotSigned = True
    End Function

#Region "VARIANO"


    ''' <summary>
    ''' Replaces the value of key strK in section strS of the INI file strF and rewrites the file.
    ''' Matching follows the same rules as app_ReadIni, but every matching line is replaced, not
    ''' just the first. If the key is not found the file is left untouched: no key or section is
    ''' ever added. A missing file is ignored.
    ''' </summary>
    Public Sub app_WriteIni(ByVal strF As String, ByVal strS As String, ByVal strK As String, _
                                        ByVal strV As String)
        Dim l As Integer
        Dim strBuf, strNewf, strKtmp, strTarget As String
        Dim blnSectionOK, blnHasSection As Boolean
        Dim blnFound As Boolean = False
        blnHasSection = False
        blnSectionOK = False
        strNewf = ""
        'controllo se il file esiste
        If Not File.Exists(strF) Then
            Exit Sub
        End If
        ' An empty section name makes the key match in every section of the file.
        If strS = "" Then
            blnHasSection = True
        End If
        'vado in lower case
        strS = "[" & strS.ToLower() & "]"
        ' The caller's spelling of the key is kept so the rewritten line uses it, while the
        ' lowercase copy is used only for matching.
        strKtmp = strK
        strK = strK.ToLower()
        l = Len(strK)
        Dim srf As StreamReader = File.OpenText(strF)
        'leggo il file fino al letto
        Do While srf.Peek() >= 0
            strBuf = srf.ReadLine()
            ' A line followed by a NUL character is skipped entirely, so it is also left out of
            ' the rewritten text.
            If srf.Peek() <> 0 Then
                'due parentesi quadre=inizio sezione
                If InStr(strBuf, "[") > 0 And InStr(strBuf, "]") > 0 Then
                    ' Every line with both brackets ends the current section before the comparison
                    ' below can open the requested one again.
                    blnSectionOK = False
                End If
                'copia per eventuali rewrites
                'vado in lower case
                strTarget = strBuf
                strBuf = strBuf.ToLower()
                'tolgo gli spazi a dx e sx
                strBuf = strBuf.TrimEnd()
                strBuf = strBuf.TrimStart()
                'se trovo la sezione cercata ok
                If strBuf = strS Then blnSectionOK = True
                'blnHasSection e` implicito nel codice
                If blnSectionOK = True Or blnHasSection = True Then
                    ' A replaced line is always rebuilt as "key = value" in the caller's spelling,
                    ' whatever spacing or case the original line had.
                    Dim strLine As String
                    Dim strV2 As String
                    strV2 = ""
                    If strBuf.Length > 0 Then
                        ' As in app_ReadIni, the key is the trimmed lowercase text before the
                        ' first "=" found from index 1 onwards.
                        Dim strbuffer As Integer = strBuf.IndexOf(CChar("="), 1)
                        If strbuffer > -1 Then
                            strV2 = strBuf.Substring(0, strbuffer)
                            strV2 = strV2.Trim
                        End If

                    End If

                    If strV2 = strK Then
                        strLine = strKtmp & " = " & strV
                        blnFound = True
                        strTarget = strLine
                    End If
                End If
                ' Lines are joined with CR LF; the first line is taken as is so that the text does
                ' not start with a separator.
                strNewf = IIf(strNewf = "", strTarget, strNewf & vbCrLf & strTarget)
            End If

        Loop
        'chiudo il file
        srf.Close()
        ' The file is deleted and recreated only when something was replaced; a final CR LF is
        ' added so the file ends with a line break as the readers expect.
        If blnFound Then
            File.Delete(strF)
            Dim swf As StreamWriter = File.CreateText(strF)
            swf.Write(strNewf & vbCrLf)
            swf.Close()
        End If
    End Sub
#End Region

#Region "appV7"

    ''' <summary>
    ''' Finds the first line containing strSearch (case-insensitive) and reads the RESULT attribute
    ''' two lines below it. Returns 1 when the quoted value is "1", 0 for any other quoted value,
    ''' and -1 when the file is missing or no such pair is found.
    ''' </summary>
    Public Function app_SearchXMLResult(ByVal strF As String, ByVal strSearch As String) As Int32

        ' nRow counts lines after the last match; 3 means no match is pending, and the counter
        ' stops there.
        Dim nRow As Int32 = 3
        Dim intRisult As Int32 = -1

        '-1 = no value
        '0 = false value
        '1 = ture value

        If Not File.Exists(strF) Then
            Return intRisult
        End If

        Dim srf As StreamReader = File.OpenText(strF)

        'leggo il file fino al letto
        Do While srf.Peek() >= 0
            Dim strBuf As String = srf.ReadLine()

            ' A new match restarts the count even if an earlier match is still waiting for its
            ' value line.
            If InStr(strBuf, strSearch, CompareMethod.Text) > 0 Then
                nRow = 0
            End If

            ' The counter is 0 on the matching line, 1 on the next and 2 on the line after it, so
            ' only the second line below the match is checked. If that line has no RESULT
            ' attribute the scan continues looking for another match.
            If nRow = 2 Then
                If InStr(strBuf, "<VALUE RESULT=" & Chr(34), CompareMethod.Text) > 0 Then
                    ' Splitting on double quotes puts the attribute text in element 1: `<VALUE
                    ' RESULT="1" />` gives "<VALUE RESULT=", "1" and " />", so the result is 1.
                    Dim arraybuffer() As String = strBuf.Split(CChar(Chr(34)))
                    If arraybuffer.Length > 2 Then
                        If arraybuffer(1) = "1" Then
                            intRisult = 1
                        Else
                            intRisult = 0
                        End If
                        Exit Do
                    End If
                End If
            End If
            ' The increment happens after the checks so the matching line itself counts as 0.
            If nRow < 3 Then nRow += 1
        Loop

        srf.Close()


        app_SearchXMLResult = intRisult
    End Function

    ''' <summary>
    ''' XOR-encodes a file and marks it with the "CRYPT" prefix, writing either to strNewNf or in
    ''' place of strNf. A file that already starts with "CRYPT" is not encoded again; it is only
    ''' copied to strNewNf when that is given. Returns the encoded text without the prefix, or ""
    ''' when nothing was encoded, including files of 5 bytes or fewer.
    ''' </summary>
    Public Function CryptFile(ByVal strNf As String, ByVal intKey As Int32, Optional ByVal strNewNf As String = Nothing) As String

        Dim sw As StreamWriter = Nothing
        Dim fs As FileStream = Nothing
        Dim bin As BinaryReader = Nothing

        Dim aByte As Byte() = Nothing
        Dim strCripted As String = ""

        fs = File.Open(strNf, FileMode.Open, FileAccess.Read)
        bin = New BinaryReader(fs)
        ' The whole file is read into memory in one call, so the size is limited by what fits in
        ' an Int32 and in memory.
        aByte = bin.ReadBytes(CInt(fs.Length))
        bin.Close()
        fs.Close()

        ' Files of 5 bytes or fewer are neither encoded nor copied, and the original stays as it
        ' is.
        If aByte.Length > 5 Then
            If System.Text.Encoding.ASCII.GetString(aByte, 0, 5) <> "CRYPT" Then
                ' When writing in place the original is deleted before the new text is written, so
                ' an exception while encoding would leave neither version.
                If strNewNf <> Nothing Then
                    ' creo un nuovo file *.fs pulito in un'altra locazione
                    sw = File.CreateText(strNewNf)
                Else
                    File.Delete(strNf)
                    sw = File.CreateText(strNf)
                End If

                ' The encoded text is made of one character per source byte, taken from the XOR
                ' result.
                strCripted = CType(XorCrypt(aByte, intKey), String)

                ' The StreamWriter uses its default UTF-8 encoding and WriteLine adds a line
                ' break, so the file holds "CRYPT", the encoded characters and a trailing newline.
                sw.WriteLine("CRYPT" & strCripted)
                sw.Close()
            Else
                'se già criptato, lo sovrascrivo
                'può capitare se il file è aperto in modifica dalla memup
                If strNewNf <> Nothing Then
                    ' An already encoded file is copied unchanged, overwriting strNewNf if it
                    ' exists.
                    System.IO.File.Copy(strNf, strNewNf, True)
                End If
                'non devo procedere a cripatre un file cryptato
            End If
        End If
        Return strCripted

    End Function

    ''' <summary>
    ''' XORs each byte with intKey and builds a string with one character per result. A trailing CR
    ''' LF is removed first, so the encoded text does not end with an encoded line break. Example:
    ''' byte 65 XOR 32 gives 97, which becomes "a". At least two bytes are needed because the last
    ''' two are read unconditionally.
    ''' </summary>
    Private Function XorCrypt(ByVal aByte() As Byte, ByVal intKey As Int32) As String
        Dim lenArray As Int32 = aByte.Length
        Dim aDec() As Object
        Dim i As Integer
        Dim strCripted As String = ""

        'se il file è in dos elimino il crlf=13, 10 o 10, 13
        If aByte(lenArray - 2) = 13 And aByte(lenArray - 1) = 10 Then
            lenArray = lenArray - 2
        End If

        ' ReDim takes an upper bound, so the array has one spare slot that is never filled or
        ' read.
        ReDim aDec(lenArray)

        For i = 0 To lenArray - 1
            ' crypt file
            aDec(i) = aByte(i) Xor intKey
        Next

        'ottengo la stringa da scrivere nel file *.fs
        For i = 0 To lenArray - 1
            ' The results are stored as Object and converted back to Char one at a time; strings
            ' are concatenated once per byte, so cost grows with the square of the file length.
            strCripted &= Convert.ToChar(aDec(i))
        Next
        Return strCripted
    End Function

    Public Sub app_GetInfoUnit(ByRef sn As String, ByRef hw As String, ByRef os As String, ByRef app As String, Optional ByVal blnNoHW As Boolean = False)
        Dim aline() As String
        Dim nline As Int32

        Const InfoUnitFile As String = "\Server\unitinfo.txt"

        If File.Exists(InfoUnitFile) Then
            aline = Nothing
            ' The array is reset first so that the reader fills a new array and no lines are left
            ' from an earlier call.
            nline = app_ReadTextFileInLines(InfoUnitFile, aline)

            ' nline > 3 guarantees that indexes 0 to 3 exist; lines after the fourth are ignored.
            If nline > 3 Then
                sn = CStr(aline(0))
                os = CStr(aline(1))
                hw = CStr(aline(2))
                app = CStr(aline(3))
            Else
                sn = "NO_SN"
                os = "NO_OS"
                hw = "NO_HW"
                app = "NO_APP"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads every line of strF into astr and returns the number of lines. Returns -1 when the file
    ''' is missing. For an empty file it returns 0 and leaves astr as the caller passed it.
    ''' </summary>
    Public Function app_ReadTextFileInLines(ByVal strF As String, ByRef astr() As String) As Int32
        ' applied to files with several rows of text
        Dim nRow As Int32 = -1

        If Not File.Exists(strF) Then
            Return nRow
        End If

        Dim srf As StreamReader = File.OpenText(strF)
        Dim idx As Int32 = 0

        'leggo il file 
        Do While srf.Peek() >= 0
            Dim temp As String
            temp = srf.ReadLine()
            ' ReDim Preserve grows the array by one element per line, so the array always has
            ' exactly idx + 1 elements after each assignment.
            ReDim Preserve astr(idx)
            astr(idx) = temp
            idx += 1
        Loop

        srf.Close()

        ' The count is idx and not the upper bound of astr, so a three-line file returns 3.
        app_ReadTextFileInLines = idx

    End Function

    ''' <summary>
    ''' Replaces \Server\TaskIXTEVIODetails.txt with six lines taken from elements 3 to 8 of
    ''' arraysplit. The caller must pass at least nine elements; with fewer, the indexing throws
    ''' after the file has been created.
    ''' </summary>
    Public Sub app_WriteTaskIXTEVIODetails(ByVal arraysplit() As String)

        ' An existing file is deleted; the folder check runs only when the file is absent, since
        ' an existing file proves the folder exists.
        If File.Exists("\Server\TaskIXTEVIODetails.txt") Then
            File.Delete("\Server\TaskIXTEVIODetails.txt")
        Else
            ' Verifica che esista la Directory altrimenti crealo
            If Not Directory.Exists("\Server\") Then
                Directory.CreateDirectory("\Server\")
            End If
        End If

        ' Crea un nuovo file Txt, riavvolgi il puntatore all'inizio e infine posizionati alla fine
        Dim swf As StreamWriter = File.CreateText("\Server\TaskIXTEVIODetails.txt")

        ' Elements 0 to 2 are not written; each of the six elements becomes one line in order.
        swf.WriteLine(arraysplit(3))
        swf.WriteLine(arraysplit(4))
        swf.WriteLine(arraysplit(5))
        swf.WriteLine(arraysplit(6))
        swf.WriteLine(arraysplit(7))
        swf.WriteLine(arraysplit(8))

        swf.Close()

    End Sub

#End Region

#Region "FUNCTIONS"

#Region "ENUMS"

    ''' <summary>
    ''' Return codes shared by routines in this module, such as app_Reset; Ok is 0 and each
    ''' following member takes the next integer, so Errore is 1 and Dir_non_adatta is 6.
    ''' </summary>
    Public Enum RETVAL As Int32
        Ok = 0
        Errore
        Operazione_terminata
        Operazione_non_possibile
        Dir_inesistente
        Non_esiste_Dir_Recovery
        Dir_non_adatta
    End Enum
#End Region

#Region "FUNC HELP"
    '*****************************************************************
    ' name: app_IsNumericString
    ' it controls that str string is numeric
    ' I/O: ref. str : string to controls
    '      True: if "str" is numeric any exception
    '*****************************************************************

    Public Function SetDateTime(ByVal strdd As String, ByVal strmo As String, ByVal stryy As String, _
                                ByVal strhh As String, ByVal strmm As String) As Boolean

        ' Checks the parts in order: day 1-31, month 1-12, year 2000-2049, minute 0-59, hour 0-23;
        ' seconds are always 0. The first failing part stops the chain and the result is False.
        ' The combined date is then built, so a day that passes its range but not its month, such
        ' as 31 for month 2, fails when the DateTime is built. Example: "5", "3", "2024", "14",
        ' "30" sets 5 March 2024 14:30:00.
        Dim intdd, intmo, intyy, inthh, intmm, intss As Int32
        Dim intcurr As Int32
        Dim str As String

        ' The function result doubles as the running validity flag, so each later step runs only
        ' while all earlier parts were valid.
        SetDateTime = False
        'start valure to convert from string to number
        intss = 0

        Try


            ' Only trailing spaces are removed; a leading space makes app_IsNumericString reject
            ' the value.
            str = strdd.TrimEnd(CChar(" "))
            If app_IsNumericString(str) Then
                intcurr = CInt(str)
                ' The range checks use the non-short-circuit And, which is harmless here because
                ' both sides are plain comparisons.
                SetDateTime = CBool(IIf(intcurr > 0 And intcurr < 32, True, False))
                If SetDateTime Then intdd = intcurr
            End If
            '                                           months
            If SetDateTime Then
                str = strmo.TrimEnd(CChar(" "))
                SetDateTime = False
                If app_IsNumericString(str) Then
                    intcurr = CInt(str)
                    SetDateTime = CBool(IIf(intcurr > 0 And intcurr < 13, True, False))
                    If SetDateTime Then intmo = intcurr
                End If
            End If
            '                                           years
            If SetDateTime Then
                str = stryy.TrimEnd(CChar(" "))
                SetDateTime = False
                If app_IsNumericString(str) Then
                    intcurr = CInt(str)
                    ' Years must be given with four digits; a two-digit year like "24" fails this
                    ' range.
                    SetDateTime = CBool(IIf(intcurr > 1999 And intcurr < 2050, True, False))
                    If SetDateTime Then intyy = intcurr
                End If

            End If
            '                                           minutes
            If SetDateTime Then
                ' Minutes are checked before hours, although hours come first in the parameter
                ' list.
                str = strmm.TrimEnd(CChar(" "))
                SetDateTime = False
                If app_IsNumericString(str) Then
                    intcurr = CInt(str)
                    SetDateTime = CBool(IIf(intcurr >= 0 And intcurr < 60, True, False))
                    If SetDateTime Then intmm = intcurr
                End If
            End If
            '                                           hours
            If SetDateTime Then
                ' Hours use 24-hour time, so 0 to 23 are accepted.
                str = strhh.TrimEnd(CChar(" "))
                SetDateTime = False
                If app_IsNumericString(str) Then
                    intcurr = CInt(str)
                    SetDateTime = CBool(IIf(intcurr >= 0 And intcurr < 24, True, False))
                    If SetDateTime Then inthh = intcurr
                End If
            End If
        Catch
            SetDateTime = False
        End Try
        '                                           check Date of Day and Fix
        If SetDateTime Then
            ' check validity
            Dim d As DateTime
            Try
                ' The DateTime has no time zone, so DateTimeOffset treats it as local time and the
                ' Unix seconds passed to settimeofday are that local time in UTC. settimeofday
                ' returns 0 on success, which is the only case that gives True; an invalid date
                ' throws in the constructor and gives False.
                d = New DateTime(intyy, intmo, intdd, inthh, intmm, intss)
                ' The device clock is set through the C library: the framework's Today and
                ' TimeOfDay setters are not supported on this platform.
                SetDateTime = settimeofday({New DateTimeOffset(d).ToUnixTimeSeconds(), 0}, IntPtr.Zero) = 0
            Catch
                SetDateTime = False
            End Try

        End If
    End Function

    ''' <summary>
    ''' Returns True when str is non-empty and every character is a digit or punctuation. Commas are
    ''' turned into dots first, and because str is ByRef this change is made to the caller's
    ''' variable as well. "12" and "1,5" pass, and the latter comes back as "1.5". "", "." and ","
    ''' fail, as does anything containing a letter, a space or "+".
    ''' </summary>
    Public Function app_IsNumericString(ByRef str As String) As Boolean
        app_IsNumericString = True
        ' An empty string is rejected at once, so the loop below never runs on zero characters.
        If str.Length = 0 Then
            app_IsNumericString = False
        Else

            Dim intI As Int32
            ' The replacement happens before the single-dot check, so a lone comma is rejected
            ' too.
            str = str.Replace(CChar(","), CChar("."))
            ' Only a lone dot is rejected here; strings made only of punctuation, such as ".." or
            ' "-", still pass the loop below.
            If str = "." Then
                app_IsNumericString = False
            Else
                For intI = 0 To str.Length - 1
                    ' Char.IsPunctuation accepts the decimal dot and also dashes, so a minus sign
                    ' passes, while "+" is a math symbol and fails.
                    If Char.IsNumber(str, intI) = False AndAlso Char.IsPunctuation(str, intI) = False Then
                        app_IsNumericString = False
                        Exit For
                    End If
                Next intI
            End If
        End If
    End Function

#End Region

#End Region


End Module
