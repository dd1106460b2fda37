' Drives a receipt printer through the native AC788lib.dll and builds the printed sections of a
' report. Callers first run prn_Init, which opens the printer and records whether it is the mPLUS2
' model. They then queue text and image lines with prn_AddLine, using bit flags from ModePrn.
' prn_Print sets a Windows codepage from the current language, starts the job and polls prn_Status
' until the printer goes idle, reports an error or the wait runs out. The header, vehicle, footer
' and disclaimer routines only queue lines; they read shared globals such as gastrGarage,
' gastrCliente, ggarageData and gvehicleData, and fill the arrays from the record objects when
' gblnPelveBexProcedurePDF is set.
Imports AC788app.modLingue
Imports AC788app.modDb
Imports AC788app.modAppLayout
Imports AC788app.modIo

Module modStampa
    Public gNfBitmapStampa As String 'Nome bitmap in stampa

    ''' <summary>
    ''' Private, so code outside this module reaches initialisation only through prn_Init, which
    ''' also records the printer model.
    ''' </summary>
    Private Declare Function eacPrnInit Lib "AC788lib.dll" Alias "eacPrnInit" () As Boolean
    Declare Function eacPrnClose Lib "AC788lib.dll" Alias "eacPrnClose" () As Boolean
    ''' <summary>
    ''' strLine is marshalled explicitly as a UTF-16 string, while the other Declare strings, such
    ''' as strFileFW, use the Declare default of ANSI.
    ''' </summary>
    Declare Function eacPrnAddLine Lib "AC788lib.dll" Alias "eacPrnAddLine" (ByVal FormatLine As UInt16, _
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPWStr)> ByVal strLine As String) As Integer
    Declare Function eacPrnPrint Lib "AC788lib.dll" Alias "eacPrnPrint" () As Integer
    Declare Function eacPrnStatus Lib "AC788lib.dll" Alias "eacPrnStatus" () As Integer
    Declare Function eacPrnPrinterId Lib "AC788lib.dll" Alias "eacPrnPrinterId" () As Integer
    Declare Function eacPrnProgram Lib "AC788lib.dll" Alias "eacPrnProgram" _
                                       (ByVal strFileFW As String) As Integer
    ''' <summary>
    ''' Takes a Windows codepage number such as 1250–1254; prn_Print chooses the number from the
    ''' current language.
    ''' </summary>
    Declare Function eacPrnSetCodepage Lib "AC788lib.dll" Alias "eacPrnSetCodepage" _
                                       (ByVal cp As UInt16) As Integer
    ' the new open codepage
    Declare Function eacPrnSelectPrinterCodePage Lib "AC788lib.dll" Alias _
                          "eacPrnSelectPrinterCodePage" (ByVal CodePage As Byte) _
                                                             As Integer

#Region "Costanti codepage da mode"
    ''' <summary>
    ''' prn_Init compares prn_Printer_ID against STSID_mPLUS2; a result of 0, which prn_Printer_ID
    ''' also returns when it skips the query or fails, equals STSID_UNDETERMINED_MODEL.
    ''' </summary>
    Public Const STSID_UNDETERMINED_MODEL As Byte = 0
    Public Const STSID_UNKNOWN_MODEL As Byte = 1
    Public Const STSID_MiniPLUS As Byte = 2
    Public Const STSID_mPLUS2 As Byte = 3

    ' numeri non compatibili ma ok solo 16 per 1252 e 100 per 936!
    Public Const PRINTER_CP_SELECT_1250 As Byte = 45 ' CP Select Latin 2
    Public Const PRINTER_CP_SELECT_1251 As Byte = 46 ' CP Select Cyrillc
    Public Const PRINTER_CP_SELECT_1252 As Byte = 16 'CP Select Latin 1
    Public Const PRINTER_CP_SELECT_1253 As Byte = 47 'CP Select Greek
    Public Const PRINTER_CP_SELECT_1254 As Byte = 48 'CP Select Turc
    Public Const PRINTER_CP_SELECT_1255 As Byte = 49 'CP Select Hebrew
    Public Const PRINTER_CP_SELECT_1256 As Byte = 50 'CP Select Arabic

    Public Const PRINTER_CP_SELECT_936 As Byte = 100 'GB-2312 Simpl.Chinese
    Public Const PRINTER_CP_SELECT_949 As Byte = 101 'No verificato!!!
    Public Const PRINTER_CP_SELECT_932 As Byte = 103 'No verificato!!!

    Public Const PRINTER_CP_SELECT_864 As Byte = 37 'Questo era il codice stampante per Array!
    Public Const PRINTER_CP_SELECT_865 As Byte = 5
    Public Const PRINTER_CP_SELECT_866 As Byte = 17

    'Printer emulation mode
    Public Const PRINTER_EMULATION_MODE_UNDETERMINED As Byte = 0
    Public Const PRINTER_EMULATION_MODE_MiniPLUS As Byte = 1
    Public Const PRINTER_EMULATION_MODE_POS As Byte = 2
