' Advances the automatic procedure by one page per call. It reads the current page in gPagp, picks
' the next page through app_GotoPag and passes that result to app_StartPag. The main chain is IUP,
' A00, HF0 when gblnPoeSelected is set, then R00, SCA, V00, C00 and ESI. R00 can instead go to V00
' or U90. Global flags steer side trips to the database pages and to PELVEBEX. An abort check
' after the Select can replace the chosen page.
Option Strict Off
Option Explicit On
Module wwAutomatic
	Public Sub wwAutomatic_Automa(Optional ByVal intMode As AUTOMA = AUTOMA.none, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
		' PagReturn stays at -10 and is passed on as-is when gPagp matches no case and no abort is
		' pending.
		Dim PagReturn As PAG = -10
		Static str As String
		
		Application.DoEvents()
		
		Select Case gPagp
			
			Case PAG.PELVEBEX
				' When a PELVEBEX database procedure is pending, gPagReturn is set to AUTOMATICA
				' so the database pages can route back here, and gidDbSel is reset to 0 before D11
				' opens.
				If gblnPelveBexProcedureDb = True Then
					gPagReturn = PAG.AUTOMATICA
					gidDbSel = 0
					PagReturn = app_GotoPag(PAG.D11)
				Else
					gblnPoeSelected = False
					PagReturn = app_GotoPag(PAG.IUP)
					gblnPelveBexIntroProc = True
				End If
				
			Case PAG.STBY, PAG.MENURRR
				gblnPoeSelected = False
				gstrPhaseProcedure = "PRC_START"
				Call app_SendIXTEVIOMessageToServerApp(False)
				PagReturn = app_GotoPag(PAG.IUP)
				
			Case PAG.D11, PAG.D21, PAG.MENUDBASE
				gblnBrowseDbRequest = False
				gPagReturn = PAG.init
				PagReturn = app_GotoPag(PAG.IUP)
				' For PELVEBEX flows the IUP result above is replaced. If the intro step has not
				' run yet, the flow goes to IUP, marks the intro as done and clears the database
				' flag. Otherwise it goes straight to A00 and resets the intro flag.
				If gblnPelveBexProcedureDb = True Or gblnPelveBexAnalisiDb = True Then
					If gblnPelveBexProcedureDb = True And gblnPelveBexIntroProc = False Then
						gblnPoeSelected = False
						PagReturn = app_GotoPag(PAG.IUP)
						gblnPelveBexIntroProc = True
						gblnPelveBexProcedureDb = False
					Else
						PagReturn = app_GotoPag(PAG.A00)
						gblnPelveBexIntroProc = False
					End If
				End If
				
				
			Case PAG.IUP
				If gblnBrowseDbRequest = True Then
					gPagReturn = PAG.AUTOMATICA
					PagReturn = app_GotoPag(PAG.MENUDBASE)
				Else
					PagReturn = app_GotoPag(PAG.A00)
				End If
				
			Case PAG.A00
				If gblnPoeSelected = True Then
					PagReturn = app_GotoPag(PAG.HF0)
				Else
					PagReturn = app_GotoPag(PAG.R00)
				End If
				
			Case PAG.HF0
				gblnPoeSelected = False
				PagReturn = app_GotoPag(PAG.R00)
				
			Case PAG.U90
				PagReturn = app_GotoPag(PAG.R00)
				
			Case PAG.R00
				' A vacuum request from abort recovery is tested before a filter change. U90
				' always leads back to R00, so these flags are tested again after the filter page.
				If gblnRequestVacuumFromAbortRecovery = True Then
					PagReturn = app_GotoPag(PAG.V00)
				ElseIf gblnChangeFilterRequest = True Then 
					PagReturn = app_GotoPag(PAG.U90)
				Else
					PagReturn = app_GotoPag(PAG.SCA)
				End If
				
			Case PAG.SCA
				PagReturn = app_GotoPag(PAG.V00)
				
			Case PAG.V00
				PagReturn = app_GotoPag(PAG.C00)
				
			Case PAG.C00
				PagReturn = app_GotoPag(PAG.ESI)
				
			Case PAG.ESI
				gblnIXTEVIOTask = False
				Call app_AggiornaReport(PAG.AUTOMATICA)
				If gblnAsanetProcedure = True Then
					gblnAsanetProcedure = False
					PagReturn = app_GotoPag(PAG.ASANET)
				Else
					' Only the last app_GotoPag result in this branch is kept, so the page passed
					' on is PELVEBEX when the PDF flag is set and STBY otherwise.
					PagReturn = app_GotoPag(PAG.STBY)
				
					If gblnPelveBexProcedurePDF = True Then
						PagReturn = app_GotoPag(PAG.PELVEBEX)
					Else
						PagReturn = app_GotoPag(PAG.STBY)
					End If
				End If
				
		End Select
		
		' This check comes after the Select, so an abort overrides the page chosen above. The
		' server is sent PRC_ABORT, and only the PELVEBEX branch clears the abort flags here.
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
		
		
		' gPag and the page chosen above, or -10, are passed here.
		Call app_StartPag(gPag, -1, PagReturn)
		
	End Sub
	
End Module
