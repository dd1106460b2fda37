''' <summary>
''' Shows the device serial number, gstrSerialNumber_display, in a value field labelled "#SN" under
''' a title, with only an Esc button. uSerialN_Automa is re-entered by callers with a mode and steps
''' through init, LAYOUT, USERINPUT and done. LAYOUT goes straight to USERINPUT because there is
''' nothing to load or check. Esc sends control back to gPagp; the page creates no controls outside
''' gCtl, so done has nothing of its own to dispose.
''' </summary>
Module uSerialN

    Private Enum STS
        init
        LAYOUT
        USERINPUT
        done
    End Enum

    ''' <summary>
    ''' Indices into gCtl.Ctl; BTNESC's value is also the key code USERINPUT reacts to.
    ''' </summary>
    Private Enum CTL
        LBLTITLE
        LBLSNDES
        TXTSN
        BTNESC
        last
    End Enum

    Private intSts As STS
    Private str As String

    Private Function CtlSetup() As Integer

        ' The highest control index, here 3 for four controls.
        app_InitCtls(CTL.last - 1)

        With gCtl.Ctl(CTL.LBLTITLE)
            .Text = lng_Gets(IDS.Numero_di_serie)
            app_LayoutAndSetCtl(CTL.LBLTITLE, CTLLAYOUTTYPE.MSG, 10, 38, -1, 35, BTNHORMAP.last, CODCOLOR.BLUE, -1)
        End With


        With gCtl.Ctl(CTL.TXTSN)
            .Text = gstrSerialNumber_display
            app_LayoutAndSetCtl(CTL.TXTSN, CTLLAYOUTTYPE.VAL, 100, 100, 150, , , , 10)
        End With


        With gCtl.Ctl(CTL.LBLSNDES)
            .Text = "#SN"
            app_LayoutAndSetCtl(CTL.LBLSNDES, CTLLAYOUTTYPE.DES, 3, 100, 90)
        End With


        With gCtl.Ctl(CTL.BTNESC)
            .Text = lng_Gets(IDS.Esc)
            app_LayoutAndSetCtl(CTL.BTNESC, CTLLAYOUTTYPE.BTNH, , , , , _
            BTNHORMAP.ESC)
        End With

        fMain.SuspendLayout()

        ' All four controls are made visible and added while form layout is suspended.
        For cnt As CTL = 0 To CTL.last - 1
            gCtl.Ctl(cnt).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(cnt).ctl)
        Next

        fMain.ResumeLayout(False)

    End Function


    ''' <summary>
    ''' INIT restarts at init, SETSTS forces the state from intParam, KEY delivers a key code; any
    ''' other mode reruns the current state.
    ''' </summary>
    Sub uSerialN_Automa(Optional ByVal intMode As Integer = AUTOMA_MODE.OUT2IN_TRIGGER, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)

        Static intStsOld As Integer = AUTOMA_OLDSTS.excp
        Dim blnContinue As Boolean
        Dim intLine As Integer
        Dim intMsg As IOMSG
        Dim pagNext As PAG = PAG.init
        Dim intKey As Integer = -1

        intMsg = -1
        intLine = -1
        '
        '--- Input from Pag
        If intMode = AUTOMA_MODE.OUT2IN_INIT Then
            intSts = STS.init
        End If
        If intMode = AUTOMA_MODE.OUT2IN_SETSTS Then
            intSts = intParam
        End If
        If intMode = AUTOMA_MODE.OUT2IN_KEY Then
            intKey = intParam
        End If
        If intMode = AUTOMA_MODE.IO2APP_MSG Then
            intMsg = intParam
            intLine = intOption
        End If
' States that set blnContinue run on in the same call; intKey is cleared first so a key is not
' handled twice.
stp:
        blnContinue = False
        Application.DoEvents()

        If intSts <> intStsOld Then
            intStsOld = intSts
            io_DebugString("   #app STS: " & intSts.ToString)
        End If

        Select Case intSts

            Case STS.init
                app_TogliControlli(fMain)

                blnContinue = True
                intSts = STS.LAYOUT

            Case STS.LAYOUT

                CtlSetup()

                gblnOnChangePag = False

                intSts = STS.USERINPUT

            Case STS.USERINPUT

                ' Keys reach this point only after LAYOUT has finished; an open message box
                ' consumes the key and the state is kept.
                If intKey > -1 Then

                    If gblnMsgBoxView = True Then
                        app_MsgBox()

                        Exit Sub
                    End If


                    Select Case intKey

                        Case CTL.BTNESC

                            blnContinue = True
                            intSts = STS.done
                            pagNext = app_GotoPag(gPagp)

                    End Select

                End If

            ' intStsOld is reset so the next entry logs its first state again, then the next page
            ' starts.
            Case STS.done

                blnContinue = False

                If gblnMsgBoxView = True Then
                    app_MsgBox()
                End If

                If gblnPrgBarView = True Then
                    app_ProgressBar(False, PROGRESSTYP.SETUP)
                End If

                intSts = AUTOMA_EXIT
                intStsOld = AUTOMA_OLDSTS.excp
                app_StartPag(gPag, , pagNext)

        End Select

        If blnContinue = True Then
            intKey = -1
            GoTo stp
        End If

    End Sub

End Module
