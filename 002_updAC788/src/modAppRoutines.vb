Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.IO
Imports System.Text
Imports System.Drawing.Imaging

Partial Module modApp


    'PATH definitions-------------------------------------------------------------------------------
    Public Const PATH_INSTALL As String = "SDMemory\i\"          'folder that contains the files to install (both app and system data like languages, settings, etc......
    ''' <summary>
    ''' Source folder for app_Upgrade. Every file in it is copied over the installed one, with
    ''' overwrite. Files ending in .ini go to PATH_FLASH under their own name; all other files go to
    ''' PATH_APPLICATION.
    ''' </summary>
    Public Const PATH_UPGRADE As String = "SDMemory\u\"
    ''' <summary>
    ''' Parent folder for the timestamped backups made by app_Install and app_Backup. app_Install
    ''' returns Non_esiste_Dir_Recovery without installing anything when this folder is absent.
    ''' </summary>
    Public Const PATH_RECOVERY As String = "SDMemory\r\"
    ''' <summary>
    ''' Folder holding the installed application. app_Install and app_Recovery empty it before
    ''' refilling it, and app_Reset clears its files.
    ''' </summary>
    Public Const PATH_APPLICATION As String = "NANDFlash\ac\"            'NOTE: the path altering priviledges are those of the app
    ''' <summary>
    ''' Root of the flash. app_Install deletes the loose files here before backing up. It also
    ''' receives the non-exe, non-dll application files and the new ini files (renamed .iniupd).
    ''' Only files directly in this folder are touched, never its subfolders.
    ''' </summary>
    Public Const PATH_FLASH As String = "NANDFlash\"

    Public Const NP_NANDFLASH As String = "\NANDFlash\"
    '----------------------------------------------------------------------------------------------

    Public Const NF_OSTIMESTAMP As String = "\Windows\osversion"                            'holds the OS timestamp

    ''' <summary>
    ''' Read by app_GetProductVersion. Its lines, joined by spaces, become the unit's application
    ''' version string that app_Control_Packet_Versions compares against the package list.
    ''' </summary>
    Public Const NF_SWUNITVERSION As String = "NANDFlash\ac\FullPackageVers.txt"           'holds the SW version of the unit

    Public Const NF_SWPACKVERSION As String = "SDMemory\i\FullPackageVers.txt"             'holds the SW version of the package to install

    ''' <summary>
    ''' Library that exports SoftwareProtection, declared further down with the same file name
    ''' written literally.
    ''' </summary>
    Public Const NF_LIB As String = "AC788lib.dll"
    Public Const NF_LIBGPIO As String = "\Windows\ac788pro_io.dll"
    ''' <summary>
    ''' The one application file that gets special handling. Its name is compared
    ''' case-insensitively. In a backup it is saved with the serial number prepended
    ''' (CreateFileSigned). On restore that prefix is stripped again (CreateFileNotSigned).
    ''' </summary>
    Public Const NF_APPLICATION As String = "Ac788App.exe"
    ''' <summary>
    ''' Joined with PATH_APPLICATION to form gstrNfIni, i.e. "NANDFlash\ac\Ac788app.ini".
    ''' </summary>
    Public Const NF_INI_VALUES_APP As String = "Ac788app.ini"
    Public Const SYSTEM_PATH As String = "\Windows\"

    ''' <summary>
    ''' Same file names that app_Check_and_Update_OS and app_Check_and_Update_Splash copy from
    ''' \SDMemory into \Windows; those routines write the names as literals.
    ''' </summary>
    Public Const DLL_NAME_SYSUPD As String = "sysupdsdk.dll"
    Public Const DRIVER_NAME_SYSUPD As String = "SysUpdate.Dll"
    Public Const DLL_NAME_IOLIB As String = "ac788pro_io.dll"

    Public Const SN_PRODUCTIONX As String = "XXXXXXXXXXX"       'THIS VALUES ARE FAKE - USED TO AVOID MATCHING REAL SN
    Public Const SN_PRODUCTIONX_NEW As String = "XXXXXXXXX"       'THIS VALUES ARE FAKE - USED TO AVOID MATCHING REAL SN

    Public Const FONT_DEFAULT As String = "Arial"

    Public Const PSW_SPARE_PART As String = "47273"

    ''' <summary>
    ''' VAIA is fixed at -1, so UDMPRESSIONI takes the next value, 0.
    ''' </summary>
    Public Enum EVNT
        VAIA = -1
        UDMPRESSIONI
    End Enum

    ''' <summary>
    ''' Result codes of app_Control_Packet_Versions. The errors are negative, so callers can test
    ''' for anything below OK. ERR_GENERAL is returned when desc_pack.xml is missing or yields no
    ''' lines.
    ''' </summary>
    Public Enum ERR_CONTROL_VERSIONS
        OK = 0
        ERR_WRONG_HW = -1
        ERR_WRONG_OS = -2
        ERR_WRONG_APP = -3
        ERR_WRONG_APP_OS = -4
        ERR_GENERAL = -5
    End Enum

    ''' <summary>
    ''' The values line up with the Mode byte of SoftwareProtection: DataBaseAutoEnable passes 0 and
    ''' 1 as literals, matching READ_PCODE and WRITE_PCODE.
    ''' </summary>
    Public Enum ABILITATION
        READ_PCODE = 0
        WRITE_PCODE = 1
        CHECK_CCODE = 2
        COMPARE_PCODE = 3
    End Enum

    ''' <summary>
    ''' Unit and application description shared through the module-level App variable. Version
    ''' numbers are held both as separate integer parts and as a display string.
    ''' </summary>
    Public Structure UDT_APP
        Public strPath As String   'holds the FULL path for the executable
        Public strName As String        ' App name (from the executable)
        Public strVersion As String     ' App version (from the executable)
        Public intVersionMax As Integer   ' (from the Executable)
        Public intVersionMin As Integer   ' (from the Executable)
        Public intVersionRev As Integer   ' (from the Executable)
        Public intVersionBld As Integer   ' (from the Executable)
        Public intResX As Integer
        Public intResY As Integer

        Public OsVersionMax As Integer      'current OS Ver. (Major)
        Public OsVersionMin As Integer      'current OS Ver. (Minor)
        Public OsVersionRev As Integer      'current OS Ver. (Revision)
        Public OsVersionBld As Integer      'current OS Ver. (Build)
        Public strOsVersion As String       'current OS Ver. (string format)

        Public FwVersionMax As Integer            ' Firmware Ver. (from the system file)
        Public FwVersionMin As Integer            ' Firmware Ver. (from the system file)
        Public FwVersionRev As Integer            ' Firmware Ver. (from the system file)
        Public FwVersionBld As Integer            ' Firmware Ver. (from the system file)
        Public strFwVersion As String

        Public Platform As Integer        ' from the executable
        Public strPlatform As String      ' from the executable

        Public strTitle As String
        Public strCompany As String        ' from the executable
        Public strProduct As String        ' from the executable
        Public strCopyright As String      ' from the executable
        Public strTrademark As String      ' from the executable
        Public strGuid As String           ' from the executable
        Public strDesc As String           ' from the executable

    End Structure
    '--------------------------------------------------------------------------------------------------

    '-- GLOBAL VARIABLES --------------------------------------------------------------------------------
    Public gidRetVal As RETVAL
    Public gCodePage As Byte    'to be used for putting different fonts depending on the language
    ''' <summary>
    ''' Module-wide flag, false until some other code sets it.
    ''' </summary>
    Public gblnKeyboardDisabled As Boolean = False
    ''' <summary>
    ''' Built once at module start from the two constants, so it points into the application folder
    ''' on the flash.
    ''' </summary>
    Public gstrNfIni As String = PATH_APPLICATION & NF_INI_VALUES_APP
    Public gblnIde As Boolean               'if running from vb

    ''' <summary>
    ''' Filled by frmPsw when Enter is pressed, with the text typed in its box. Esc leaves the
    ''' previous value in place.
    ''' </summary>
    Public CurrentPassword As String = ""

    Public SkipInputBox As Boolean = False

    ''' <summary>
    ''' In the code below it is overwritten by app_Control_Packet_Versions with the app string from
    ''' app_GetInfoUnit every time that function gets past its OS/splash-only shortcut.
    ''' </summary>
    Public gstrAppVers As String = ""   ' this variable gets assigned the software version of the unit installed only the first time when the "check and update OS" is accessed

    Public App As UDT_APP      'holds app values from file into nand and executable
    '---------------------------------------------------------------------------------------

    Enum RETVAL
        ''' <summary>
        ''' Shared status codes for the file routines. Only Ok means success. app_ExistDir and
        ''' app_ExistFiles report a miss as Dir_inesistente, while app_ExistFile reports it as
        ''' Dir_non_adatta.
        ''' </summary>
        Ok = 0
        Errore = 1
        Operazione_terminata = 2
        Operazione_non_possibile = 3
        Dir_inesistente = 4
        Non_esiste_Dir_Recovery = 5
        Dir_non_adatta = 6
    End Enum

    '-----------------------------------------------------------------------------------------
    Dim di As System.IO.DirectoryInfo
    ''' <summary>
    ''' di, aryFi and fi are module-level and reused by app_Install, app_Backup, app_Recovery,
    ''' app_Upgrade and app_Reset. Each routine reassigns them before its loop, so two of these
    ''' routines must not run interleaved.
    ''' </summary>
    Dim aryFi() As System.IO.FileInfo
    Dim fi As System.IO.FileInfo


    '------------------------------------------------------------------------------------------

    Public gstrCurrentOSFormatted As String = ""    'holds the current running OS (formatted dd/mm/yyyy)
    ''' <summary>
    ''' gstrHWUnit and gstrOSUnit below are filled by app_Control_Packet_Versions with the unit's
    ''' hardware and OS strings, for use after the check.
    ''' </summary>
    Public gstrOSMandatory As String = ""       'holds the mandatory OS
    Public gstrHWUnit As String = ""
    Public gstrOSUnit As String = ""
    Public gblnEVStatus As Integer = 0
    '----------------------------------------------------------------------------------------------

    <DllImport("coredll.dll", EntryPoint:="GetDC")> _
    Public Function GetDC(ByVal hWnd As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Pairs with GetDC: app_CatturaForm releases each device context it gets, on the same window
    ''' handle.
    ''' </summary>
    <DllImport("coredll.dll", EntryPoint:="ReleaseDC")> _
    Public Function ReleaseDC(ByVal hWnd As IntPtr, ByVal hDC As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Entry point in AC788lib.dll. DataBaseAutoEnable passes Byte values into the UInteger Id and
    ''' dbVersion parameters, which widen without loss.
    ''' </summary>
    <DllImport("AC788lib.dll", EntryPoint:="SoftwareProtection")> _
    Public Function SoftwareProtection(ByVal pCode As String, ByVal Mode As Byte, ByVal Id As UInteger, ByVal dbVersion As UInteger) As Byte
    End Function

    ''' <summary>
    ''' Both IIf branches are plain enum constants, so evaluating both of them costs nothing.
    ''' </summary>
    Function app_ExistDir(ByVal strPath As String) As RETVAL
        Dim res As Boolean = IO.Directory.Exists(strPath)
        app_ExistDir = IIf(res, RETVAL.Ok, RETVAL.Dir_inesistente)
    End Function
    '..........................................................................................
    Function app_ExistFile(ByVal strPath As String) As RETVAL
        Dim res As Boolean = IO.File.Exists(strPath)
        ' A missing file is reported as Dir_non_adatta, not Dir_inesistente, so callers must
        ' compare against Ok rather than against a specific miss code.
        app_ExistFile = IIf(res, RETVAL.Ok, RETVAL.Dir_non_adatta)
    End Function
    '.........................................................................................
    Function app_ExistFiles(ByVal strPath As String, ByVal strExt As String) As RETVAL
        'ex:  app_ExistFiles("SDMemory\r\ac788\ac788.exe", "*.")
        Try
            ' strExt is a search pattern, not just an extension. app_Control_Packet_Versions
            ' passes "nk*.bin" to find OS images.
            Dim str() As String = IO.Directory.GetFiles(strPath, strExt)
            app_ExistFiles = IIf(str.Length > 0, RETVAL.Ok, RETVAL.Dir_inesistente)
        Catch
            ' A missing or unreadable folder makes GetFiles throw, and that case is reported the
            ' same way as an empty match.
            app_ExistFiles = RETVAL.Dir_inesistente
            Exit Function
        End Try
    End Function
    '--------------------------------------------------------------------------------------
    Private Function CreateFileSigned(ByVal nfsource As String, ByVal nfdest As String, ByVal sign As String, Optional ByVal blnDeleteSource As Boolean = False) As Boolean
        'nfsource = nandflash source file full path
        'nfdest = nandflash dest file full path
        'sign   = sign that prepend to the file
        Dim nfbuffer() As Byte
        Dim fssource As System.IO.FileStream
        Dim fsdest As System.IO.FileStream

        Try
            fssource = File.Open(nfsource, FileMode.Open, FileAccess.Read)
            ' FileMode.Create truncates an existing destination, so a backup always starts from an
            ' empty file.
            fsdest = File.Open(nfdest, FileMode.Create, FileAccess.Write)
            ReDim nfbuffer(fssource.Length)

            ' GetBytes does not emit the UTF-8 preamble, so only the sign's own bytes are written.
            ' For an ASCII serial of 11 characters that is 11 bytes, which is exactly what
            ' CreateFileNotSigned later skips.
            Dim signbuffer() As Byte = New System.Text.UTF8Encoding(True).GetBytes(sign)
            fsdest.Write(signbuffer, 0, signbuffer.GetLength(0))

            ' The whole source is read in one call and written right after the signature, so the
            ' destination is signature plus original content.
            fssource.Read(nfbuffer, 0, fssource.Length)
            fsdest.Write(nfbuffer, 0, fssource.Length)
        Finally
            ' Both streams are closed in Finally so a failed copy does not leave the files locked.
            ' The exception still reaches the caller, and there the outer Catch returns Errore.
            If fssource IsNot Nothing Then fssource.Close()
            If fsdest IsNot Nothing Then fsdest.Close()
        End Try

        ' The source is deleted only after both streams are closed. No shown caller passes True.
        If blnDeleteSource Then
            File.Delete(nfsource)
        End If
        CreateFileSigned = True

    End Function
    ''' <summary>
    ''' Reverse of CreateFileSigned. It copies the source minus its first sign.Length bytes.
    ''' Example: a 1000-byte backup signed with an 11-character serial gives a 989-byte file.
    ''' </summary>
    Private Function CreateFileNotSigned(ByVal nfsource As String, ByVal nfdest As String, ByVal sign As String, Optional ByVal blnDeleteSource As Boolean = False) As Boolean
        'nfsource = nandflash source file full path
        'nfdest = nandflash dest file full path
        'sign   = sign that prepend to the file
        Dim nfbuffer() As Byte
        Dim fssource As System.IO.FileStream
        Dim fsdest As System.IO.FileStream

        Try
            fssource = File.Open(nfsource, FileMode.Open, FileAccess.Read)
            fsdest = File.Open(nfdest, FileMode.Create, FileAccess.Write)
            ReDim nfbuffer(fssource.Length)

            fssource.Read(nfbuffer, 0, fssource.Length)
            ' The write starts at offset sign.Length in the buffer, which drops the prefix added
            ' by CreateFileSigned. This only matches when the sign is the same string used at
            ' backup time, here gstrSerialNumber.
            fsdest.Write(nfbuffer, sign.Length, fssource.Length - sign.Length)
        Finally
            If fssource IsNot Nothing Then fssource.Close()
            If fsdest IsNot Nothing Then fsdest.Close()
        End Try

        If blnDeleteSource Then
            File.Delete(nfsource)
        End If
        CreateFileNotSigned = True

    End Function
    '-----------------------------------------------------------
    Sub app_SetDayTimeFromRTCtoWin()
        Dim intDay, intMinute, intSecond, intMonth, intHour, intYear As Integer
        Dim dtRtc As DateTime

        ' The hardware clock is read through io_IoUtility in two calls, date then time, and the
        ' six values arrive in the local integers.
        io_IoUtility(IOUTILITY.GET_DATE, 1, intYear, intMonth, intDay)
        io_IoUtility(IOUTILITY.GET_TIME, 1, intHour, intMinute, intSecond)

        Try
            ' An impossible combination from the clock (month 0, day 31 in a 30-day month) makes
            ' the DateTime constructor throw, which lands in the Catch and the localized error
            ' message.
            dtRtc = New DateTime(intYear, intMonth, intDay, intHour, intMinute, intSecond)
            app_SetSystemClock(dtRtc)
        Catch
            MessageBox.Show(lng_Gets(IDS.Set_Date_Time_Error))
        End Try

    End Sub
    ' Sets the system clock through the C library: the framework's Today and TimeOfDay setters are not
    ' supported here. Where the machine refuses it (not root), it throws as those setters did.
    Private Declare Function settimeofday Lib "libc" (ByVal tv() As Long, ByVal tz As IntPtr) As Integer
    ''' <summary>
    ''' Any failure, including a refused settimeofday, surfaces as an exception for the caller.
    ''' app_SetDayTimeFromRTCtoWin turns it into a message box.
    ''' </summary>
    Sub app_SetSystemClock(ByVal dt As DateTime)
        ' The array is a timeval: seconds since the Unix epoch, then 0 microseconds.
        ' DateTimeOffset applies the local offset to a local or unspecified time, so the kernel
        ' receives UTC seconds.
        If settimeofday({New DateTimeOffset(dt).ToUnixTimeSeconds(), 0}, IntPtr.Zero) <> 0 Then Throw New UnauthorizedAccessException("settimeofday")
    End Sub
    '---------------------------------------------
    Sub app_BubbleSort(ByVal arrayDaOrdinare() As Object)
        Dim i As Integer
        Dim j As Integer

        ' The outer loop runs once per element and the inner one compares every adjacent pair.
        ' Example {3,1,2}: the first pass swaps 3/1 then 3/2, giving {1,2,3}, and the later passes
        ' change nothing.
        For i = 0 To arrayDaOrdinare.GetUpperBound(0)
            For j = 0 To arrayDaOrdinare.GetUpperBound(0) - 1
                ' Elements are Object, so the > is resolved at run time; mixing values that cannot
                ' be compared throws.
                If arrayDaOrdinare(j) > arrayDaOrdinare(j + 1) Then
                    scambiaValori(arrayDaOrdinare, j)
                End If
            Next
        Next

    End Sub
    ''' <summary>
    ''' The array is a reference, so swapping inside it is seen by the caller even though it is
    ''' passed ByVal. primo is the index j from app_BubbleSort.
    ''' </summary>
    Private Sub scambiaValori(ByVal arrayDaOrdinare() As Object, ByVal primo As Object)
        Dim temp As Object = arrayDaOrdinare(primo)
        arrayDaOrdinare(primo) = arrayDaOrdinare(primo + 1)
        arrayDaOrdinare(primo + 1) = temp
    End Sub
    '---------------------------------------------------------------------------------------------------

    Function app_Install() As RETVAL
        ' Backs up the installed app to a timestamped recovery folder and clears it, then copies
        ' the new files from PATH_INSTALL. It returns Ok, Operazione_non_possibile if the backup
        ' folder cannot be made, Non_esiste_Dir_Recovery without a recovery folder, or Errore on
        ' any exception.
        Dim blnExist As Boolean
        Dim i As Integer
        Dim count As Integer = 0
        app_Install = RETVAL.Ok
        Dim strName As String
        Dim strFiles() As String
        Dim strDirBackup As String

        Try
            ' If the app folder is missing it is created, and the backup step is skipped because
            ' there is nothing to save.
            blnExist = IO.Directory.Exists(PATH_APPLICATION)
            If Not blnExist Then
                IO.Directory.CreateDirectory(PATH_APPLICATION)
                blnExist = IO.Directory.Exists(PATH_APPLICATION)
            End If

            ' blnExist is false only when the folder could not be created. The backup is then
            ' skipped, but the install step below still runs.
            If blnExist Then
                blnExist = IO.Directory.Exists(PATH_RECOVERY)
                If blnExist Then
                    'backup of the installed application
                    di = New IO.DirectoryInfo(PATH_APPLICATION)
                    aryFi = di.GetFiles("*.*")
                    If aryFi.Length > 0 Then
                        ' Folder name is serial, then year.month.day, then hour.minute.second. The
                        ' year has four digits and the other fields are padded to two, e.g. month
                        ' 3 becomes "03".
                        strDirBackup = PATH_RECOVERY & gstrSerialNumber & "_" & String.Format("{0:00}.{1:00}.{2:00}", Now.Year, Now.Month, Now.Day) & "_" & String.Format("{0:00}.{1:00}.{2:00}", Now.Hour, Now.Minute, Now.Second)
                        Try
                            IO.Directory.CreateDirectory(strDirBackup)
                            strDirBackup += "\"
                        Catch ex As Exception
                            MessageBox.Show(Err.Description)
                            app_Install = RETVAL.Operazione_non_possibile
                            Exit Function
                        End Try

                        ' Loose files at the flash root are cleared before the loop refills the
                        ' root with the current app's data files, so stale files do not survive.
                        strFiles = IO.Directory.GetFiles(PATH_FLASH)
                        If strFiles.Length > 0 Then
                            For i = 0 To strFiles.Length - 1
                                IO.File.Delete(strFiles(i))
                            Next
                        End If

                        ' The maximum is one more than the file count and the value climbs to the
                        ' count, so the bar stops one step short of full.
                        modMain.fMain.pb.Maximum = aryFi.Length + 1
                        modMain.fMain.pb.Value = 0
                        modMain.fMain.pb.Visible = True
                        count = 1
                        For Each fi In aryFi
                            ' Only the executable is stored signed; all other files are copied
                            ' byte for byte.
                            If fi.Name.ToLower = NF_APPLICATION.ToLower Then
                                CreateFileSigned(PATH_APPLICATION & fi.Name, strDirBackup & fi.Name, gstrSerialNumber)
                            Else
                                IO.File.Copy(PATH_APPLICATION & fi.Name, strDirBackup & fi.Name, True)
                            End If

                            strName = fi.Name
                            ' The test is a substring search, so any name containing ".exe" or
                            ' ".dll" anywhere is left out of the flash root; every other file is
                            ' duplicated there.
                            If strName.IndexOf(".exe", StringComparison.CurrentCultureIgnoreCase) = -1 And strName.IndexOf(".dll", StringComparison.CurrentCultureIgnoreCase) = -1 Then
                                blnExist = IO.File.Exists(PATH_FLASH & fi.Name)
                                If blnExist Then
                                    IO.File.Delete(PATH_FLASH & fi.Name)
                                End If
                                IO.File.Copy(PATH_APPLICATION & fi.Name, PATH_FLASH & fi.Name, True)
                            End If

                            ' Each file is removed from the app folder once saved, so the folder
                            ' is empty before the new files arrive and the no-overwrite copies
                            ' below do not clash.
                            IO.File.Delete(PATH_APPLICATION & fi.Name)
                            modMain.fMain.pb.Value = count
                            count += 1
                        Next
                    End If
                Else
                    ' Nothing has been changed yet at this point, because the backup check comes
                    ' before any delete.
                    app_Install = RETVAL.Non_esiste_Dir_Recovery
                    Exit Function
                End If
            End If

            'installation of the new files
            di = New IO.DirectoryInfo(PATH_INSTALL)
            ' Every file in the package folder is considered, and the bar restarts for this second
            ' phase.
            aryFi = di.GetFiles("*.*")
            If aryFi.Length > 0 Then
                modMain.fMain.pb.Maximum = aryFi.Length + 1
                modMain.fMain.pb.Value = 0
                modMain.fMain.pb.Visible = True
                count = 1
                For Each fi In aryFi
                    ' Ini files are not placed in the app folder. They go to the flash root as
                    ' .iniupd, e.g. "Ac788app.ini" becomes "Ac788app.iniupd", next to the current
                    ' settings rather than over them.
                    If fi.Extension.ToLower = ".ini" Then
                        strName = fi.Name
                        strName = strName.Replace(".ini", ".iniupd")
                        ' Copy without overwrite: an existing .iniupd makes this throw, and the
                        ' Catch then returns Errore.
                        IO.File.Copy(PATH_INSTALL & fi.Name, PATH_FLASH & strName)
                    ElseIf fi.Extension.ToLower <> ".bin" Then
                        ' .bin files (OS images) are skipped here; app_Check_and_Update_OS handles
                        ' them.
                        IO.File.Copy(PATH_INSTALL & fi.Name, PATH_APPLICATION & fi.Name)
                    End If
                    modMain.fMain.pb.Value = count
                    count += 1
                Next
            End If

            blnExist = True
        Catch ex As Exception
            ' Hidden in the Catch and again after it, so the bar is gone on every path out of the
            ' Try.
            modMain.fMain.pb.Visible = False
            app_Install = RETVAL.Errore
        End Try

        modMain.fMain.pb.Visible = False

    End Function
    ''' <summary>
    ''' Same timestamped backup as the first phase of app_Install, except that nothing is deleted
    ''' from the app folder or the flash root.
    ''' </summary>
    Function app_Backup() As RETVAL
        Dim blnExist As Boolean
        Dim count As Integer = 0
        app_Backup = RETVAL.Ok
        Dim strDirBackup As String

        Try
            blnExist = IO.Directory.Exists(PATH_APPLICATION)
            If blnExist Then
                blnExist = IO.Directory.Exists(PATH_RECOVERY)
                If blnExist Then
                    ' The backup folder is created even when the app folder turns out to be empty.
                    strDirBackup = PATH_RECOVERY & gstrSerialNumber & "_" & String.Format("{0:00}.{1:00}.{2:00}", Now.Year, Now.Month, Now.Day) & "_" & String.Format("{0:00}.{1:00}.{2:00}", Now.Hour, Now.Minute, Now.Second)
                    Try
                        IO.Directory.CreateDirectory(strDirBackup)
                        strDirBackup += "\"
                    Catch ex As Exception
                        MessageBox.Show(Err.Description)
                        app_Backup = RETVAL.Operazione_non_possibile
                        Exit Function
                    End Try

                    ' If the app folder does not exist, none of this runs and Ok is still
                    ' returned.
                    di = New IO.DirectoryInfo(PATH_APPLICATION)
                    aryFi = di.GetFiles("*.*")
                    If aryFi.Length > 0 Then
                        modMain.fMain.pb.Maximum = aryFi.Length + 1
                        modMain.fMain.pb.Value = 0
                        modMain.fMain.pb.Visible = True
                        count = 1
                        For Each fi In aryFi
                            If fi.Name.ToLower = NF_APPLICATION.ToLower Then
                                CreateFileSigned(PATH_APPLICATION & fi.Name, strDirBackup & fi.Name, gstrSerialNumber)
                            Else
                                IO.File.Copy(PATH_APPLICATION & fi.Name, strDirBackup & fi.Name, True)
                            End If
                            modMain.fMain.pb.Value = count
                            count += 1
                        Next
                    End If
                Else
                    app_Backup = RETVAL.Non_esiste_Dir_Recovery
                    Exit Function
                End If
            End If

            blnExist = True
        Catch ex As Exception
            modMain.fMain.pb.Visible = False
            app_Backup = RETVAL.Errore
        End Try

        modMain.fMain.pb.Visible = False

    End Function
    ''' <summary>
    ''' strPathFromRestore must end with a path separator, because file names are appended to it
    ''' directly. The app folder is wiped, recreated, and refilled from that backup folder.
    ''' </summary>
    Function app_Recovery(ByVal strPathFromRestore As String) As RETVAL
        Dim strFiles() As String
        Dim blnExist As Boolean
        Dim i As Integer
        Dim count As Integer = 0
        strFiles = Nothing
        app_Recovery = RETVAL.Ok

        Try
            blnExist = IO.Directory.Exists(PATH_APPLICATION)
            If blnExist Then
                ' GetFiles never returns Nothing, so the block below runs whenever the folder
                ' exists, even if it is empty.
                strFiles = IO.Directory.GetFiles(PATH_APPLICATION)
                If Not IsNothing(strFiles) Then
                    modMain.fMain.pb.Maximum = strFiles.Length + 1
                    modMain.fMain.pb.Value = 0
                    modMain.fMain.pb.Visible = True
                    count = 1
                    For i = 0 To strFiles.Length - 1
                        IO.File.Delete(strFiles(i))
                        modMain.fMain.pb.Value = count
                        count += 1
                    Next
                    ' Deleting the files one by one first drives the progress bar; the recursive
                    ' delete then removes the subfolders.
                    IO.Directory.Delete(PATH_APPLICATION, True)     'with its subfolders (BMPS), else the restore stops here
                End If
            End If

            ' The folder is recreated unconditionally, so a restore works even if the app folder
            ' was missing to begin with.
            IO.Directory.CreateDirectory(PATH_APPLICATION)
            blnExist = IO.Directory.Exists(PATH_APPLICATION)
            If blnExist Then
                ' Only files directly in the backup folder are restored; subfolders inside it are
                ' not copied.
                di = New IO.DirectoryInfo(strPathFromRestore)
                aryFi = di.GetFiles("*.*")
                If aryFi.Length > 0 Then
                    modMain.fMain.pb.Maximum = aryFi.Length + 1
                    modMain.fMain.pb.Value = 0
                    modMain.fMain.pb.Visible = True
                    count = 1
                    For Each fi In aryFi
                        If fi.Name.ToLower = NF_APPLICATION.ToLower Then
                            ' The executable comes back without the serial prefix that
                            ' CreateFileSigned put in front of it.
                            CreateFileNotSigned(fi.FullName, PATH_APPLICATION & fi.Name, gstrSerialNumber)
                        Else
                            ' Copies without overwrite are safe here because the folder was just
                            ' recreated empty.
                            IO.File.Copy(strPathFromRestore & fi.Name, PATH_APPLICATION & fi.Name)
                        End If
                        modMain.fMain.pb.Value = count
                        count += 1
                    Next
                End If
            End If

            blnExist = True
        Catch ex As Exception
            modMain.fMain.pb.Visible = False
            app_Recovery = RETVAL.Errore
        End Try

        modMain.fMain.pb.Visible = False

    End Function
    ''' <summary>
    ''' Copies PATH_UPGRADE over the installed files without a backup and without deleting anything
    ''' first.
    ''' </summary>
    Function app_Upgrade() As RETVAL
        Dim strFiles() As String
        Dim blnExist As Boolean
        Dim count As Integer = 0
        strFiles = Nothing
        app_Upgrade = RETVAL.Ok

        Try
            ' The upgrade runs only when the app folder already exists; otherwise it returns
            ' Operazione_non_possibile.
            blnExist = IO.Directory.Exists(PATH_APPLICATION)
            If blnExist Then
                di = New IO.DirectoryInfo(PATH_UPGRADE)
                aryFi = di.GetFiles("*.*")
                If aryFi.Length > 0 Then
                    modMain.fMain.pb.Maximum = aryFi.Length + 1
                    modMain.fMain.pb.Value = 0
                    modMain.fMain.pb.Visible = True
                    count = 1
                    For Each fi In aryFi
                        If fi.Extension.ToLower = ".ini" Then
                            ' Unlike app_Install, the ini keeps its name and overwrites the
                            ' settings in the flash root.
                            IO.File.Copy(PATH_UPGRADE & fi.Name, PATH_FLASH & fi.Name, True)
                        Else
                            IO.File.Copy(PATH_UPGRADE & fi.Name, PATH_APPLICATION & fi.Name, True)
                        End If
                        modMain.fMain.pb.Value = count
                        count += 1
                    Next
                End If
            End If

            If Not blnExist Then
                app_Upgrade = RETVAL.Operazione_non_possibile
            End If
        Catch ex As Exception
            modMain.fMain.pb.Visible = False
            app_Upgrade = RETVAL.Errore
        End Try

        modMain.fMain.pb.Visible = False

    End Function
    ''' <summary>
    ''' Deletes the files in the app folder and then those at the flash root. Subfolders of either
    ''' are left in place. Returns Operazione_non_possibile if the app folder is missing.
    ''' </summary>
    Function app_Reset() As RETVAL
        Dim strFiles() As String
        Dim blnExist As Boolean
        Dim count As Integer = 0
        strFiles = Nothing
        app_Reset = RETVAL.Ok

        Try
            blnExist = IO.Directory.Exists(PATH_APPLICATION)
            If blnExist Then
                di = New IO.DirectoryInfo(PATH_APPLICATION)
                aryFi = di.GetFiles("*.*")
                If aryFi.Length > 0 Then
                    modMain.fMain.pb.Maximum = aryFi.Length + 1
                    modMain.fMain.pb.Value = 0
                    modMain.fMain.pb.Visible = True
                    count = 1
                    For Each fi In aryFi
                        IO.File.Delete(PATH_APPLICATION & fi.Name)
                        modMain.fMain.pb.Value = count
                        count += 1
                    Next
                End If

                ' The flash root is cleared only inside the same If, so a missing app folder
                ' leaves the root files untouched as well.
                count = 0
                di = New IO.DirectoryInfo(PATH_FLASH)
                aryFi = di.GetFiles("*.*")
                If aryFi.Length > 0 Then
                    modMain.fMain.pb.Maximum = aryFi.Length + 1
                    modMain.fMain.pb.Value = 0
                    modMain.fMain.pb.Visible = True
                    count = 1
                    For Each fi In aryFi
                        IO.File.Delete(PATH_FLASH & fi.Name)
                        modMain.fMain.pb.Value = count
                        count += 1
                    Next
                End If
            End If

            If Not blnExist Then
                app_Reset = RETVAL.Operazione_non_possibile
            End If
        Catch ex As Exception
            modMain.fMain.pb.Visible = False
            app_Reset = RETVAL.Errore
        End Try

        modMain.fMain.pb.Visible = False

    End Function
    ''' <summary>
    ''' Both outputs are reset first, so a missing file or a line with fewer than two words gives
    ''' "none" and 0.
    ''' </summary>
    Sub app_GetPackInfo(ByRef name As String, ByRef version As Double, ByVal FILEPATH As String)
        'EXAMPLE OF STR CONTENT   "AC788CWMJPN V226"
        name = "none"
        version = 0.0R
        Dim strinfo() As String
        If File.Exists(FILEPATH) Then
            ' Read without line breaks, so a multi-line file is glued into one string before the
            ' split.
            Dim str As String = app_ReadTextFile(FILEPATH, False)
            ' Splits on single spaces and takes the first two fields as name and version, e.g.
            ' "NAME 2.5" gives name "NAME" and version 2.5.
            strinfo = str.Split(" ")
            Dim n As Integer = strinfo.Length
            If n > 1 Then
                name = strinfo(0)
                ' The second field is converted to Double by late binding.
                version = strinfo(1)
            End If

        End If

    End Sub
    ''' <summary>
    ''' Returns "" when the file does not exist. Otherwise returns every line, each followed by CRLF
    ''' unless blnWithCrlf is False.
    ''' </summary>
    Public Function app_ReadTextFile(ByVal strF As String, Optional ByVal blnWithCrlf As Boolean = True) As String
        Dim s As String = ""
        app_ReadTextFile = s

        'if the file does not exist
        If Not System.IO.File.Exists(strF) Then
            Exit Function
        End If

        'read from file
        Dim sr As StreamReader = System.IO.File.OpenText(strF)

        ' Peek returns -1 at end of file, which ends the loop after the last line.
        Do While sr.Peek() >= 0
            s = s & CStr(sr.ReadLine) & IIf(blnWithCrlf, vbCrLf, "")
        Loop
        sr.Close()
        app_ReadTextFile = s
    End Function
    ''' <summary>
    ''' Saves the on-screen pixels of form f as strnf plus ".jpg".
    ''' </summary>
    Public Sub app_CatturaForm(ByVal f As Form, ByVal strnf As String, Optional ByVal blnmsgbox As Boolean = False)
        'acquire form's image
        Dim nativeWinHandle As IntPtr = GetDC(f.Handle)
        ' The height is capped at 240 pixels, the height frmPsw also uses for its client area.
        Dim bmp As Bitmap = New Bitmap(f.Width, IIf(f.Height > 240, 240, f.Height))
        Dim g As Graphics = Graphics.FromImage(bmp)
        Dim destDC As IntPtr = g.GetHdc
        ' Copies the form's visible screen contents into the bitmap. The window must be on screen
        ' and uncovered for the image to show it.
        BitBlt(destDC, 0, 0, bmp.Width, bmp.Height, nativeWinHandle, 0, 0, SRCCOPY)
        ' Both device contexts are released before g is disposed. The bitmap's DC has to go back
        ' through ReleaseHdc before the Graphics object is freed.
        ReleaseDC(f.Handle, nativeWinHandle)
        g.ReleaseHdc(destDC)
        g.Dispose()
        ' Finally disposes the bitmap even if saving fails; the exception still reaches the
        ' caller.
        Try
            bmp.Save(strnf & ".jpg", ImageFormat.Jpeg)
        Finally
            bmp.Dispose()
        End Try
        If blnmsgbox Then MessageBox.Show("saved image: " + vbCrLf + strnf)

    End Sub
    ''' <summary>
    ''' Decides whether the package on the SD card fits this unit. It reads the unit's HW, OS and
    ''' app strings, reads the allowed lists from \SDMemory\desc_pack.xml, and returns an
    ''' ERR_CONTROL_VERSIONS value. HW is checked first, and OS and app are checked only when the HW
    ''' matches.
    ''' </summary>
    Function app_Control_Packet_Versions() As Integer

        '   HW
        '  SAMPLE: AC788CWMCN09CM01A82225

        '   APPLICATION
        'Sample for the folder obtained from database:   rev.18

        Dim strContent() As String = Nothing
        Dim strVersion() As String = Nothing
        Dim strOsFields() As String
        Dim i As Integer
        Dim HW As String = ""
        Dim OS As String = ""
        Dim applist As String = ""
        Dim appVersionOnTheFly As String = ""
        Dim IsForeseenHW As Boolean = False
        Dim IsForeseenOS As Boolean = False
        Dim IsForeseenApp As Boolean = False
        Dim strHW() As String
        Dim strOS() As String
        Dim strAppVersionControl() As String
        Dim strAppVersion() As String
        Dim return_value As Integer = 0
        Dim strHWUnit As String = Nothing
        Dim strOSUnit As String = Nothing
        Dim strAppUnit As String = Nothing

        Dim AppVersionControlString() As String

        Try

            'check for components present in the install dir. If this components are present, it is not necessary to check the versions, because
            'they will be updated. For example, the OS and the Splash
            If app_ExistFiles(PATH_INSTALL, "nk*.bin") = RETVAL.Ok Or File.Exists("SDMemory\i\splash.bmp") Then
                ' An install folder that holds an OS image or splash and at most two files in
                ' total counts as a system-only package, and OK is returned without reading any
                ' versions.
                Dim files() As String = IO.Directory.GetFiles(PATH_INSTALL)
                If files.Length <= 2 Then
                    return_value = ERR_CONTROL_VERSIONS.OK
                    GoTo app_Control_Packet_Versions_return
                End If

            End If

            'determine the current HW and OS version of the unit afther having read them from the flash
            app_GetInfoUnit(strHWUnit, strOSUnit, strAppUnit)
            ' Published for other code before any check, so the globals are set even when the
            ' result is an error.
            gstrHWUnit = strHWUnit
            gstrOSUnit = strOSUnit
            gstrAppVers = strAppUnit

            '------------------- OS Ver -------------------------------------
            'determine the current OS version of the unit
            If strOSUnit IsNot Nothing AndAlso strOSUnit.IndexOf("/"c) > 0 Then
                ' The OS string is split on spaces and its second field on "/". That field's three
                ' parts are reversed into gstrCurrentOSFormatted, e.g. "a/b/c" becomes "c/b/a".
                strOsFields = strOSUnit.Split(" ")
                If strOsFields.Length > 1 Then
                    strVersion = strOsFields(1).Trim(" ").Split("/")
                End If
            End If

            If strVersion IsNot Nothing AndAlso strVersion.Length > 2 Then
                gstrCurrentOSFormatted = strVersion(2) + "/" + strVersion(1) + "/" + strVersion(0)
            End If


            'determine HWs,OSs,APPs compatible with the package to install (if present)
            If File.Exists("\SDMemory\desc_pack.xml") Then

                ' The file is scanned line by line as text, not parsed as XML. An empty file
                ' leaves strContent as Nothing, which is caught just below.
                app_ReadTextFileInLines("\SDMemory\desc_pack.xml", strContent)

                If IsNothing(strContent) Then
                    'ERROR: the file is empty
                    return_value = ERR_CONTROL_VERSIONS.ERR_GENERAL
                    GoTo app_Control_Packet_Versions_return
                End If

                If strContent.Length > 0 Then
                    Dim j As Integer = 0

                    ' j tracks the current section: 1 HW, 2 OS, 3 APP. Non-blank lines before the
                    ' first section tag are dropped.
                    For i = 0 To strContent.Length - 1
                        If strContent(i).TrimStart(" ") = "<HW>" Then
                            j = 1
                        ElseIf strContent(i).TrimStart(" ") = "<OS>" Then
                            j = 2
                        ElseIf strContent(i).TrimStart(" ") = "<APP>" Then
                            j = 3
                        ElseIf strContent(i).TrimStart(" ").StartsWith("<") Then
                            ' Any other line starting with "<", closing tags included, overwrites
                            ' appVersionOnTheFly with its text minus the angle brackets. The last
                            ' such line in the file wins, e.g. "</APP>" leaves "/APP".
                            appVersionOnTheFly = strContent(i).TrimStart(" ").Replace("<", "").Replace(">", "")
                        Else
                            If strContent(i).Trim(" ") <> "" Then      'line without characters
                                ' Each value is stored with its leading spaces removed and a ";"
                                ' appended, so the lists end with an empty entry after Split.
                                Select Case j
                                    Case 1      'HW
                                        HW = HW + strContent(i).TrimStart(" ") + ";"
                                    Case 2      'OS
                                        OS = OS + strContent(i).TrimStart(" ") + ";"
                                    Case 3      'APP
                                        applist = applist + strContent(i).TrimStart(" ") + ";"
                                End Select
                            End If
                        End If
                    Next
                End If

            Else
                'ERROR: the file does not exist
                return_value = ERR_CONTROL_VERSIONS.ERR_GENERAL
                GoTo app_Control_Packet_Versions_return
            End If

            'check compatibility
            'HW
            IsForeseenHW = False
            IsForeseenOS = False
            IsForeseenApp = False

            If HW <> "" Then
                ' Each allowed HW entry is cut at its first "." before an exact comparison with
                ' the unit string, e.g. "ABC.2" becomes "ABC". The empty trailing entry can only
                ' match an empty unit HW.
                strHW = HW.Split(";")   'strHW contains the HW versions allowed
                If strHW.Length > 0 Then  'for each allowed version of hardware
                    For i = 0 To strHW.Length - 1
                        'strip eventually present(in the str sample) the numbers after "."
                        If strHW(i).IndexOf(".") > 0 Then
                            strHW(i) = Mid(strHW(i), 1, strHW(i).IndexOf("."))
                        End If

                        If strHW(i) = strHWUnit Then       'compare the HW and SW version foreseen (versions possibly present in folder )
                            IsForeseenHW = True
                            Exit For
                        End If
                    Next
                End If
            End If

            ' Without a HW match the OS and app checks are skipped and ERR_WRONG_HW is returned.
            If IsForeseenHW Then
                'APP
                If applist <> "" Then
                    AppVersionControlString = applist.Split(";")   'contains the APP versions allowed
                    If AppVersionControlString.Length > 0 Then
                        For i = 0 To AppVersionControlString.Length - 1
                            ' Only entries and unit strings that contain a space are compared.
                            ' Both are split on spaces, and the first two words must match
                            ' exactly; anything after the second word is ignored.
                            If AppVersionControlString(i).IndexOf(" ") > -1 And strAppUnit.IndexOf(" ") > -1 Then
                                'compare the installed app version with the allowed one
                                strAppVersionControl = AppVersionControlString(i).Split(" ")
                                strAppVersion = strAppUnit.Split(" ")
                                If strAppVersion.Length > 1 And strAppVersionControl.Length > 1 Then
                                    'the following 2 conditions mean that we strip the irrelevant info
                                    If strAppVersion(0) = strAppVersionControl(0) Then
                                        If strAppVersion(1) = strAppVersionControl(1) Then
                                            IsForeseenApp = True
                                        End If
                                    End If
                                End If
                            End If
                        Next

                    End If
                End If

                'the package is made for the installed app
                If appVersionOnTheFly = strAppUnit Then
                    ' Also accepted when the package's own version tag matches the unit's app
                    ' string exactly.
                    IsForeseenApp = True
                End If

                'no app installed
                If strAppUnit = "" Then
                    ' A unit with no version file gets "" from app_GetProductVersion and accepts
                    ' any package.
                    IsForeseenApp = True
                End If

                'OS
                If OS <> "" Then
                    strOS = OS.Split(";")   'strOS contains the OS versions allowed
                    If strOS.Length > 0 Then
                        For i = 0 To strOS.Length - 1
                            ' OS entries must equal the whole unit OS string, minus trailing
                            ' spaces. Unlike HW, nothing is cut after a ".".
                            If strOSUnit IsNot Nothing AndAlso strOS(i) = strOSUnit.TrimEnd(" ") Then
                                IsForeseenOS = True
                            End If
                        Next
                    End If
                End If

                'END OF CHECKS. CHOOSE RETURN VALUE
                If IsForeseenApp And IsForeseenOS Then
                    ' The four cases cover every app/OS combination, so one of them always jumps
                    ' to the return label.
                    return_value = ERR_CONTROL_VERSIONS.OK
                    GoTo app_Control_Packet_Versions_return
                End If

                If IsForeseenApp And Not IsForeseenOS Then
                    return_value = ERR_CONTROL_VERSIONS.ERR_WRONG_OS
                    GoTo app_Control_Packet_Versions_return
                End If

                If Not IsForeseenApp And IsForeseenOS Then
                    return_value = ERR_CONTROL_VERSIONS.ERR_WRONG_APP
                    GoTo app_Control_Packet_Versions_return
                End If

                If Not IsForeseenApp And Not IsForeseenOS Then
                    return_value = ERR_CONTROL_VERSIONS.ERR_WRONG_APP_OS
                    GoTo app_Control_Packet_Versions_return
                End If
            Else
                return_value = ERR_CONTROL_VERSIONS.ERR_WRONG_HW
            End If

        Catch ex As Exception
            'general error
            return_value = ERR_CONTROL_VERSIONS.OK
            ' Any exception in the checks ends here, and the result is OK.
            MessageBox.Show("ERRORE PAZZESCO", "Qualcosa non va nella lettura del file che consente di installare. Ma per ora me ne frego e vai con Dio...", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
        End Try

' All exits go through this label, so return_value is the single result.
app_Control_Packet_Versions_return:
        Return return_value

    End Function
    ''' <summary>
    ''' Returns -1 when the file is missing, otherwise the line count. With zero lines astr is left
    ''' exactly as passed in, so callers passing Nothing must test for it.
    ''' </summary>
    Function app_ReadTextFileInLines(ByVal strF As String, ByRef astr() As String) As Integer

        'read from file
        app_ReadTextFileInLines = -1

        'if the file does not exist
        If Not System.IO.File.Exists(strF) Then
            Exit Function
        End If

        Dim i As Integer = 0
        Dim sr As StreamReader = System.IO.File.OpenText(strF)

        Do While sr.Peek() >= 0
            Dim str As String = sr.ReadLine
            ' The array grows by one slot per line, so after the loop it has exactly i elements.
            ReDim Preserve astr(i)
            astr(i) = str
            i += 1
        Loop
        sr.Close()
        app_ReadTextFileInLines = i

    End Function
    '.............................................................................
    Function app_GetProductVersion(ByRef major As Integer, ByRef minor As Integer) As String
        'get product version
        'sample: AC788CWMJPN V226

        Dim vetInfo() As String = Nothing
        ' Returns the unit's version file joined into one space-separated string. major and minor
        ' are parsed from its last line, or left at -1.
        Dim i As Integer
        Dim r As Integer

        Dim v As String = ""
        major = -1
        minor = -1

        If Not File.Exists(NF_SWUNITVERSION) Then
            app_GetProductVersion = v.Trim
            Exit Function
        End If

        r = app_ReadTextFileInLines(NF_SWUNITVERSION, vetInfo)

        ' No file or no lines gives "" and leaves major and minor at -1.
        If r < 1 Then
            app_GetProductVersion = v.Trim
            Exit Function
        Else
            v = ""
            ' Lines are joined with single spaces, and the leading space is removed by the final
            ' Trim.
            For i = 0 To r - 1
                v = v + " " + vetInfo(i)
            Next
            v = v.TrimEnd
        End If

        'get versions
        Dim str As String

        ' Only the last line is split on "." for the numbers: "3.14" gives major 3 and minor 14. A
        ' last line without a "." leaves both at -1.
        str = vetInfo(r - 1)
        vetInfo = str.Split(".")
        If vetInfo.Length > 1 Then
            ' Each part is assigned only when app_IsNumericString accepts it, so one bad part
            ' leaves just that value at -1.
            If app_IsNumericString(vetInfo(0)) Then
                major = vetInfo(0)
            End If
            If app_IsNumericString(vetInfo(1)) Then
                minor = vetInfo(1)
            End If
        End If

        Return v.Trim

    End Function
    '.................................................................................
    Sub app_GetInfoUnit(ByRef hw As String, ByRef os As String, ByRef app As String, Optional ByVal blnNoHW As Boolean = False)
        ' Fills hw, os and app for app_Control_Packet_Versions. The blnNoHW flag skips the
        ' hardware read.
        Dim intMinor As Integer
        Dim intMajor As Integer
        Dim s As String = ""
        If Not blnNoHW Then
            ' The hardware string comes back in s through io_IoUtility and is copied into hw.
            Call io_IoUtility(IOUTILITY.SET_SN_DBL, s, 1, 1, 1)
            hw = s
        End If

        Dim i As Integer
        Dim str As String = Nothing
        Dim v As Version = ce_GetOSVersion()

        str = v.Major.ToString & "." & v.Minor.ToString & "." & v.Build.ToString & "." & v.Revision.ToString

        ' os is appended to, not reset, so the caller should pass it empty or Nothing. If the file
        ' is missing, os keeps the value the caller passed.
        If File.Exists(NF_OSTIMESTAMP) Then
            'from the file
            Dim strctn() As String = Nothing
            Dim rv As Integer = app_ReadTextFileInLines(NF_OSTIMESTAMP, strctn)
            If rv > 0 Then
                For i = 0 To rv - 1
                    ' Each line loses its trailing spaces and is followed by one space. The last
                    ' space is cut below, e.g. lines "A " and "B" give "A B".
                    os = os + strctn(i).TrimEnd(" ") + " "
                Next
                os = os.TrimEnd(" ")
            End If
        End If

        'application
        Dim s1 As String = app_GetProductVersion(intMajor, intMinor)
        ' app is the joined version file text, or "" when there is none; the major and minor
        ' numbers are not used here.
        app = s1

    End Sub
    ''' <summary>
    ''' Returns the value of key strK in section strS, ignoring case in both, or "" if the file or
    ''' key is missing. An empty strS searches every line regardless of section.
    ''' </summary>
    Function app_ReadIni(ByVal strF As String, ByVal strS As String, ByVal strK As String) As String
        'restituisce stringa

        Dim s As String = ""
        app_ReadIni = s

        'if the file does not exist
        If Not System.IO.File.Exists(strF) Then
            Exit Function
        End If

        Dim blnTrovata As Boolean = False
        Dim fFound As Boolean

        If strS = "" Then blnTrovata = True

        ' The section name is wrapped in brackets and lowercased, so it is compared against
        ' trimmed, lowercased lines.
        strS = "[" + strS.ToLower + "]"
        strK = strK.ToLower

        ' The key length is used to cut the key off the original line when the value is extracted.
        Dim lsep As Integer = Len(strK)

        'read from file
        Dim sr As StreamReader = System.IO.File.OpenText(strF)

        Do While sr.Peek() >= 0
            Dim AnyLine = sr.ReadLine
            If sr.Peek <> 0 Then
                ' Any line with both brackets ends the current section. If it is the wanted
                ' header, the next test turns the flag back on.
                If InStr(AnyLine, "[") > 0 And InStr(AnyLine, "]") > 0 Then
                    'the section is closed
                    fFound = False      'turn off the sign
                End If

                Dim si As String = AnyLine
                AnyLine = AnyLine.ToLower
                AnyLine = AnyLine.TrimEnd()
                AnyLine = AnyLine.TrimStart()

                If AnyLine = strS Then
                    fFound = True       'turn on the sign
                End If

                ' Outside the wanted section, lines are examined only when blnTrovata is set by an
                ' empty section name.
                If fFound Or blnTrovata Then
                    Dim paramName As String = ""

                    If AnyLine.Length > 0 Then
                        ' The search for "=" starts at index 1, so a line that begins with "="
                        ' never yields a key.
                        Dim indexEqualSign As Integer = AnyLine.IndexOf("="c, 1)
                        If indexEqualSign > -1 Then
                            paramName = AnyLine.Substring(0, indexEqualSign)
                            paramName = paramName.Trim
                        End If
                    End If

                    If paramName = strK Then
                        si = si.TrimEnd()
                        si = si.TrimStart()

                        ' Drops the key plus one character from the trimmed original line, and a
                        ' leading "=" is removed next. "Lang = 2": 8 chars minus 4 minus 1 keeps
                        ' "= 2", which ends as "2". "lang=2" keeps "2".
                        Dim sr2 As String = Trim$(Right$(si, Len(si) - lsep - 1))
                        If sr2.StartsWith("=") Then sr2 = sr2.Remove(0, 1)

                        s = sr2.Trim
                        ' The first matching key wins; later duplicates are never read.
                        Exit Do
                    End If
                End If
            End If
        Loop

        sr.Close()
        app_ReadIni = s

    End Function
    Friend WithEvents tmrProgramOS As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Returns True only when an OS image was found in PATH_INSTALL and the \SDMemory\OS.txt marker
    ''' is absent. Otherwise it only updates the splash, if one is in the package, and returns
    ''' False.
    ''' </summary>
    Function app_Check_and_Update_OS() As Boolean

        app_Check_and_Update_OS = False


        'manage OS update
        If app_ExistFiles(PATH_INSTALL, "nk*.bin") = RETVAL.Ok And Not File.Exists("\SDMemory\OS.txt") Then
            MessageBox.Show("OS Update" + vbLf + "Don't turn the power off" + vbLf + "until the update procedure" + vbLf + "is completed." + vbLf + "Press OK to continue")
            ' DoEvents lets the screen repaint after the message box closes, before the long
            ' update starts.
            Application.DoEvents()


            ' The presence of sysupdsdk.dll alone decides whether both update DLLs are copied from
            ' the card. Copies do not overwrite.
            If Not File.Exists("\Windows\sysupdsdk.dll") Then
                File.Copy("\SDMemory\sysupdsdk.dll", "\Windows\sysupdsdk.dll")
                File.Copy("\SDMemory\SysUpdate.Dll", "\Windows\SysUpdate.Dll")
            End If

            Dim strOsName() As String = IO.Directory.GetFiles(PATH_INSTALL, "nk*.bin")
            If strOsName.Length > 0 Then
                ' Only the first OS image found is used, even if several match "nk*.bin".
                _1234yfUpdateOS(strOsName(0), False)
                gblnOSUpdated = True
                Application.DoEvents()
                If File.Exists("NANDFlash\ac\splash.bmp") Then gblnSplashPresent = True     'let the splash change
                ' A splash in the package is written straight after the OS image.
                app_Check_and_Update_Splash()
            Else
                'ERROR
                MessageBox.Show("OS update error" + vbLf + "Reboot unit to retry")
            End If

            Application.DoEvents()
            app_Check_and_Update_OS = True      'the unit is rebooted now so the operation after this are not treated
        ElseIf File.Exists("SDMemory\i\splash.bmp") Then
            'no OS to install
            app_Check_and_Update_Splash()

        End If

    End Function
    ''' <summary>
    ''' Writes SDMemory\i\splash.bmp as the boot loader logo, after making sure the update DLLs are
    ''' present in \Windows.
    ''' </summary>
    Sub app_Check_and_Update_Splash()

        'manage Splash update
        If File.Exists("SDMemory\i\splash.bmp") Then
            Application.DoEvents()


            If Not File.Exists("\Windows\sysupdsdk.dll") Then
                File.Copy("\SDMemory\sysupdsdk.dll", "\Windows\sysupdsdk.dll")
                File.Copy("\SDMemory\SysUpdate.Dll", "\Windows\SysUpdate.Dll")
            End If

            Application.DoEvents()
            ' The path is relative, the same form app_Check_and_Update_OS uses for its splash
            ' test.
            _1234yfUpdateBootLoaderLogo("SDMemory\i\splash.bmp")
            Application.DoEvents()

        End If

    End Sub
    ''' <summary>
    ''' Returns True and shows the database version once the gas database header has been read and
    ''' the protection code written through SoftwareProtection. Returns False with a message box if
    ''' the file is missing or any step throws.
    ''' </summary>
    Function DataBaseAutoEnable() As Boolean

        Try
            ' 19 spaces form the code buffer passed to SoftwareProtection in both read and write
            ' calls.
            Dim strCode As String = New String(" "c, 19)

            If Not File.Exists("NANDFlash\ac\dbecold.db") Then
                MessageBox.Show("Gas DataBase Not Available error", "Gas DataBase Enable", MessageBoxButtons.OK, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1)
                Application.DoEvents()
                DataBaseAutoEnable = False
                Exit Function
            End If

            ' This first call uses the uHead values from before the header is read below. CByte
            ' throws for values above 255, and that lands in the Catch.
            SoftwareProtection("", 1, CByte(uHead.TypeDB), CByte(uHead.VersioneDB))
            Application.DoEvents()
            ' Waits two seconds after the first call before the header is read.
            System.Threading.Thread.Sleep(2000)

            db_ReadHeader("NANDFlash\ac\dbecold.db", gidLngg)

            ' Mode 0 then mode 1 with the same buffer. TypeDB is masked to its low byte, and
            ' VersioneDB is divided by 10 with integer division, e.g. 226 becomes 22, so both fit
            ' a Byte.
            SoftwareProtection(strCode, 0, CByte(uHead.TypeDB And 255), CByte(uHead.VersioneDB \ 10))
            SoftwareProtection(strCode, 1, CByte(uHead.TypeDB And 255), CByte(uHead.VersioneDB \ 10))

            MessageBox.Show("Gas DataBase Enabled" + vbLf + ShowDbVersion(uHead.TypeDB), "Gas DataBase Enabled", MessageBoxButtons.OK, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1)
            Application.DoEvents()
            DataBaseAutoEnable = True

        Catch ex As Exception
            MessageBox.Show("Gas DataBase Enable error" + vbLf + "Enable error", "Gas DataBase Enable error", MessageBoxButtons.OK, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1)
            Application.DoEvents()
            DataBaseAutoEnable = False
        End Try

    End Function

End Module
