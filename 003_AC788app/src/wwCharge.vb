' Steps the charge procedure one page per call. The chain runs from STBY or MENURRR through IUP to
' C00 and ESI, with optional visits to HF0, the database pages and PELVEBEX. Global flags choose
' each branch. An abort check after the Select can override the page chosen and notify the server
' or stop the running service order.
Option Strict Off
Option Explicit On
Module wwCharge
	Public Sub wwCharge_Automa(Optional ByVal intMode As AUTOMA = AUTOMA.none, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
		Dim PagReturn As PAG = -10
		Static str As String
		
		Application.DoEvents()
		
		Select Case gPagp

            Case PAG.PELVEBEX
                ' When a PELVEBEX database procedure is pending, the flow opens D11 with CARICA as
                ' the return page and gidDbSel reset to 0. Otherwise it starts at IUP with the
                ' intro flag set.
                If gblnPelveBexProcedureDb = True Then
                    gPagReturn = PAG.CARICA
                    gidDbSel = 0
                    PagReturn = app_GotoPag(PAG.D11)
                Else
                    gblnPoeSelected = False
                    PagReturn = app_GotoPag(PAG.IUP)
                    gblnPelveBexIntroProc = True
                End If


            Case PAG.STBY, PAG.MENURRR
				gblnPoeSelected = False
				PagReturn = app_GotoPag(PAG.IUP)
				' The phase string must be set before the message call so the server receives
				' PRC_START.
				gstrPhaseProcedure = "PRC_START"
				Call app_SendIXTEVIOMessageToServerApp(False)
				
			Case PAG.IUP
				If gblnBrowseDbRequest = True Then
					gPagReturn = PAG.CARICA
					PagReturn = app_GotoPag(PAG.MENUDBASE)
				Else
                    PagReturn = app_GotoPag(PAG.C00)
                End If

            Case PAG.D11, PAG.D21, PAG.MENUDBASE
                gblnBrowseDbRequest = False
                gPagReturn = PAG.init
                PagReturn = app_GotoPag(PAG.IUP)
                ' For PELVEBEX flows the IUP result above is replaced. A pending procedure whose
                ' intro has not run goes to IUP. Any other case goes straight to C00.
                If gblnPelveBexProcedureDb = True Or gblnPelveBexAnalisiDb = True Then
                    If gblnPelveBexProcedureDb = True And gblnPelveBexIntroProc = False Then
                        gblnPoeSelected = False
                        PagReturn = app_GotoPag(PAG.IUP)
                        gblnPelveBexIntroProc = True
                        gblnPelveBexProcedureDb = False
                    Else
                        PagReturn = app_GotoPag(PAG.C00)
                        gblnPelveBexIntroProc = False
                    End If
                End If


            Case PAG.C00
                ' HF0 always returns to C00, which then tests gblnPoeSelected again.
                If gblnPoeSelected = True Then
                    PagReturn = app_GotoPag(PAG.HF0)
				Else
					PagReturn = app_GotoPag(PAG.ESI)
				End If
				
			Case PAG.HF0
				PagReturn = app_GotoPag(PAG.C00)
				
			Case PAG.ESI
				gblnIXTEVIOTask = False
				Call app_AggiornaReport(PAG.CARICA)
				If gblnAsanetProcedure = True Then
					gblnAsanetProcedure = False
					PagReturn = app_GotoPag(PAG.ASANET)
				ElseIf gblnPelveBexProcedurePDF = True Then
					PagReturn = app_GotoPag(PAG.PELVEBEX)
				Else
					PagReturn = app_GotoPag(PAG.STBY)
				End If
				
		End Select
		
		' This runs after the Select and overrides its result on abort. The PRC_ABORT phase is
		' sent first, and the abort flags are cleared only on the PELVEBEX path.
		If gblnAbortUser = True Or gblnAbortProc = True Then
			gstrPhaseProcedure = "PRC_ABORT"
			Call app_SendIXTEVIOMessageToServerApp(False)
			
			gblnIXTEVIOTask = False
			
			If gblnAsanetProcedure = True Then
				gblnAsanetProcedure = False
				
				Call ce_SendEventData(CStr(AsanetRunningService.ordine & ";STOP"))
				PagReturn = app_GotoPag(PAG.ASANET)
				
			ElseIf gblnPelveBexProcedurePDF = True Then 
				gblnAbortUser = False
				gblnAbortProc = False
				gblnPelveBexProcedureCanceled = True
				PagReturn = app_GotoPag(PAG.PELVEBEX)
				
			Else
				PagReturn = app_GotoPag(PAG.STBY)
			End If
			
		End If
		
		Call app_StartPag(gPag, -1, PagReturn)
		
	End Sub
	
End Module
