' Walks the install pages I10, I30 and I20 in turn, then returns to the page stored in pagP when
' the flow began. An abort also returns there.
Option Strict Off
Option Explicit On

Module wwInstall
	''' <summary>
	''' pagP is set from gPagp only at the start, on STBY or MENUSERVICE.
	''' </summary>
	Private pagP As PAG
	
	Public Sub wwInstall_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
		Dim PagReturn As Integer
		Static str As String
		
		Application.DoEvents()
		Select Case gPagp
			
			Case PAG.STBY, PAG.MENUSERVICE
				pagP = gPagp
				PagReturn = app_GotoPag(PAG.I10)
				
			Case PAG.I10
				PagReturn = app_GotoPag(PAG.I30)
				
			Case PAG.I30
				PagReturn = app_GotoPag(PAG.I20)
				
			Case PAG.I20
				PagReturn = app_GotoPag(pagP)
				
		End Select
		
		' An abort replaces the chosen page with the starting page. The abort flags are not
		' cleared here.
		If gblnAbortUser = True Or gblnAbortProc = True Then
			PagReturn = app_GotoPag(pagP)
		End If
		
		Call app_StartPag(gPag, -1, PagReturn)
		
	End Sub
	
End Module
