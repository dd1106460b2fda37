' Runs production test stage 1 one page per call. It stores stage 1 in setting 6, then goes
' through KEYPAD, T10 and UL0. The oil-in pages T20 to T40 run only when oil-in is enabled, before
' SERVICEDISPLAY returns to the starting page.
Option Strict Off
Option Explicit On

Module wwProductionTest1
	
	Private pagP As PAG
	
	Public Sub wwProductionTest1_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
		Dim PagReturn As Integer
		
		Application.DoEvents()
		
		Select Case gPagp
			
			Case PAG.STBY, PAG.MENUPRODUCTION
				' The stage number is saved to setting 6 at once, so it is stored even if the test
				' is not finished.
				gintProductionTest = 1
				gauIni(6).Val = CStr(gintProductionTest)
				Call app_IniWriteVal(6)
				pagP = gPagp
				PagReturn = app_GotoPag(PAG.KEYPAD)
			
			Case PAG.KEYPAD
				PagReturn = app_GotoPag(PAG.T10)
				
			Case PAG.T10
				PagReturn = app_GotoPag(PAG.UL0)
			
			
			Case PAG.UL0
                ' With oil-in disabled, T20, T30 and T40 are skipped.
                If gblnOilInEnable = True Then
                    PagReturn = app_GotoPag(PAG.T20)
                Else
                    PagReturn = app_GotoPag(PAG.SERVICEDISPLAY)
                End If
                
			Case PAG.T20
				PagReturn = app_GotoPag(PAG.T30)
				
			Case PAG.T30
				PagReturn = app_GotoPag(PAG.T40)
				
			Case PAG.T40
				PagReturn = app_GotoPag(PAG.SERVICEDISPLAY)
				
			Case PAG.SERVICEDISPLAY
				PagReturn = app_GotoPag(pagP)
				
		End Select
		
		' On abort the flow returns to the starting page, clears both abort flags, resets the
		' stage to 0 and restores setting 6 to its default.
		If gblnAbortUser = True Or gblnAbortProc = True Then
			PagReturn = app_GotoPag(pagP)
			gblnAbortUser = False
			gblnAbortProc = False
			gintProductionTest = 0
			gauIni(6).Val = gauIni(6).ValDef
			Call app_IniWriteVal(6)
		End If
		
		Call app_StartPag(gPag, -1, PagReturn)
		
	End Sub
	
End Module