#End Region

#Region "Constantes statut imprimante"
    ''' <summary>
    ''' Bit flags, so one status can carry several. prn_Print tests them with And in a fixed order:
    ''' &amp;H3 (printing plus no paper) matches the printing branch first and keeps waiting.
    ''' </summary>
    Private Const PRN_STS_IDLE As Int32 = &H0                     ' Default status
    Private Const PRN_STS_PRINTING As Int32 = &H1                 ' Printing in progress
    Private Const PRN_STS_NOPAPER As Int32 = &H2                  ' No paper is present (error not recoverable)
    Private Const PRN_STS_ERROR_SENSOR As Int32 = &H4             ' Paper sensor problem (error not recoverable)
    Private Const PRN_STS_ERROR_OVER_TEMPERATURE As Int32 = &H8   ' Error during temperature (recoverable)
    Private Const PRN_STS_ERROR_OVER_SUPPLY As Int32 = &H10       ' Error in the supplies of the printer (recoverable)
    Private Const PRN_STS_ERROR As Int32 = &H20                   ' Error found during the printer module initialization (error not recoverable)
#End Region

    ''' <summary>
    ''' A row of dots that stands in for an empty vehicle field and forms the signature line in the
    ''' footer.
    ''' </summary>
    Private Const LINEPUNT24 As String = "........................"

#Region "Enumerazione for formatting Line"
    ''' <summary>
    ''' Each value is a single bit, so values can be combined with Or into FormatLine. Callers here
    ''' pass raw numbers: 0 normal, 8 PRN_24COL, 16 PRN_40COL, 64 PRN_IMAGE_PATH, 128 PRN_LF.
    ''' </summary>
    Public Enum ModePrn
        PRN_NORMAL = &H0                      ' Normal Font
        PRN_DOUBLE_H = &H1                    ' Double high font
        PRN_DOUBLE_W = &H2                    ' Double width font
        PRN_EXPANDED = &H4                    ' Expanded
        PRN_24COL = &H8                       ' Number of required columns. Default is 32
        PRN_40COL = &H10                      ' Number of required columns. Default is 32
        PRN_42COL = &H20                      ' Number of required columns. Default is 32
        PRN_IMAGE_PATH = &H40                 ' The strLine parameter is considered as a file path where an image is located
        PRN_LF = &H80                         ' Paper feeding
        PRN_RESET = &H8000                    ' Printer reset
    End Enum

