' Steps the recovery procedure one page per call. The path runs from STBY, MENURRR or PELVEBEX
' through IUP to R00, then SCA and ESI. R00 can instead branch to the vacuum procedure or to U90,
' which loops back to R00. ESI updates the report and picks ASANET, PELVEBEX or STBY. An abort
' check after the Select overrides the result.
Option Strict Off
Option Explicit On

Module wwRecovery
	Public Sub wwRecovery_Automa(Optional ByVal intMode As AUTOMA = AUTOMA.none, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
		Dim PagReturn As PAG = -10
		Static str As String
		
		Application.DoEvents()
		
		Select Case gPagp
			
			' Coming from PELVEBEX, the flow starts at IUP with the intro flag set.
			Case PAG.PELVEBEX
				gblnPoeSelected = False
				PagReturn = app_GotoPag(PAG.IUP)
				gblnPelveBexIntroProc = True
				
			Case PAG.STBY, PAG.MENURRR
				PagReturn = app_GotoPag(PAG.IUP)
				gstrPhaseProcedure = "PRC_START"
				Call app_SendIXTEVIOMessageToServerApp(False)
				
			Case PAG.IUP
				If gblnBrowseDbRequest = True Then
					gPagReturn = PAG.RECUPERO
					PagReturn = app_GotoPag(PAG.MENUDBASE)
				Else
					PagReturn = app_GotoPag(PAG.R00)
				End If
				
			Case PAG.D11, PAG.D21, PAG.MENUDBASE
				gblnBrowseDbRequest = False
				gPagReturn = PAG.init
				PagReturn = app_GotoPag(PAG.IUP)
				
				' For PELVEBEX flows the IUP result is replaced by R00.
				If gblnPelveBexProcedureDb = True Or gblnPelveBexAnalisiDb = True Then
					PagReturn = app_GotoPag(PAG.R00)
					gblnPelveBexIntroProc = False
				End If
				
			Case PAG.U90
				PagReturn = app_GotoPag(PAG.R00)
				
			Case PAG.R00
				' The vacuum request is cleared before the switch to VUOTO, so returning to R00
				' does not trigger it again. A vacuum request is tested before a filter change.
				If gblnRequestVacumm = True Then
					gblnRequestVacumm = False
					PagReturn = app_GotoPag(PAG.VUOTO)
				ElseIf gblnChangeFilterRequest = True Then 
					PagReturn = app_GotoPag(PAG.U90)
				Else
					PagReturn = app_GotoPag(PAG.SCA)
				End If
				
			Case PAG.SCA
				PagReturn = app_GotoPag(PAG.ESI)
				
			Case PAG.ESI
				gblnIXTEVIOTask = False
				Call app_AggiornaReport(PAG.RECUPERO)
				If gblnAsanetProcedure = True Then
					gblnAsanetProcedure = False
					PagReturn = app_GotoPag(PAG.ASANET)
				ElseIf gblnPelveBexProcedurePDF = True Then
					PagReturn = app_GotoPag(PAG.PELVEBEX)
				Else
					PagReturn = app_GotoPag(PAG.STBY)
				End If
				
		End Select
		
		' This runs after the Select and replaces its result on abort. PRC_ABORT is sent, and the
		' abort flags are cleared only on the PELVEBEX path.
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
