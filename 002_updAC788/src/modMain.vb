' Starts the updater application on a Windows CE device. It registers a handler for unhandled
' exceptions and copies the I/O library from the SD card into the Windows folder when present. It
' then initializes that library to build the DLL release string and to read the serial number. It
' picks the interface language from the ini file and runs the main form full screen. The public
' fields hold release strings, flags, the serial number and form instances that other code reads.
Option Strict Off
Option Explicit On
Imports System
Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.WindowsCE.Forms
Imports System.Runtime.InteropServices
Imports System.Diagnostics

Module modMain
	Public gstrRelDll As String
	Public gstrRelApp As String

	'boolean
	Public gblnInstallSkipControls As Boolean = False
    Public gblnUnitEmpty As Boolean = False
    Public gblnSplashPresent As Boolean = False
    Public gblnCloseApp As Boolean = False

    Public gblnOSUpdated As Boolean = False

    Public gstrSerialNumber As String
    Public gstrSerialNumber_display As String
    Public serialNumberBackup As String

    'Forms
    Public WithEvents fMain As frmMain
    Public WithEvents fPsw As frmPsw
    Public Const NP_SDMEMORY As String = "\SDMemory\"

    Public Sub main()
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf Application_EccezioniNonGestite

		'Initializations
        ' set mouse coordinates defaults
        Call modCe.SetCursorPos(400, 400)

        ' hide the cursor in the main window
        Cursor.Hide()

        ' La funzione io_InitLibrary copia '\sdmemory\ac788pro_io.dll' in '\windows\ac788pro_io.dll'
        ' il problema è che se il sistema presenta un aggiornamento della dll, questa viene ignorata
        ' (l'aggiornamento della dll avviene nel progetto principale 'AC788prm' e nella cartella 'SDMemory' e funziona
        If System.IO.File.Exists("\SDMemory\ac788pro_io.dll") Then
            ' Overwrite is allowed, so an existing copy in the Windows folder is replaced by the
            ' one on the SD card.
            System.IO.File.Copy("\SDMemory\ac788pro_io.dll", "\Windows\ac788pro_io.dll", True)
        End If

        gblnIde = Debugger.IsAttached
        ce_AppAttributi(GetType(frmMain).Assembly, Nothing)

        gstrRelApp = App.strVersion
        gstrRelApp = "Rel. " & gstrRelApp

        'Dll Release
        Dim idRet As System.IntPtr
        idRet = io_InitLibrary(0, gintVerMajor, gintVerMinor)
        gstrRelDll = gintVerMinor
        ' A three-character minor version gets a leading zero, so a major of 1 and a minor of 123
        ' produce "Rel. 1.0123".
        gstrRelDll = IIf(gstrRelDll.Length = 3, "0" & gstrRelDll, gstrRelDll)

        gstrRelDll = "Rel. " & gintVerMajor & "." & gstrRelDll

        'Read Serial Number
        gblnIoOk = False
        ' A return of 1 from io_InitLibrary means the I/O library is unavailable: gblnIoOk stays
        ' False and the serial number is not read.
        If (idRet <> 1) Then
            gblnIoOk = True
            gstrDbgLog = "get serial number ..."
            ' Pre-sized to 11 spaces as the buffer that io_IoUtility fills; the display logic
            ' below relies on positions 9 and 10.
            gstrSerialNumber = Space(11)
            Dim idRet2 As System.IntPtr 'intPtr
            idRet2 = io_IoUtility(IOUTILITY.IOSERIAL_READ, gstrSerialNumber, 0, -1, -1)

            idRet2 = io_IoUtility(IOUTILITY.IOSERIAL_READ, gstrSerialNumber, 0, -1, -1)

            'cancellare gli ultimi due caratteri del serial number
            gstrSerialNumber_display = gstrSerialNumber

            ' A two-character suffix at positions 9-10 that is blank, "XX" or "xx" is dropped from
            ' the display copy only, so "ABC123456XX" shows as "ABC123456".
            If gstrSerialNumber_display.Length > 9 Then
                Try
                    Dim mySubStr = gstrSerialNumber_display.Substring(9, 2)
                    If mySubStr = "  " Or mySubStr = "XX" Or mySubStr = "xx" Then
                        gstrSerialNumber_display = gstrSerialNumber_display.Remove(9, 2)
                    End If
                Catch ex As Exception
                    MessageBox.Show(ex.ToString)
                End Try
            End If


        End If

        

        Dim strLng As String
        strLng = app_ReadIni(gstrNfIni, "APPLICATION", "Language")
        ' English is the default when the ini value matches no LNGG name between IT and IND; the
        ' match is an exact, case-sensitive comparison with the enum name.
        gidLngg = LNGG.EN
        For idLng As LNGG = LNGG.IT To LNGG.IND
            If (idLng.ToString() = strLng) Then
                gidLngg = idLng
                Exit For
            End If
        Next
        lng_Init("updater")
        Call ce_FullScreenInit(App.intResX, App.intResY)
        Application.DoEvents()
        ' Full screen is enabled before the main form is created and switched off only after
        ' Application.Run returns, when that form closes.
        Call ce_FullScreen(True)
        fMain = New frmMain()
        Application.DoEvents()
        Application.Run(fMain)
        Call ce_FullScreen(False)

    End Sub

    ''' <summary>
    ''' Returns True for a non-empty string made only of digits and punctuation that is not a lone
    ''' separator. Because str is ByRef, commas are also turned into dots in the caller's variable.
    ''' For example, "1,5" becomes "1.5" and returns True, while "," becomes "." and returns False.
    ''' </summary>
    Public Function app_IsNumericString(ByRef str As String) As Boolean
        app_IsNumericString = True
        If (str.Length() = 0) Then app_IsNumericString = False
        str = str.Replace(",", ".")
        If (str = ".") Then app_IsNumericString = False
        For idx As Integer = 0 To str.Length() - 1
            If ((Char.IsNumber(str, idx) = False) And (Char.IsPunctuation(str, idx) = False)) Then
                app_IsNumericString = False
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' The message shows the exception text twice. If showing it throws, a fatal-error notice
    ''' appears and the application exits.
    ''' </summary>
    Public Sub Application_EccezioniNonGestite(ByVal sender As Object, ByVal e As System.UnhandledExceptionEventArgs)
        Try
            Dim msg As String
            msg = String.Format("An error has occurred:{0}{0}{1}{0}{0}{2}", Chr(13), e.ExceptionObject.ToString, e.ExceptionObject.ToString)
            Dim Risp As DialogResult
            Risp = MessageBox.Show(msg, App.strName, MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
            If Risp = DialogResult.Abort Then
                Application.Exit()
            End If
        Catch
            Try
                MessageBox.Show("The application will be terminated", "Fatal Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            Finally
                Application.Exit()
            End Try
        End Try
    End Sub

End Module
