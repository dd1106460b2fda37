' Runs production test stage 2. It records stage 2 in setting 6, shows TT0 and then S50, then
' requests the stage-2 shutdown and goes to STBY.
Option Strict Off
Option Explicit On

Module wwProductionTest2
	
	Private pagP As PAG
	
	Public Sub wwProductionTest2_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
		Dim PagReturn As Integer
		
		Application.DoEvents()
		
		Select Case gPagp
			
			Case PAG.STBY, PAG.MENUPRODUCTION
				gintProductionTest = 2
				gauIni(6).Val = CStr(gintProductionTest)
				Call app_IniWriteVal(6)
				pagP = gPagp
				PagReturn = app_GotoPag(PAG.TT0)
				
			Case PAG.TT0
				PagReturn = app_GotoPag(PAG.S50)
				
			Case PAG.S50
				' gShutDown is set before STBY is chosen.
				gShutDown = SHUTDOWN.PRODUCTIONTEST2
				PagReturn = app_GotoPag(PAG.STBY)
				
		End Select
		
		' On abort the stored stage falls back to 1, not 0, so stage 1 is what remains recorded.
		If gblnAbortUser = True Or gblnAbortProc = True Then
			PagReturn = app_GotoPag(pagP)
			gblnAbortUser = False
			gblnAbortProc = False
			gintProductionTest = 1
			gauIni(6).Val = CStr(gintProductionTest)
			Call app_IniWriteVal(6)
		End If
		
		Call app_StartPag(gPag, -1, PagReturn)
		
	End Sub
	
End Module
