' Runs the diagnostics flow from the functions menu. It goes through IUP, or the database pages
' when browsing is requested, then U22, and ends back on the page it started from. That page is
' held in pagP.
Option Strict Off
Option Explicit On
Module wwDiagnosi
	''' <summary>
	''' pagP is set when the flow starts and keeps its value between calls, so later steps can
	''' return to the starting page.
	''' </summary>
	Private pagP As PAG
	
	Public Sub wwDiagnosi_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
		' PagReturn is not initialised, so it is 0 when gPagp matches no case.
		Dim PagReturn As Integer
		
        Application.DoEvents()

        Select Case gPagp
            Case PAG.MENUFUNCTIONS
                pagP = gPagp
                PagReturn = app_GotoPag(PAG.IUP)


            Case PAG.IUP
                If gblnBrowseDbRequest = True Then
                    gPagReturn = PAG.DIAGNOSI
                    PagReturn = app_GotoPag(PAG.MENUDBASE)
                ElseIf gblnAbortUser = True Then
                    PagReturn = app_GotoPag(pagP)
                Else
                    PagReturn = app_GotoPag(PAG.U22)
                End If


            Case PAG.D11, PAG.D21, PAG.MENUDBASE
                gblnBrowseDbRequest = False
                gPagReturn = PAG.init
                PagReturn = app_GotoPag(PAG.IUP)

            Case PAG.U22
                PagReturn = app_GotoPag(pagP)

        End Select
		
		Call app_StartPag(gPag, -1, PagReturn)
		
	End Sub
	
End Module