#End Region

    ''' <summary>
    ''' Starts True and is overwritten only after a successful prn_Init, so it stays True if
    ''' initialisation fails.
    ''' </summary>
    Public gPrinter_mPLUS2 As Boolean = True

    ''' <summary>
    ''' Returns 0 on success, -1 when the native init reports False, or Err.Number after an
    ''' exception, which is also logged and shown in a message box.
    ''' </summary>
    Public Function prn_Init() As Integer
        Dim ritorno As Boolean
        Dim codice As Integer = 0

        Try
            ritorno = eacPrnInit()
            If ritorno = False Then codice = -1

            If ritorno Then
                ' prn_Printer_ID yields 0 when it does not query the printer, so in that case the
                ' flag becomes False.
                If prn_Printer_ID() = STSID_mPLUS2 Then
                    gPrinter_mPLUS2 = True
                Else
                    gPrinter_mPLUS2 = False
                End If
            End If

        Catch ex As Exception
            codice = Err.Number
            gstrDbgLog = "EX! prn_Init() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, False)

            MessageBox.Show(gstrDbgLog)
        End Try

        Return codice
    End Function

    ''' <summary>
    ''' Uses the same return codes as prn_Init, but an exception is only logged, with no message
    ''' box.
    ''' </summary>
    Public Function prn_Close() As Integer
        Dim ritorno As Boolean
        Dim codice As Integer = 0

        Try
            ritorno = eacPrnClose()

            If ritorno = False Then codice = -1

        Catch ex As Exception
            codice = Err.Number
            gstrDbgLog = "EX! prn_Close() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, False)
        End Try

        Return codice
    End Function

    ''' <summary>
    ''' A positive native result is passed back unchanged as the queue length; 0 or a negative
    ''' result becomes -1. Callers in this module ignore the return value.
    ''' </summary>
    Public Function prn_AddLine(ByVal FormatLine As UInt16, ByVal strLine As String) As Integer
        Dim ritorno As Integer
        Dim Codice As Integer = 0

        Try
            ritorno = eacPrnAddLine(FormatLine, strLine)
            If ritorno <= 0 Then
                Codice = -1
            Else
                Codice = ritorno ' arrivato il numero di lines in coda
            End If

        Catch ex As Exception
            Codice = Err.Number
            gstrDbgLog = "EX! prn_AddLine() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, False)

            MessageBox.Show(gstrDbgLog)
        End Try

        Return Codice
    End Function

    Public Function prn_Print() As Integer
        Static blnIgnoraCheckStatus As Object = False
        Dim ritorno As Integer = -1 'stato precedente
        Dim Codice As Integer = 0
        Dim CodePage As Integer
        Dim Stato As Integer

        Dim Contatore As Integer = 0

        If blnIgnoraCheckStatus = True Then Return 0

        ' Example: LNGG.GR selects 1253, and any language not listed falls back to 1252. The
        ' codepage is set again on every call.
        CodePage = 1252
        Select Case gidLngg
            Case LNGG.RU, LNGG.BG
                CodePage = 1251 'russo
            Case LNGG.TK
                CodePage = 1254 'Turkey
            Case LNGG.CZ, LNGG.SL, LNGG.CR, LNGG.HU, LNGG.PL, LNGG.RO
                CodePage = 1250 'slovenia croazia czech HUgary
            Case LNGG.GR
                CodePage = 1253 'greek
            Case Else 'GB France spagna Usa italia
                CodePage = 1252
        End Select

        ' This call is outside the Try, so an exception here reaches the caller instead of
        ' becoming a return code.
        eacPrnSetCodepage(CodePage)
        Try
            eacPrnPrint() 'Poi check

            ' Polls every 50 ms for at most 2400 passes, about 120 seconds plus DoEvents time.
            ' DoEvents keeps the window processing messages while it waits.
            Do
                Stato = prn_Status()

                ' Idle ends the wait and closes any message box left open by the printing branch.
                If Stato = PRN_STS_IDLE Then
                    If gblnMsgBoxView = True Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                    Exit Do

                ElseIf Stato And PRN_STS_PRINTING Then
                    'Attendere
                    If ritorno <> Stato Then
                        If gblnMsgBoxView = True Then 'libero richiami multipli
                            app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                        End If
                        ' ritorno holds the previous status, so the wait box is reopened only when
                        ' the status changes, not on every 50 ms pass.
                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Attendere), -1, False, "")
                    End If

                ElseIf Stato And PRN_STS_NOPAPER Then
                    'Controllare carta
                    If gblnMsgBoxView = True Then 'libero richiami multipli
                        app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                    End If
                    ' In this branch and the error branch, Codice stays 0, so the outcome reaches
                    ' the user only through the message.
                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.controllare_carta), 2500, False, "")

                    Exit Do

                ElseIf _
                    Stato And PRN_STS_ERROR_SENSOR Or Stato And PRN_STS_ERROR_OVER_TEMPERATURE Or
                    Stato And PRN_STS_ERROR_OVER_SUPPLY Or Stato And PRN_STS_ERROR Then
                    'Operazione fallita

                    If gblnMsgBoxView = True Then 'libero richiami multipli
                        app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                    End If
                    ' The condition above groups as (Stato And flag) Or (Stato And flag)...,
                    ' because And binds tighter than Or, so any of the four error bits gives a
                    ' nonzero, true result. A status matching no branch keeps the loop polling.
                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Operazione_fallita), 2500, False, "")

                    Exit Do

                End If

                ' Saved so the next pass can detect a status change.
                ritorno = Stato
                Application.DoEvents()
                Threading.Thread.Sleep(50)
                Contatore += 1
            Loop While Contatore < 2400

            'Toglie message
            If gblnMsgBoxView = True Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")

        Catch ex As Exception
            Codice = Err.Number
            gstrDbgLog = "EX! prn_Print() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, False)

            MessageBox.Show(gstrDbgLog)
        End Try

        Return Codice
    End Function

    ''' <summary>
    ''' Returns the raw native status. After an exception it returns 0, not Codice, and 0 equals
    ''' PRN_STS_IDLE, so prn_Print then stops waiting as if the job had finished.
    ''' </summary>
    Public Function prn_Status() As Integer
        Dim ritorno As Integer
        Dim Codice As Integer = 0

        Try
            ritorno = eacPrnStatus()

        Catch ex As Exception
            Codice = Err.Number
            gstrDbgLog = "EX! prn_Status() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, False)

            MessageBox.Show(gstrDbgLog)
        End Try

        Return ritorno
    End Function

    ''' <summary>
    ''' Queries the printer only when app_GetOSTime succeeds and its value exceeds the fixed
    ''' threshold; otherwise, or after a logged exception, it returns 0.
    ''' </summary>
    Public Function prn_Printer_ID() As Integer
        Dim Codice As Integer = 0

        Dim MyTime As Long

        Dim PrinterId As Integer = 0

        Try
            If app_GetOSTime(MyTime) _
                AndAlso MyTime > 20151111 Then
                PrinterId = eacPrnPrinterId()
            End If

        Catch ex As Exception
            Codice = Err.Number
            gstrDbgLog = "EX! prn_Printer_ID() Error " & Err.Number & vbCrLf & Err.Description
            io_DebugString(gstrDbgLog, False)

            PrinterId = 0
        End Try

        Return PrinterId
    End Function

    ''' <summary>
    ''' Example: max=24, des "Peso", dat "12": the combined length is 6, which is at most 23, so des
    ''' is padded to 22 characters and the result is 24 wide. If the combined length is max or more,
    ''' des is padded to max (a longer des is not cut), followed by vbLf and dat on the next line.
    ''' </summary>
    Public Function prn_FormattaDes_Dat_pad(ByVal max As Integer, ByVal des As String, ByVal dat As String, _
                                        Optional ByVal chrpad As String = ".") As String
        Dim strRet As String
        Dim strPad As String
        Dim lpad As Integer

        lpad = des.Length + dat.Length
        If lpad <= max - 1 Then
            lpad = max - lpad
            strPad = des.PadRight(des.Length + lpad, chrpad)
            strRet = strPad + dat

        Else
            strRet = des.PadRight(max, chrpad) + vbLf + dat
        End If

        Return strRet
    End Function

    ''' <summary>
    ''' des is padded to mdes columns, then dat, a space and udm follow. Example: max=24, "Peso",
    ''' "12.5", "kg" gives 15+7=22, one line. A result longer than max splits with vbCrLf, unlike
    ''' the vbLf in prn_FormattaDes_Dat_pad.
    ''' </summary>
    Public Function prn_FormattaDes_Dat_Udm_pad(ByVal max As Integer, ByVal des As String, ByVal dat As String, _
                                                ByVal udm As String, Optional ByVal mdes As Integer = 15, _
                                                Optional ByVal chrpad As String = ".") As String
        Dim strRet As String
        Dim strPad As String
        Dim strPad2 As String

        If des.Length < mdes Then
            strPad2 = des.PadRight(mdes, chrpad)
        Else
            strPad2 = des
        End If
        strPad = strPad2 + dat + " " + udm

        If strPad.Length > max Then
            strRet = des.PadRight(max, chrpad) + vbCrLf + dat + " " + udm
        Else
            strRet = strPad
        End If

        Return strRet
    End Function

    ''' <summary>
    ''' In PDF mode the six garage fields are copied into gastrGarage, and any Nothing field becomes
    ''' "".
    ''' </summary>
    Public Function prn_Intestazione(Optional ByVal blnLogo As Boolean = False) As Integer
        Dim Codice As Integer = 0

        '############# Storico
        If gblnPelveBexProcedurePDF Then
            gastrGarage(0) = ggarageData.company
            gastrGarage(1) = ggarageData.address
            gastrGarage(2) = ggarageData.city
            gastrGarage(3) = ggarageData.phone
            gastrGarage(4) = ggarageData.fax
            gastrGarage(5) = ggarageData.email

            If ggarageData.company Is Nothing Then gastrGarage(0) = ""
            If ggarageData.address Is Nothing Then gastrGarage(1) = ""
            If ggarageData.city Is Nothing Then gastrGarage(2) = ""
            If ggarageData.phone Is Nothing Then gastrGarage(3) = ""
            If ggarageData.fax Is Nothing Then gastrGarage(4) = ""
            If ggarageData.email Is Nothing Then gastrGarage(5) = ""
        End If
        '############# Storico

        Dim strTmp As String

        Dim strData As String = ""
        Dim strOra As String = ""

        If blnLogo Then
            Dim astr() As String
            strTmp = gstrNfBitmapLogo

            ' The logo is queued only when the name contains exactly one dot. "logo.png" queues
            ' App.strPath & "logo.bmp" if that file exists, while "a.b.png" is skipped.
            astr = strTmp.Split(".")

            If Not IsNothing(astr) Then
                If astr.Length = 2 Then
                    strTmp = astr(0)

                    If System.IO.File.Exists(App.strPath & strTmp & ".bmp") Then
                        prn_AddLine(64, App.strPath & strTmp & ".bmp")
                    End If
                End If
            End If
        End If

        ' An optional title from gauIni(23) is printed in 24-column mode, followed by a paper
        ' feed.
        If gauIni(23).Val <> "" Then
            prn_AddLine(8, gauIni(23).Val)
            prn_AddLine(128, "1")
        End If

        'Data-Time Reformat
        strData = String.Format("{0:00}/{1:00}/{2:00}", Now.Day, Now.Month, Now.Year)
        strOra = String.Format("{0:00}:{1:00}", Now.Hour, Now.Minute)
        'Data-Time Reformat

        prn_AddLine(8, lng_Gets(IDS.Data).ToUpper + vbLf + strData)
        prn_AddLine(0, lng_Gets(IDS.Ora) + vbLf + strOra)
        prn_AddLine(128, "2")

        prn_AddLine(0, lng_Gets(IDS.Garage).ToUpper)
        prn_AddLine(128, "1")
        ' All six garage lines are queued even when empty.
        prn_AddLine(0, gastrGarage(0))
        prn_AddLine(0, gastrGarage(1))
        prn_AddLine(0, gastrGarage(2))
        prn_AddLine(0, gastrGarage(3))
        prn_AddLine(0, gastrGarage(4))
        prn_AddLine(0, gastrGarage(5))

        Return Codice
    End Function

    ''' <summary>
    ''' Queues the signature block, then an optional legal notice, and always ends with the final
    ''' feed at the bottom.
    ''' </summary>
    Public Function prn_PiePagina(Optional ByVal blnFirma As Boolean = True, _
                                  Optional ByVal blnLegal As Boolean = False) As Integer
        Dim Codice As Integer = 0

        If blnFirma Then
            prn_AddLine(128, "2")

            Dim strTmp As String
            strTmp = lng_Gets(IDS.Firma_operatore)
            ' Centres labels shorter than 23 chars in 24 columns. "\" is integer division, so an
            ' odd remainder is dropped. Example: a 14-char label gets 5 spaces
            ' on each side, 24 in all.
            If strTmp.Length < 23 Then _
                strTmp = Space((24 - strTmp.Length) \ 2) + strTmp + Space((24 - strTmp.Length) \ 2)
            prn_AddLine(8, strTmp)

            '##############Storico
            If gblnPelveBexProcedurePDF _
                AndAlso Not gvehicleData Is Nothing _
                AndAlso Not gvehicleData.operator_ Is Nothing Then

                ' The operator name is added below the signature label only in PDF mode, when the
                ' vehicle record and its operator are both present. It is centred the same way.
                strTmp = gvehicleData.operator_
                If strTmp.Length < 23 Then _
                    strTmp = Space((24 - strTmp.Length) \ 2) + strTmp + Space((24 - strTmp.Length) \ 2)
                prn_AddLine(8, strTmp)
            End If
            '##############Storico

            prn_AddLine(0, LINEPUNT24)
        End If

        If blnLegal Then
            prn_AddLine(128, "2")
            prn_AddLine(8, lng_Gets(IDS.Values_shown))
            prn_AddLine(8, lng_Gets(IDS.for_reference_only))
            prn_AddLine(8, lng_Gets(IDS.not_legal_for_trade))
        End If
        ' Always queued, whatever the two flags are.
        prn_AddLine(128, "5")

        Return Codice
    End Function

    ''' <summary>
    ''' In PDF mode, Nothing text fields of the shared gvehicleData are replaced by "" in place
    ''' before being copied into gastrCliente; km is copied without that check.
    ''' </summary>
    Public Function prn_DatiVeicolo() As Integer
        Dim Codice As Integer = 0

        ''''''''''''''Storico
        If gblnPelveBexProcedurePDF Then
            If gvehicleData.name Is Nothing Then gvehicleData.name = ""
            If gvehicleData.surname Is Nothing Then gvehicleData.surname = ""
            If gvehicleData.make Is Nothing Then gvehicleData.make = ""
            If gvehicleData.model Is Nothing Then gvehicleData.model = ""
            If gvehicleData.plate Is Nothing Then gvehicleData.plate = ""

            gastrCliente(0) = gvehicleData.name + " " + gvehicleData.surname
            gastrCliente(1) = gvehicleData.make
            gastrCliente(2) = gvehicleData.model
            gastrCliente(3) = gvehicleData.plate
            gastrCliente(4) = gvehicleData.km
        End If
        ''''''''''''''
        Dim strCliente As String

        prn_AddLine(128, "2")
        prn_AddLine(0, lng_Gets(IDS.Dati_veicolo).ToUpper)
        prn_AddLine(128, "1")
        prn_AddLine(0, lng_Gets(IDS.Cliente).ToUpper)
        ' IIf returns Object, so the chosen value is converted back to String. An empty field
        ' prints the dot row instead of a blank line.
        strCliente = IIf(gastrCliente(0) <> "", gastrCliente(0), LINEPUNT24)
        prn_AddLine(0, strCliente)
        prn_AddLine(0, lng_Gets(IDS.Marca).ToUpper)
        strCliente = IIf(gastrCliente(1) <> "", gastrCliente(1), LINEPUNT24)
        prn_AddLine(0, strCliente)
        prn_AddLine(0, lng_Gets(IDS.Modello).ToUpper)
        strCliente = IIf(gastrCliente(2) <> "", gastrCliente(2), LINEPUNT24)
        prn_AddLine(0, strCliente)
        prn_AddLine(0, lng_Gets(IDS.Targa).ToUpper)
        strCliente = IIf(gastrCliente(3) <> "", gastrCliente(3), LINEPUNT24)
        prn_AddLine(0, strCliente)
        prn_AddLine(0, lng_Gets(IDS.Km).ToUpper)
        strCliente = IIf(gastrCliente(4) <> "", gastrCliente(4), LINEPUNT24)
        prn_AddLine(0, strCliente)

        Return Codice
    End Function

    ''' <summary>
    ''' Passes the firmware file path straight to the native library and returns its result
    ''' unchanged; with no Try, exceptions go to the caller.
    ''' </summary>
    Public Function prn_Program(ByVal strFileFW As String) As Integer
        Return eacPrnProgram(strFileFW)
    End Function

    ''' <summary>
    ''' Prints the same texts as the legal part of prn_PiePagina, but in 40-column mode with the
    ''' first two joined on one line, and with no closing feed.
    ''' </summary>
    Public Sub prn_Disclaimer()
        prn_AddLine(128, "2")
        prn_AddLine(16, lng_Gets(IDS.Values_shown) + " " + lng_Gets(IDS.for_reference_only))
        prn_AddLine(16, lng_Gets(IDS.not_legal_for_trade))
    End Sub
End Module
