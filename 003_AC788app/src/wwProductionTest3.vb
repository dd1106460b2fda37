' Runs production test stage 3, a recovery run. It records stage 3, opens SERVICEDISPLAY, sets the
' trial mode to recovery, then goes through R00 and AIR. When AIR completes, it clears the stored
' stage and calls app_SetShipMode before returning to the starting page.
Option Strict Off
Option Explicit On

Module wwProductionTest3
    Private pagP As PAG

    Public Sub wwProductionTest3_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        Dim PagReturn As Integer
        Static str As String

        Application.DoEvents()

        Select Case gPagp
            Case PAG.STBY, PAG.MENUPRODUCTION
                'Start the Recovery
                gintProductionTest = 3

                gauIni(6).Val = CStr(gintProductionTest)
                Call app_IniWriteVal(6)

                pagP = gPagp

                PagReturn = app_GotoPag(PAG.SERVICEDISPLAY)

            Case PAG.SERVICEDISPLAY
                ' The recovery trial mode is set before R00 opens.
                gModeTrial = GIDTRIAL.RECOVERY

                PagReturn = app_GotoPag(PAG.R00)


            Case PAG.R00
                PagReturn = app_GotoPag(PAG.AIR)

            ' Completion clears the boot flag and resets setting 6 to its default before ship mode
            ' is set.
            Case PAG.AIR
                'restore the proper software to start the firmware
                PagReturn = app_GotoPag(pagP)
                gblnProductionTestOnBoot = False

                gintProductionTest = 0
                gauIni(6).Val = gauIni(6).ValDef
                Call app_IniWriteVal(6)

                Call app_SetShipMode()

        End Select

        ' On abort the stored stage falls back to 2, one step before this stage.
        If gblnAbortUser = True Or gblnAbortProc = True Then
            PagReturn = app_GotoPag(pagP)
            gblnAbortUser = False
            gblnAbortProc = False
            gintProductionTest = 2
            gauIni(6).Val = CStr(gintProductionTest)
            Call app_IniWriteVal(6)
        End If

        Call app_StartPag(gPag, -1, PagReturn)

    End Sub

End Module
