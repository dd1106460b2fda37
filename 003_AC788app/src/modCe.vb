' --------------------------------------------------------------------------------
' Standard routines references to Windows CE WINAPI
' Also some Custom routines useful for our AP
' --------------------------------------------------------------------------------
Imports System.Runtime.InteropServices

''' <summary>
''' Wraps Windows CE native calls from coredll.dll in small helpers for OS and file versions,
''' sending strings to another window by WM_COPYDATA, full-screen layout, synthetic key presses,
''' bitmap loading and setting the system clock from the RTC. ce_AppAttributi fills the shared App
''' fields, and ce_GetBitmap and ce_AssemblyLastWriteTime build names and paths from App.strName and
''' App.strPath, so it is to run before them. ce_FullScreenInit records the work area and the input
''' panel, SIP button and task bar windows in module fields, and ce_FullScreen later reads those
''' fields to enter and leave full screen. The two clock routines read the RTC through io_IoUtility,
''' set the system date and time, and log each step in gstrDbgLog. Many helpers catch exceptions and
''' report failure through a return code, Nothing or a sentinel value.
''' </summary>
Module modCe

    ' --- Funzioni diverse ------------------------------------------------------

    Private Structure COPYDATASTRUCT
        ''' <summary>
        ''' Mirrors the native COPYDATASTRUCT used with WM_COPYDATA: dwData is a caller-chosen tag
        ''' (both senders below use 1), cbData is the byte length of the block and lpData points to
        ''' it.
        ''' </summary>
        Public dwData As IntPtr
        Public cbData As Integer
        Public lpData As IntPtr
    End Structure

    ''' <summary>
    ''' Sequential Unicode layout so GetVersionEx sees the native structure; szCSDVersion is
    ''' marshalled as an inline 128-character buffer, and dwOSVersionInfoSize must hold the
    ''' marshalled size before the call.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
        Public Structure OSVERSIONINFO
        Public dwOSVersionInfoSize As Integer
        Public dwMajorVersion As Integer
        Public dwMinorVersion As Integer
        Public dwBuildNumber As Integer
        Public dwPlatformId As Integer
        <VBFixedString(128), _
        MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> _
        Public szCSDVersion As String
        Public wServicePackMajor As Short
        Public wServicePackMinor As Short
        Public wSuiteMask As Short
        Public wProductType As Byte
        Public wReserved As Byte
    End Structure

    ''' <summary>
    ''' Returns a message number tied to the given string; ce_RegisterWindowMessage wraps it.
    ''' </summary>
    Private Declare Function RegisterWindowMessage Lib "coredll.dll" (ByVal lpString As String) As UInteger
    ''' <summary>
    ''' Used by the WM_COPYDATA senders to allocate the native buffer for the string and to release
    ''' it after SendMessage returns.
    ''' </summary>
    Private Declare Function LocalAlloc Lib "coredll.dll" (ByVal uFlags As Integer, ByVal uBytes As Integer) As IntPtr
    Private Declare Function LocalFree Lib "coredll.dll" (ByVal hMem As IntPtr) As IntPtr

    ''' <summary>
    ''' A Nothing class name matches windows of any class, so only the title decides which window is
    ''' found; a zero handle means none was found.
    ''' </summary>
    Private Declare Function FindWindow Lib "coredll.dll" (<MarshalAs(UnmanagedType.LPStr)> ByVal className As String, ByVal windowName As String) As IntPtr
    Private Declare Function SetForegroundWindow Lib "coredll.dll" (ByVal hWnd As IntPtr) As Boolean
    ''' <summary>
    ''' COPYDATASTRUCT is passed ByRef so its address becomes lParam, as WM_COPYDATA expects;
    ''' SendMessage waits until the target window has handled the message.
    ''' </summary>
    Private Declare Function SendMessage Lib "coredll.dll" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByRef lParam As COPYDATASTRUCT) As Boolean
    Private Declare Function PostMessage Lib "coredll.dll" (ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByRef lParam As COPYDATASTRUCT) As Boolean

    Private Const WM_COPYDATA As Integer = &H4A
    Private Const NF_GRDN As String = "frmMain"

    ''' <summary>
    ''' Standard values: broadcasting WM_FONTCHANGE to HWND_BROADCAST is how top-level windows learn
    ''' that AddFontResource or RemoveFontResource changed the font set.
    ''' </summary>
    Public Const HWND_BROADCAST As Long = &HFFFF&
    Public Const WM_FONTCHANGE As Long = &H1D

    ' --- Font -------------------------------------------------------------------

    Public Declare Function AddFontResource Lib "coredll.dll" (ByVal lpName As String) As Integer
    Public Declare Function RemoveFontResource Lib "coredll.dll" (ByVal lpName As String) As Integer

    '--- Windows CE Winapi for FullScreen ----
    Private Declare Function FindWindowW Lib "coredll.dll" (ByVal lpClassName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpWindowName As String) As IntPtr
    Private Declare Function MoveWindow Lib "coredll.dll" (ByVal hWnd As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal bRepaint As Integer) As Integer
    Private Declare Function SetRect Lib "coredll.dll" (ByRef lprc As RECT, ByVal xLeft As Integer, ByVal yTop As Integer, ByVal xRight As Integer, ByVal yBottom As Integer) As Integer

    Public Declare Function GetWindowRect Lib "coredll.dll" (ByVal hWnd As IntPtr, ByRef lpRect As RECT) As Integer
    ''' <summary>
    ''' Takes a RECT by reference so the same entry point reads the work area (SPI_GETWORKAREA fills
    ''' the rect) and writes it (SPI_SETWORKAREA takes it); a return of 1 is treated as success.
    ''' </summary>
    Private Declare Function SystemParametersInfo Lib "coredll.dll" (ByVal uiAction As Integer, ByVal uiParam As Integer, ByRef pvParam As RECT, ByVal fWinIni As Integer) As Integer

    Private Const SPI_SETWORKAREA As Int32 = &H2F   '47
    Private Const SPI_GETWORKAREA As Int32 = &H30   '48
    Private Const SPIF_UPDATEINIFILE As Int32 = &H1

    Public Structure RECT
        Public left As Integer
        Public top As Integer
        Public right As Integer
        Public bottom As Integer
    End Structure

    ''' <summary>
    ''' Handles and rectangles shared by ce_FullScreenInit, which fills them, and ce_FullScreen,
    ''' which reads them; a handle left at zero makes ce_FullScreen skip that window.
    ''' </summary>
    Dim hWndInputPanel As IntPtr
    Dim hWndSipButton As IntPtr
    Dim hWndTaskBar As IntPtr
    Dim rtDesktop As RECT
    Dim rtNewDesktop As RECT
    Dim rtInputPanel As RECT
    Dim rtSipButton As RECT
    Dim rtTaskBar As RECT

    ' --- Powermanagemant --------------------------------------------------------

    Public Declare Function SetSystemPowerState Lib "coredll.dll" (<MarshalAs(UnmanagedType.LPStr)> ByVal StrState As String, ByVal StateFlag As EXITFLAG, ByVal Opt As EXITFLAG_OPTION) As Integer

    ''' <summary>
    ''' Power state flags passed as StateFlag to SetSystemPowerState; EXITFLAG_OPTION supplies the
    ''' Opt argument.
    ''' </summary>
    Public Enum EXITFLAG As Integer
        POWER_STATE_ON = &H10000
        POWER_STATE_OFF = &H20000
        POWER_STATE_CRITICAL = &H40000
        POWER_STATE_BOOT = &H80000
        POWER_STATE_IDLE = &H100000
        POWER_STATE_SUSPEND = &H200000
        POWER_STATE_RESET = &H400000
    End Enum

    Public Enum EXITFLAG_OPTION As Integer
        POWER_NAME = &H1
        POWER_FORCE = &H1000
        POWER_DUMPDW = &H2000
    End Enum

    ' --- Cursor -----------------------------------------------------------------

    Public Declare Function SetCursorPos Lib "coredll.dll" (ByVal x As Integer, ByVal y As Integer) As Boolean

    ' --- Tastiera ---------------------------------------------------------------

    Public Declare Sub keybd_event Lib "coredll.dll" (ByVal bVk As Byte, ByVal bScan As Byte, ByVal dwFlags As Integer, ByVal dwExtraInfo As Integer)

    ''' <summary>
    ''' dwFlags values for keybd_event: 0 presses a key and 2 releases it, so each press in
    ''' ce_SendKey is followed by a matching release.
    ''' </summary>
    Public Const KEYEVENTF_KEYDOWN As Integer = 0
    Public Const KEYEVENTF_KEYUP As Integer = 2

    ' --- Versioni Prodotto/Sistema ----------------------------

    Private Declare Function GetFileVersionInfoSize Lib "coredll.dll" (ByVal lpFileName As String, ByRef Handle As Integer) As Integer
    Private Declare Function GetFileVersionInfo Lib "coredll.dll" (ByVal lpFileName As String, ByVal Handle As Integer, ByVal Size As Integer, ByVal wParam As IntPtr) As Boolean
    Private Declare Function VerQueryValue Lib "coredll.dll" (ByVal buffer As IntPtr, ByVal subblock As String, ByRef blockbuffer As IntPtr, ByRef len As UInteger) As Boolean
    Private Declare Function GetVersionEx Lib "coredll.dll" (ByRef osvi As OSVERSIONINFO) As Boolean

    ''' <summary>
    ''' Returns Nothing when GetVersionEx fails; otherwise a Version built as major.minor.build with
    ''' the platform id in the revision slot, e.g. major 5, minor 0, build 1400, platform 3 gives
    ''' 5.0.1400.3.
    ''' </summary>
    Public Function ce_GetOSVersion() As Version
        Dim blnrc As Boolean
        Dim vrs As Version
        Dim osvinfo As New OSVERSIONINFO
        Dim shtMajor, shtMinor As Short
        Dim shtPlatform, shtBuild As Short

        vrs = Nothing
        ' GetVersionEx checks this size field, so it must be set to the marshalled structure size
        ' before the call.
        osvinfo.dwOSVersionInfoSize = Marshal.SizeOf(osvinfo)
        blnrc = GetVersionEx(osvinfo)
        If blnrc = True Then
            shtMinor = osvinfo.dwMinorVersion
            shtMajor = osvinfo.dwMajorVersion
            shtPlatform = osvinfo.dwPlatformId
            shtBuild = osvinfo.dwBuildNumber
            vrs = New Version(shtMajor, shtMinor, shtBuild, shtPlatform)
        End If
        Return vrs

    End Function

    Public Function ce_GetFileVersion(ByVal strFilename As String) As Version
        Dim blnrc As Boolean
        Dim hBuf As IntPtr
        Dim shtMajor As Short
        Dim shtMinor As Short
        Dim shtBuild As Short
        Dim shtRevision As Short
        Dim handle, siz As Integer
        Dim len As UInteger
        Dim vrs As Version
        Dim s As String

        vrs = Nothing

        s = strFilename
        ' The first call reports how many bytes the version resource needs; that count sizes the
        ' unmanaged buffer that GetFileVersionInfo fills.
        siz = GetFileVersionInfoSize(s, handle)
        hBuf = System.Runtime.InteropServices.Marshal.AllocHGlobal(siz)
        blnrc = GetFileVersionInfo(s, handle, siz, hBuf)

        If blnrc = True Then
            len = Nothing
            ' \ , \\ , \VarFileInfo\Translation ( \VarFileInfo\0080000f , ...
            Dim lpsz As IntPtr = IntPtr.Zero
            ' Querying the root block "\\" returns a pointer into hBuf at the fixed file info, so
            ' lpsz is valid only until hBuf is freed below.
            blnrc = VerQueryValue(hBuf, "\\", lpsz, len)
            If (blnrc) Then
                ' The fixed info holds the file version as two 32-bit words at offsets 8 and 12;
                ' read as little-endian 16-bit halves, offset 8 is minor, 10 major, 12 revision
                ' and 14 build, which the Version constructor takes in major, minor, build,
                ' revision order.
                shtMinor = Runtime.InteropServices.Marshal.ReadInt16(lpsz, 8)
                shtMajor = Runtime.InteropServices.Marshal.ReadInt16(lpsz, 10)
                shtRevision = Runtime.InteropServices.Marshal.ReadInt16(lpsz, 12)
                shtBuild = Runtime.InteropServices.Marshal.ReadInt16(lpsz, 14)
            End If
            vrs = New Version(shtMajor, shtMinor, shtBuild, shtRevision)
        End If

        ' Freed on both paths, after every read through lpsz is done.
        System.Runtime.InteropServices.Marshal.FreeHGlobal(hBuf)

        Return vrs

    End Function

    ''' <summary>
    ''' Sends strdati to the window with the fixed title via WM_COPYDATA and does nothing when no
    ''' such window exists; a string ending in START also leaves a marker file first.
    ''' </summary>
    Public Sub ce_SendEventData(ByVal strdati As String)

        Dim hWnd As IntPtr
        Dim dati As COPYDATASTRUCT

        hWnd = FindWindow(Nothing, "SubClass Server AC788")

        If (hWnd <> 0) Then

            ' Emulazione Eventi acquisizione ingressi da Hardware

            If (strdati.EndsWith("START")) Then
                Dim strNf As String
                Dim str As String
                Dim sw As System.IO.StreamWriter
                ' Builds the marker file name: semicolons become dots, slashes become underscores
                ' and every START becomes STOP, so "A;1/START" is written as
                ' \NANDFlash\ac\A.1_STOP holding the original text.
                str = strdati.Replace(";", ".")
                str = str.Replace("/", "_")
                str = str.Replace("START", "STOP")
                strNf = "\NANDFlash\ac\" + str
                ' An existing file of that name is deleted first so CreateText starts from an
                ' empty file.
                If (System.IO.File.Exists(strNf)) Then System.IO.File.Delete(strNf)
                sw = System.IO.File.CreateText(strNf)
                sw.Write(strdati)
                sw.Close()
            End If

            ' Fine emulazione


            dati = New COPYDATASTRUCT
            dati.dwData = 1
            ' Size in bytes of the UTF-16 text plus room for one terminating character, e.g. a
            ' 5-character string gives (5+1)*2 = 12 bytes; Marshal.Copy writes only the 5
            ' characters, leaving the last two bytes as LocalAlloc gave them.
            dati.cbData = (strdati.Length + 1) * 2
            dati.lpData = LocalAlloc(&H40, dati.cbData)
            Runtime.InteropServices.Marshal.Copy(strdati.ToCharArray, 0, dati.lpData, strdati.Length)
            ' SendMessage returns only after the receiver has handled WM_COPYDATA, so the buffer
            ' can be freed right after; the result is ignored.
            SendMessage(hWnd, WM_COPYDATA, IntPtr.Zero, dati)
            LocalFree(dati.lpData)
        End If

    End Sub

    ''' <summary>
    ''' Same WM_COPYDATA send as ce_SendEventData, but without the marker file for START strings.
    ''' </summary>
    Public Sub ce_SendEventDataIXTEVIO(ByVal strdati As String)

        Dim hWnd As IntPtr
        Dim dati As COPYDATASTRUCT

        hWnd = FindWindow(Nothing, "SubClass Server AC788")

        If (hWnd <> 0) Then


            dati = New COPYDATASTRUCT
            dati.dwData = 1
            dati.cbData = (strdati.Length + 1) * 2
            dati.lpData = LocalAlloc(&H40, dati.cbData)
            Runtime.InteropServices.Marshal.Copy(strdati.ToCharArray, 0, dati.lpData, strdati.Length)
            SendMessage(hWnd, WM_COPYDATA, IntPtr.Zero, dati)
            LocalFree(dati.lpData)
        End If

    End Sub


    ''' <summary>
    ''' Fills the shared App fields with OS, runtime and application data; name, version and path
    ''' come from the executing assembly, while title, GUID and the other attribute strings come
    ''' from assy. Any exception shows a message box and keeps the fields set so far.
    ''' </summary>
    Public Sub ce_AppAttributi(ByVal assy As Reflection.Assembly, ByVal frm As Form)
        Dim att As System.Attribute
        Dim strNome As String
        Dim resx As Integer

        Try

            ' --- Inizializzo dati ------------------------------------------------------

            ' OS
            App.OsVersionMax = System.Environment.OSVersion.Version.Major
            App.OsVersionMin = System.Environment.OSVersion.Version.Minor
            App.OsVersionRev = System.Environment.OSVersion.Version.Revision
            App.OsVersionBld = System.Environment.OSVersion.Version.Build
            App.strOsVersion = App.OsVersionMax & "." & App.OsVersionMin & "." & _
                App.OsVersionBld & "." & App.OsVersionRev

            ' FW
            App.FwVersionMax = System.Environment.Version.Major
            App.FwVersionMin = System.Environment.Version.Minor
            App.FwVersionRev = System.Environment.Version.Revision
            App.FwVersionBld = System.Environment.Version.Build
            App.strFwVersion = App.FwVersionMax & "." & App.FwVersionMin & "." & _
                App.FwVersionBld & "." & App.FwVersionRev

            ' Tipo Platform
            App.strPlatform = "<unkwn>"
            ' Maps the platform id and OS version to a short name; combinations without a case
            ' keep "<unkwn>", e.g. NT with major 6 and minor 1.
            App.Platform = System.Environment.OSVersion.Platform
            Select Case App.Platform
                Case 0 ' --- Win 3.1(Win32s)
                    App.strPlatform = "Win 3.1"

                Case PlatformID.Win32Windows ' 1
                    Select Case System.Environment.OSVersion.Version.Minor
                        Case 0  ' Windows 95
                            App.strPlatform = "Win 95"

                        Case 10 ' Windows 98
                            App.strPlatform = "Win 98"

                        Case 90 ' Windows ME
                            App.strPlatform = "Win ME"

                    End Select

                Case PlatformID.Win32NT  ' 2
                    Select Case System.Environment.OSVersion.Version.Major
                        Case 3 ' Windows NT 3.51
                            App.strPlatform = "NT 3.51"

                        Case 4 ' Windows NT 4.0
                            App.strPlatform = "NT 4.0"

                        Case 5 ' Windows 2000/XP
                            Select Case System.Environment.OSVersion.Version.Minor
                                Case 0 ' Windows 2000
                                    App.strPlatform = "Win 2000"

                                Case 1 ' Windows XP
                                    App.strPlatform = "Win XP"

                                Case 2 ' Windows 2003
                                    App.strPlatform = "Win 2003"

                            End Select

                        Case 6
                            Select Case System.Environment.OSVersion.Version.Minor
                                Case 0 ' Windows Vista
                                    App.strPlatform = "Win Vista"

                            End Select

                    End Select

                Case PlatformID.WinCE ' 3
                    App.strPlatform = "Win CE"

            End Select

            ' Risoluzione Video
            resx = 96
            ' resx is fixed at 96 just above, so App.intResX and App.intResY are set to 320 by 240
            ' and the 192 case is taken only if that value is changed.
            Select Case resx
                Case 96 ' 320x240 (Smartphone)
                    App.intResX = 320
                    App.intResY = 240

                Case 192 ' 640x480 (PPC)
                    App.intResX = 640
                    App.intResY = 480

            End Select


            ' --- Recupero tutte le dichiarazione dai metadati --------------------------

            App.strName = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name.ToString()
            App.intVersionMax = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.Major
            App.intVersionMin = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.Minor
            App.intVersionBld = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.Build
            App.intVersionRev = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.Revision
            App.strVersion = App.intVersionMax & "." & App.intVersionMin & _
                             "." & App.intVersionBld & "." & App.intVersionRev

            ' CodeBase is a URI, so Uri.LocalPath turns it into a file path; strPath keeps its
            ' directory with a trailing backslash, which ce_AssemblyLastWriteTime relies on when
            ' it appends the file name.
            strNome = New Uri(System.Reflection.Assembly.GetExecutingAssembly.GetName.CodeBase).LocalPath
            App.strPath = System.IO.Path.GetDirectoryName(strNome) & "\"


            ' Only the seven listed attribute types are copied; an attribute missing from assy
            ' leaves its App field untouched.
            For Each att In System.Attribute.GetCustomAttributes(assy)

                If TypeOf att Is System.Reflection.AssemblyTitleAttribute Then
                    Dim ver As System.Reflection.AssemblyTitleAttribute
                    ver = att
                    App.strTitle = ver.Title.ToString()

                ElseIf TypeOf att Is System.Runtime.InteropServices.GuidAttribute Then
                    Dim gid As System.Runtime.InteropServices.GuidAttribute
                    gid = att
                    App.strGuid = gid.Value.ToString()

                ElseIf TypeOf att Is System.Reflection.AssemblyDescriptionAttribute Then
                    Dim desc As System.Reflection.AssemblyDescriptionAttribute
                    desc = att
                    App.strDesc = desc.Description.ToString()

                ElseIf TypeOf att Is System.Reflection.AssemblyProductAttribute Then
                    Dim prd As System.Reflection.AssemblyProductAttribute
                    prd = att
                    App.strProduct = prd.Product.ToString()

                ElseIf TypeOf att Is System.Reflection.AssemblyCopyrightAttribute Then
                    Dim cpy As System.Reflection.AssemblyCopyrightAttribute
                    cpy = att
                    App.strCopyright = cpy.Copyright.ToString()

                ElseIf TypeOf att Is System.Reflection.AssemblyTrademarkAttribute Then
                    Dim trd As System.Reflection.AssemblyTrademarkAttribute
                    trd = att
                    App.strTrademark = trd.Trademark.ToString()

                ElseIf TypeOf att Is System.Reflection.AssemblyCompanyAttribute Then
                    Dim cmp As System.Reflection.AssemblyCompanyAttribute
                    cmp = att
                    App.strCompany = cmp.Company.ToString()

                End If
            Next

        Catch ex As Exception
            MessageBox.Show("Errore in ce_Attributi")
        End Try

    End Sub

    ''' <summary>
    ''' Must run before ce_FullScreen, which relies on the rectangles and handles recorded here.
    ''' Returns 0, or 1 if an exception occurs.
    ''' </summary>
    Public Function ce_FullScreenInit(ByVal resx As Integer, ByVal resy As Integer) As Integer
        Dim rc As Integer = 0

        Try

            ' rtNewDesktop is built only when the current work area was read; otherwise it keeps
            ' its earlier value, zero on first use, and full screen sets that as the work area.
            If SystemParametersInfo(SPI_GETWORKAREA, Nothing, rtDesktop, Nothing) = 1 Then  ' Obtain windows desktop measurements e.g. 0,0,240,320
                SetRect(rtNewDesktop, 0, 0, resx, resy)   ' Generate new desktop measurement
            End If

            hWndInputPanel = FindWindowW("SipWndClass", Nothing)  ' Obtain handle of SIP Panel
            ' The handle converts to Boolean as true when non-zero, so a rect is read only for
            ' windows that were found.
            If hWndInputPanel.ToInt64 Then GetWindowRect(hWndInputPanel, rtInputPanel)  ' Fill rtInputPanel with measurements

            hWndSipButton = FindWindowW("MS_SIPBUTTON", Nothing)  ' Obtain handle of SIP Button
            If hWndSipButton.ToInt64 Then GetWindowRect(hWndSipButton, rtSipButton)  ' Fill rtSipButton with measurements

            hWndTaskBar = FindWindowW("HHTaskBar", Nothing)       ' Obtain handle of Task Bar
            If hWndTaskBar.ToInt64 Then GetWindowRect(hWndTaskBar, rtTaskBar)         ' Fill rtTaskBar with measurements

        Catch ex As Exception
            rc = 1
        End Try

        Return rc

    End Function

    ''' <summary>
    ''' True enters full screen and False restores the layout recorded by ce_FullScreenInit; returns
    ''' 0, or 1 if an exception occurs. The Nothing passed as bRepaint is 0, so MoveWindow is asked
    ''' not to repaint.
    ''' </summary>
    Public Function ce_FullScreen(ByVal mode As Boolean) As Integer
        Dim rc As Integer = 0

        Try

            If mode = True Then ' Full Screen

                SystemParametersInfo(SPI_SETWORKAREA, Nothing, rtNewDesktop, SPIF_UPDATEINIFILE)  ' Set desktop to new measurement
                ' The task bar keeps its size but goes to x 5000, off the visible screen, at the
                ' new desktop bottom.
                If (hWndTaskBar.ToInt64) Then MoveWindow(hWndTaskBar, 5000, rtNewDesktop.bottom, rtTaskBar.right - rtTaskBar.left, rtTaskBar.bottom - rtTaskBar.top, Nothing)    ' Move task bar off screen - leaving as is repaints SIP desktop
                ' Places the input panel flush with the new bottom at y = bottom minus panel
                ' height, e.g. resy 320 and a panel 80 high give y 240; the SIP button goes at x 0
                ' just below, at y = bottom.
                If (hWndInputPanel.ToInt64) Then MoveWindow(hWndInputPanel, 0, rtNewDesktop.bottom - (rtInputPanel.bottom - rtInputPanel.top), rtInputPanel.right - rtInputPanel.left, rtInputPanel.bottom - rtInputPanel.top, Nothing)  ' Move Input Panel to desktop/taskbar height
                If (hWndSipButton.ToInt64) Then MoveWindow(hWndSipButton, 0, rtNewDesktop.bottom, rtSipButton.right - rtSipButton.left, rtSipButton.bottom - rtSipButton.top, Nothing) ' Move SIP Button to new desktop bottom height

            Else

                ' Restores the saved work area, then puts the task bar and SIP button back at
                ' their recorded rects.
                SystemParametersInfo(SPI_SETWORKAREA, Nothing, rtDesktop, SPIF_UPDATEINIFILE)  ' Set desktop back to normal
                If (hWndTaskBar.ToInt64) Then MoveWindow(hWndTaskBar, rtTaskBar.left, rtTaskBar.top, rtTaskBar.right - rtTaskBar.left, rtTaskBar.bottom - rtTaskBar.top, Nothing)
                ' The input panel is not returned to its recorded top but stacked above the task
                ' bar: desktop bottom minus panel height minus task bar height, e.g. 294 - 80 - 26
                ' = 188.
                If (hWndInputPanel.ToInt64) Then MoveWindow(hWndInputPanel, rtInputPanel.left, rtDesktop.bottom - (rtInputPanel.bottom - rtInputPanel.top) - (rtTaskBar.bottom - rtTaskBar.top), rtInputPanel.right - rtInputPanel.left, rtInputPanel.bottom - rtInputPanel.top, Nothing)
                If (hWndSipButton.ToInt64) Then MoveWindow(hWndSipButton, rtSipButton.left, rtSipButton.top, rtSipButton.right - rtSipButton.left, rtSipButton.bottom - rtSipButton.top, Nothing)

            End If

        Catch ex As Exception
            rc = 1
        End Try

        Return rc

    End Function

    ''' <summary>
    ''' Synthesizes one key press and release; with blnShift the key code &amp;HA0 is pressed first
    ''' and released last so it wraps the key. The Keys value is passed as a single byte.
    ''' </summary>
    Public Sub ce_SendKey(ByVal key As Keys, Optional ByVal blnShift As Boolean = False)

        If blnShift = True Then
            keybd_event(&HA0, 0, KEYEVENTF_KEYDOWN, 0)
            keybd_event(key, 0, KEYEVENTF_KEYDOWN, 0)
            keybd_event(key, 0, KEYEVENTF_KEYUP, 0)
            keybd_event(&HA0, 0, KEYEVENTF_KEYUP, 0)
        Else
            keybd_event(key, 0, KEYEVENTF_KEYDOWN, 0)
            keybd_event(key, 0, KEYEVENTF_KEYUP, 0)
        End If

    End Sub

    ''' <summary>
    ''' Loads an embedded resource named App.strName &amp; "." &amp; strnf, e.g. name "X" and
    ''' "logo.bmp" look up "X.logo.bmp"; returns Nothing if the resource can't be read or decoded.
    ''' </summary>
    Public Function ce_GetBitmap(ByVal strnf As String) As Bitmap

        Dim bmp As Bitmap
        Dim str As String

        Try
            str = App.strName & "." & strnf
            bmp = New Bitmap(System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(str))

        Catch ex As Exception
            bmp = Nothing
        End Try

        Return bmp

    End Function

    ''' <summary>
    ''' Returns the registered message number widened to Long, or 0 if the native call throws.
    ''' </summary>
    Public Function ce_RegisterWindowMessage(ByVal strIdMsg As String) As Long
        Dim wMsg As UInteger
        Dim wMsgId As Long = 0

        Try
            wMsg = RegisterWindowMessage(strIdMsg)

        Catch ex As Exception

        End Try

        wMsgId = wMsg

        Return wMsgId

    End Function


    ''' <summary>
    ''' Returns the last write time of the exe built from App.strPath and App.strName, or
    ''' Date.MaxValue as a failure marker when the time can't be read.
    ''' </summary>
    Public Function ce_AssemblyLastWriteTime() As Date
        Dim dt As Date

        Try
            dt = System.IO.File.GetLastWriteTime(App.strPath & App.strName & ".exe")
        Catch ex As Exception
            dt = Date.MaxValue
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Returns Nothing when the file is missing or can't be decoded.
    ''' </summary>
    Public Function ce_GetBitmapFromFile(ByVal strNf As String) As Bitmap

        Dim bmp As Bitmap = Nothing

        Try
            bmp = New Bitmap(strNf)
        Catch ex As Exception

        End Try

        Return bmp

    End Function


    ''' <summary>
    ''' Sets the system date and time; with yy left negative all six fields come from the RTC,
    ''' otherwise the arguments are used as given. Returns 1 on success; on any failure returns 0
    ''' and sets a fixed default date and time instead.
    ''' </summary>
    Public Function ce_SetTimedate(Optional ByVal yy As Integer = -1, Optional ByVal mo As Integer = -1, Optional ByVal dd As Integer = -1, _
                                        Optional ByVal hh As Integer = -1, Optional ByVal mm As Integer = -1, Optional ByVal ss As Integer = -1) As Integer

        Dim rc As Integer = 1
        Dim dtRead As Date
        Dim ex As Exception

        ' Get RTC Date/Time

        If yy < 0 Then
            ' The date call fills yy, mo and dd and the time call hh, mm and ss; the log is reset
            ' only on this path, so a call with an explicit yy appends to the previous log.
            io_IoUtility(modIo.IOUTILITY.Rtc_Date_Time_Get, "1", yy, mo, dd)
            io_IoUtility(modIo.IOUTILITY.Rtc_Time_Get, "1", hh, mm, ss)
            ' A month above 80 carries an offset of 80, e.g. 84 becomes 4.
            If mo > 80 Then mo -= 80                               ' Xscale
            gstrDbgLog = "RTC: " & yy.ToString.PadLeft(4, "0"c) & "/" & mo.ToString.PadLeft(2, "0"c) & "/" & dd.ToString.PadLeft(2, "0"c) & " " & _
                hh.ToString.PadLeft(2, "0"c) & "." & mm.ToString.PadLeft(2, "0"c) & "." & ss.ToString.PadLeft(2, "0"c)
        End If

        ' Set Time From RTC

        Try
            gstrDbgLog += vbCrLf & "SET1: " & yy.ToString.PadLeft(4, "0"c) & "/" & mo.ToString.PadLeft(2, "0"c) & "/" & dd.ToString.PadLeft(2, "0"c) & " " & _
                hh.ToString.PadLeft(2, "0"c) & "." & mm.ToString.PadLeft(2, "0"c) & "." & ss.ToString.PadLeft(2, "0"c)
            ' New Date throws on any out-of-range field, including a -1 left in an argument when
            ' yy was given, which sends control to the default below.
            dtRead = New Date(yy, mo, dd, hh, mm, ss)             ' Adjust
            DateAndTime.Today = dtRead.Date                       ' Imposto data
            DateAndTime.TimeOfDay = dtRead                        ' Time of day
        Catch ex
            rc = 0                                                ' Error
            gstrDbgLog += vbCrLf & "SET2: " & yy.ToString.PadLeft(4, "0"c) & "/" & mo.ToString.PadLeft(2, "0"c) & "/" & dd.ToString.PadLeft(2, "0"c) & " " & _
                hh.ToString.PadLeft(2, "0"c) & "." & mm.ToString.PadLeft(2, "0"c) & "." & ss.ToString.PadLeft(2, "0"c)
            yy = 2010 : mo = 4 : dd = 4 : hh = 12 : mm = 0 : ss = 0
            dtRead = New Date(yy, mo, dd, hh, mm, ss)             ' Default
            DateAndTime.TimeOfDay = dtRead                        ' Time of day
            DateAndTime.Today = dtRead.Date
        End Try

        Return rc

    End Function

    ''' <summary>
    ''' Sets the system clock to the RTC time moved by hhspan hours and mmspan minutes, e.g. RTC
    ''' 10:30 with spans 2 and 15 gives 12:45. Returns 1 on success, or 0 after falling back to the
    ''' raw RTC fields.
    ''' </summary>
    Public Function ce_SetTimedateSpan(ByVal hhspan As Integer, ByVal mmspan As Integer) As Integer

        Dim rc As Integer = 1
        Dim dtOra As Date
        Dim dtT As Date
        Dim dtRTC As Date
        Dim ex As Exception
        Dim yy, mo, dd, hh, mm, ss As Integer

        ' Get RTC Date/Time

        io_IoUtility(modIo.IOUTILITY.Rtc_Date_Time_Get, "1", yy, mo, dd)
        io_IoUtility(modIo.IOUTILITY.Rtc_Time_Get, "1", hh, mm, ss)
        ' Logged before the month correction below, so the raw RTC month appears in the log.
        gstrDbgLog = "RTC: " & yy.ToString.PadLeft(4, "0"c) & "/" & mo.ToString.PadLeft(2, "0"c) & "/" & dd.ToString.PadLeft(2, "0"c) & " " & _
            hh.ToString.PadLeft(2, "0"c) & "." & mm.ToString.PadLeft(2, "0"c) & "." & ss.ToString.PadLeft(2, "0"c)
        If mo > 80 Then mo -= 80                                   ' Xscale

        ' Set Time From RTC

        Try
            dtOra = DateAndTime.Now
            dtRTC = New Date(yy, mo, dd, hh, mm, ss)
            ' When the current time is outside daylight saving but the RTC date falls inside it,
            ' one hour is taken off the span, e.g. a span of 2 becomes 1.
            If (dtOra.IsDaylightSavingTime = False) And (dtRTC.IsDaylightSavingTime = True) Then hhspan -= 1
            dtT = dtRTC

            ' AddHours and AddMinutes carry across midnight and month ends, so a negative or large
            ' span still yields a valid date.
            dtT = dtT.AddHours(hhspan)
            dtT = dtT.AddMinutes(mmspan)
            gstrDbgLog += vbCrLf & "TRY?: " & dtT.Year.ToString.PadLeft(4, "0"c) & "/" & dtT.Month.ToString.PadLeft(2, "0"c) & "/" & dtT.Day.ToString.PadLeft(2, "0"c) & " " & _
                dtT.Hour.ToString.PadLeft(2, "0"c) & "." & dtT.Minute.ToString.PadLeft(2, "0"c) & "." & dtT.Second.ToString.PadLeft(2, "0"c)
            DateAndTime.Today = dtT.Date                               ' Imposto data
            DateAndTime.TimeOfDay = dtT                                ' Time of day

        Catch ex
            gstrDbgLog += vbCrLf & ex.ToString & " " & ex.Message     ' Progress
            rc = 0                                                    ' Error
            ' This fallback uses the raw RTC fields without the span and replaces each
            ' out-of-range field on its own.
            If (yy < 2010 Or yy > 2050) Then yy = 2010
            ' The month offset is removed again here; a month still outside 1 to 12 then becomes
            ' 4.
            If mo > 80 Then mo -= 80
            If (mo < 1 Or mo > 12) Then mo = 4
            ' The day check uses the already replaced year and month, so a day 31 in a 30-day
            ' month becomes 11.
            If (dd < 1 Or dd > Date.DaysInMonth(yy, mo)) Then dd = 11
            If (hh < 0 Or hh > 23) Then hh = 12
            If (mm < 0 Or mm > 59) Then mm = 0
            If (ss < 0 Or ss > 59) Then ss = 0
            ' Each field is within range by now, so this constructor does not throw.
            dtT = New Date(yy, mo, dd, hh, mm, ss)
            DateAndTime.TimeOfDay = dtT                               ' Time of day
            DateAndTime.Today = dtT.Date
            gstrDbgLog += vbCrLf & "CATCH: " & dtT.Year.ToString.PadLeft(4, "0"c) & "/" & dtT.Month.ToString.PadLeft(2, "0"c) & "/" & dtT.Day.ToString.PadLeft(2, "0"c) & " " & _
                dtT.Hour.ToString.PadLeft(2, "0"c) & "." & dtT.Minute.ToString.PadLeft(2, "0"c) & "." & dtT.Second.ToString.PadLeft(2, "0"c)
        End Try

        Return rc

    End Function


End Module
