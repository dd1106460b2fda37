' Runs the operator screens that link this unit to a PelveBex server. It connects and registers
' task types, then lets the operator start an existing AC task or create one from an open job
' card. The operator then picks a procedure, and when the procedure ends the module patches task
' data, posts the report files and finishes the task. uPelveBex_Automa is the only public entry:
' each call sets a state or a key code, then loops through states until one waits for input.
' Module fields carry data between calls. The fetch functions fill parallel lists indexed by
' lstM.SelectedIndex, and that row must stay selected until completion or cancel, because
' starting, reporting, finishing and cancelling all read it. The global flags
' gblnPelveBexProcedurePDF, Completed and Canceled connect the module to the procedure pages it
' jumps to through app_GotoPag.
Imports CodeBetter.Json
Imports System.Drawing.Imaging
Imports System.Threading

Module uPelveBex

    ''' <summary>
    ''' Slot indices into gCtl.Ctl for the main menu and list screens. PICn is always BTNn + 3,
    ''' BTNESC is 6 and BTNOK is 7. Key codes compared with plain numbers in uPelveBex_Automa depend on
    ''' these values.
    ''' </summary>
    Private Enum CTL
        BTN0
        BTN1
        BTN2
        PIC0
        PIC1
        PIC2
        BTNESC
        BTNOK
        LBLTITLE
        last
    End Enum

    ''' <summary>
    ''' Slot indices for the procedure menu: five buttons BTN0 to BTN4, pictures at BTNn + 5, BTNESC
    ''' = 10 and BTNOK = 11. SELECTPROCEDURE_USERINPUT compares raw key codes 0 to 4 and 10 against
    ''' these positions, and CtlSetupSelectProcedure lays out pictures at i + 5. Inserting a member
    ''' would break both.
    ''' </summary>
    Private Enum CTL_SELECT
        BTN0
        BTN1
        BTN2
        BTN3
        BTN4
        PIC0
        PIC1
        PIC2
        PIC3
        PIC4
        BTNESC
        BTNOK
        LBLTITLE
        last
    End Enum

    ''' <summary>
    ''' YES = 0 and NO = 1. mkMessageBoxYN maps a Yes reply to YES. CheckTecDocType also returns
    ''' these members, and SELECTPROCEDURE_RESULT tests that result against plain 0 and 1, so 0
    ''' there means the selected entry carries TecDoc keys.
    ''' </summary>
    Private Enum ACTIONS
        YES
        NO
    End Enum

    ''' <summary>
    ''' Chooses which list control MakeListBox builds. SELECT_TASK and CREATE_TASK both rebuild
    ''' lstM, and TECDOCTYPE builds lstMTecDocs.
    ''' </summary>
    Private Enum LISTBOX_MODE
        TECDOCTYPE
        SELECT_TASK
        CREATE_TASK
    End Enum

    ''' <summary>
    ''' States of uPelveBex_Automa. With AUTOMA.GOTOSTS the caller's raw intParam is assigned to
    ''' intSts as is, so the numeric order of these members is part of what callers rely on.
    ''' </summary>
    Private Enum STS
        init
        LAYOUT
        CONNECT_TRY
        CONNECT_RESULT
        DISCONNECT_TRY
        DISCONNECT_RESULT
        USERINPUT_MAIN
        SELECTTASK_INIT
        SELECTTASK_RESULT
        SELECTTASK_USERINPUT
        CREATETASK_INIT
        CREATETASK_RESULT
        CREATETASK_USERINPUT
        SELECTPROCEDURE_INIT
        SELECTPROCEDURE_LAYOUT
        SELECTPROCEDURE_RESULT
        SELECTPROCEDURE_USERINPUT
        SELECTPROCEDURE_COMPLETED
        SELECTPROCEDURE_COMPLETED_USERINPUT
        SELECTPROCEDURE_COMPLETED_DONE
        SELECTPROCEDURE_CANCELED
        done
    End Enum

    ''' <summary>
    ''' Results of the two task-start functions. ZERO means the task is ACTIVE. The _YES and _NO
    ''' pairs record the operator's answer to the retry prompt. PelveBex_StartSelectACTask returns a
    ''' plain 1 when TaskStart yields Nothing, and 1 equals ERR_ADD_NEW_ACTASK here.
    ''' </summary>
    Private Enum STARTACTASK_RETURNS
        ZERO = 0
        ERR_ADD_NEW_ACTASK
        ERR_START_TASK
        ERR_CORE_TASK_NOT_STARTED_YES
        ERR_CORE_TASK_NOT_STARTED_NO
        ERR_CREATION_NEW_TASK_YES
        ERR_CREATION_NEW_TASK_NO
    End Enum

    ''' <summary>
    ''' Values run from ZERO = 0 to ERR_GET_WORKSHOP = 7. Pelvebex_ProcedureCompleted compares raw
    ''' results against 6 and 7, so the order must not change.
    ''' </summary>
    Private Enum PROCEDURECOMPLETED_RETURNS
        ZERO = 0
        NOT_SEND
        ERR_SEND_REPORT_YES
        ERR_SEND_REPORT_NO
        ERR_IMPOSSIBLE_CONCLUDE_TASK_YES
        ERR_IMPOSSIBLE_CONCLUDE_TASK_NO
        ERR_PDF_CREATION
        ERR_GET_WORKSHOP
    End Enum

    ''' <summary>
    ''' Current state, kept between calls. STS.done sets it to app_DEFAULT, so a later call that
    ''' gives no state falls into the empty app_DEFAULT case until INIT or GOTOSTS sets a real one.
    ''' </summary>
    Private intSts As STS
    ''' <summary>
    ''' Highest button index laid out by CtlSetup and CtlSetupSelectProcedure, because their loops
    ''' run For i = 0 To intNumVoci. A value of 2 gives three buttons and 4 gives five.
    ''' </summary>
    Private intNumVoci As Integer
    ''' <summary>
    ''' Tasks returned by GetAvailableAcTask. After FINISHED entries are removed it stays aligned
    ''' with audtCoWotask and tecDocTypes, so one lstM.SelectedIndex addresses all three lists.
    ''' </summary>
    Dim selectTasks As List(Of PelveBexTask)
    ''' <summary>
    ''' Open job cards from GetAllOpenJobCards, aligned index by index with audtPelveBexJobCard and
    ''' tecDocTypes. PelveBex_StartNewACTask passes the selected entry to AddNewAcTask.
    ''' </summary>
    Dim listJobCards As List(Of PelveBexJobcard)
    ''' <summary>
    ''' Task used after start. On the select path it is the object TaskStart returned in state
    ''' ACTIVE. On the create path it is the object AddNewAcTask returned. Completion patches, the
    ''' create-path TaskCancel and DeleteTask all act on it.
    ''' </summary>
    Dim startedTask As PelveBexTask
    Dim strTaskSelected As String
    Dim strJobCardSelected As String
    ''' <summary>
    ''' Task list control. MakeListBox replaces it with a new instance each time a select or create
    ''' list screen is built.
    ''' </summary>
    Private lstM As clsLstMobile
    Private lstMTecDocs As clsLstMobile
    ''' <summary>
    ''' Rows shown in lstM. Element 0 with intdat = -1 marks an empty list, and the OK handlers test
    ''' that marker before indexing any of the parallel lists.
    ''' </summary>
    Dim aulstMdata() As UDT_LSTCOLITEM
    Private audtCoWotask As List(Of UDT_COWOTASK)
    Private audtPelveBexJobCard As List(Of UDT_COWOJOBCARD)
    Dim report As PelveBexReport
    ''' <summary>
    ''' Set after a failed connection so the next STS.LAYOUT goes to the main menu instead of
    ''' retrying. It is cleared by the settings key and by a successful disconnect, which makes the
    ''' next visit try again.
    ''' </summary>
    Dim blnTentativo As Boolean = False
    ''' <summary>
    ''' blnCreateTask and blnSelectTask record which path started the current task. Completion,
    ''' report generation, cancel and CheckTecDocType use them to decide which list, id and task to
    ''' read.
    ''' </summary>
    Dim blnCreateTask As Boolean = False
    Dim blnSelectTask As Boolean = False
    Dim blnRunProcedure As Boolean = False
    ''' <summary>
    ''' The retry flags are cleared on STS.init and set by Pelvebex_ProcedureCompleted from the
    ''' operator's Yes/No answer.
    ''' </summary>
    Dim blnRetrySendReport As Boolean = False
    Dim blnRetryConcludeTask As Boolean = False
    Dim workshop As PelveBexWorkshop
    ''' <summary>
    ''' Task type chosen by the procedure button. Pelvebex_ProcedureCompleted sends it with
    ''' EditTaskType before finishing the task.
    ''' </summary>
    Dim gAcTaskType As PelveBexServer.TaskType

    ''' <summary>
    ''' Flat string copy of one server task, used to fill list rows, gvehicleData and the report.
    ''' jobcard is kept so the FINISHED filter can read its state. strId stays empty until
    ''' PelveBex_StartSelectACTask stores the id of the task it started, and report posting uses
    ''' that id.
    ''' </summary>
    Class UDT_COWOTASK
        Public strId As String
        Public strVin As String
        Public strMileage As String
        Public strTarga As String
        Public strMarca As String
        Public strModello As String
        Public strModello1 As String
        Public strAzienda As String
        Public strNome As String
        Public strCognome As String
        Public strIndirizzo As String
        Public strTelefono As String
        Public strCellulare As String
        Public strCity As String
        Public strCap As String
        Public strEmail As String
        Public strDate As String
        Public jobcard As PelveBexJobcard
    End Class

    ''' <summary>
    ''' Flat copy of one open job card. Besides the customer and vehicle strings it keeps
    ''' strVehicleId, which becomes gvehicleData.id. strId is filled only after AddNewAcTask returns
    ''' a task in state NEW, and report posting on the create path uses it.
    ''' </summary>
    Class UDT_COWOJOBCARD
        Public strId As String
        Public strVin As String
        Public strMileage As String
        Public strTarga As String
        Public strMarca As String
        Public strModello As String
        Public strModello1 As String
        Public strAzienda As String
        Public strNome As String
        Public strCognome As String
        Public strIndirizzo As String
        Public strTelefono As String
        Public strCellulare As String
        Public strCity As String
        Public strCap As String
        Public strEmail As String
        Public strDate As String
        Public strVehicleId As String
    End Class

    ''' <summary>
    ''' Last answer from mkMessageBoxYN, read right after each prompt to pick the _YES or _NO return
    ''' code.
    ''' </summary>
    Dim action As ACTIONS
    Dim str As String
    ''' <summary>
    ''' Result handed from a work state to the next state in the same loop. It holds a fetch result,
    ''' a start result, CheckTecDocType's answer or a completion code, depending on the state.
    ''' </summary>
    Dim intResult As Int32
    ''' <summary>
    ''' Server error text that the _RESULT states and the Errore message boxes show as detail. Only
    ''' failing calls write it, so at other times it can hold text from an earlier failure.
    ''' </summary>
    Dim msgError As String
    ''' <summary>
    ''' One string array of TecDoc keys per list row. A row with no vehicle or no keys gets a
    ''' one-element array holding "", so CheckTecDocType and SELECTPROCEDURE_RESULT can always read
    ''' element 0.
    ''' </summary>
    Dim tecDocTypes As List(Of String())

    ''' <summary>
    ''' Builds the main menu: three buttons (select task, create task, settings) with their
    ''' pictures, a title and ESC. OK is added and then hidden. The first two buttons are enabled
    ''' only while gPelvebex reports a connection, and CONNECT_RESULT enables them after a
    ''' successful connect.
    ''' </summary>
    Private Function CtlSetup() As Int32
        Dim intTop As Int32
        Dim intHDimC As Int32
        Dim intVDimC As Int32
        Dim intMrgCx As Int32
        Dim intMrgCy As Int32
        Dim intMrgSup As Int32
        Dim intMrgInf As Int32
        Dim intDimOK As Int32
        Dim i As Int32
        Dim intDeltaTopC As Int32
        Dim intOffsetV As Int32

        'vertiamo come vndranno posizionati 2 o 3 tasti uno sotto l'altro
        intMrgSup = 35
        intMrgInf = 150
        ' Row pitch for the stacked buttons: (150 - 35) \ 3 = 38.
        intHDimC = (intMrgInf - intMrgSup) \ 3
        intVDimC = 27
        intDimOK = 120

        'attiviamo i controlli che ci servono
        app_InitCtls(CTL.LBLTITLE)

        ' With intNumVoci = 2 both conditions below hold: intMrgCy becomes 240, intDeltaTopC
        ' becomes 20 and intMrgCx becomes 50.
        intNumVoci = 2
        intDeltaTopC = 0
        intMrgCx = 10
        intDimOK = 120
        intMrgCy = 120
        'se vanno su 2 righe incrmentiamo l'altezza del tasto
        If intNumVoci < 5 Then
            intMrgCy = 2 * intMrgCy
            intDeltaTopC = 20
            If intNumVoci < 3 Then
                intMrgCx = 50
            End If
        End If

        'definiamo i controlli
        i = CTL.BTN0
        gCtl.Ctl(i).Text = lng_Gets(IDS.Select_Available_AC_Task)

        i = i + 1
        gCtl.Ctl(i).Text = lng_Gets(IDS.Create_New_AC_Task)

        i = i + 1
        gCtl.Ctl(i).Text = lng_Gets(IDS.Settings)

        i = CTL.LBLTITLE
        gCtl.Ctl(i).Text = lng_Gets(IDS.CoRe_Main_Menu)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, 10, 42, app_DEFAULT, 45,
                            BTNHORMAP.last, CODCOLOR.BLUE)

        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH,
                                        app_DEFAULT, app_DEFAULT, app_DEFAULT, app_DEFAULT,
                                        BTNHORMAP.OK, CODCOLOR.BLACK)

        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH,
                                        app_DEFAULT, app_DEFAULT, app_DEFAULT, app_DEFAULT,
                                        BTNHORMAP.ESC, CODCOLOR.BLACK)
        'a seconda del numero di voci distribuite i controlli
        For i = 0 To intNumVoci
            ' Worked example for i = 1. i \ 3 = 0, so intTop is 30 and the button gets 60.
            ' intOffsetV is 35 + 1 * 38 = 73, so the second value is 50 + 73 = 123. The picture in
            ' slot 4 gets 20 + 5 = 25 and the same 123. For i = 2 the offset grows to 111, giving
            ' 161.
            intTop = 30 + (30 + intDimOK) * (i \ 3)
            intOffsetV = intMrgSup + (i Mod 3) * intHDimC
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNV,
                                30 + intTop,
                                intMrgCx + intOffsetV,
                                intMrgCy,
                                intVDimC)

            intTop = 5 + (30 + intDimOK) * (i \ 3)
            app_LayoutAndSetCtl(i + 3, CTLLAYOUTTYPE.BTNVPIC,
                                    intDeltaTopC + intTop,
                                    intMrgCx + intOffsetV,
                                    27, 27)

        Next

        fMain.SuspendLayout()
        'abilita solo quelli che ci servono + BTNESC
        For i = CTL.BTN0 To CTL.BTNOK

            fMain.Controls.Add(gCtl.Ctl(i).ctl)
            gCtl.Ctl(i).ctl.Visible = True

        Next

        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
        fMain.Controls.Add(gCtl.Ctl(CTL.LBLTITLE).ctl)
        gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

        'se non gPelvebexConnected disabilita i pulsanti
        If gPelvebex Is Nothing OrElse Not gPelvebex.IsConnected() Then
            gCtl.Ctl(CTL.BTN0).ctl.Enabled = False
            gCtl.Ctl(CTL.BTN1).ctl.Enabled = False
        Else
            gCtl.Ctl(CTL.BTN0).ctl.Enabled = True
            gCtl.Ctl(CTL.BTN1).ctl.Enabled = True
        End If
        fMain.ResumeLayout(False)

    End Function

    ''' <summary>
    ''' Builds the screen that lists available tasks: title, OK, ESC and a new lstM. ESC and OK
    ''' start disabled, and SELECTTASK_RESULT enables them once the fetch has filled the list.
    ''' </summary>
    Private Function CtlSetupSelectAvailableTask() As Int32
        Dim i As Int32
        'attiviamo i controlli che ci servono
        app_InitCtls(CTL.LBLTITLE)

        i = CTL.LBLTITLE
        gCtl.Ctl(i).Text = lng_Gets(IDS.Select_Available_AC_Job_Cards)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, 10, 35, app_DEFAULT, 25,
                            BTNHORMAP.last, CODCOLOR.BLUE)


        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH,
                                        app_DEFAULT, app_DEFAULT, app_DEFAULT, app_DEFAULT,
                                        BTNHORMAP.OK, CODCOLOR.BLACK)

        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH,
                                        app_DEFAULT, app_DEFAULT, app_DEFAULT, app_DEFAULT,
                                        BTNHORMAP.ESC, CODCOLOR.BLACK)

        'make listbox here for setup
        MakeListBox(LISTBOX_MODE.SELECT_TASK)
        fMain.Controls.Add(lstM)

        fMain.SuspendLayout()
        'abilita solo quelli che ci servono + BTNESC
        fMain.Controls.Add(gCtl.Ctl(CTL.LBLTITLE).ctl)
        fMain.Controls.Add(gCtl.Ctl(CTL.BTNESC).ctl)
        fMain.Controls.Add(gCtl.Ctl(CTL.BTNOK).ctl)
        gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
        gCtl.Ctl(CTL.BTNESC).ctl.Enabled = False
        gCtl.Ctl(CTL.BTNOK).ctl.Enabled = False
        fMain.ResumeLayout(False)
    End Function

    ''' <summary>
    ''' Same layout as the available-task screen, but titled for job cards. CREATETASK_RESULT
    ''' enables OK only when at least one job card came back.
    ''' </summary>
    Private Function CtlSetupCreateNewTask() As Int32
        Dim i As Int32
        'attiviamo i controlli che ci servono
        app_InitCtls(CTL.LBLTITLE)

        i = CTL.LBLTITLE
        gCtl.Ctl(i).Text = lng_Gets(IDS.List_of_Available_Job_Cards)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, 10, 35, app_DEFAULT, 25,
                            BTNHORMAP.last, CODCOLOR.BLUE)

        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH,
                                        app_DEFAULT, app_DEFAULT, app_DEFAULT, app_DEFAULT,
                                        BTNHORMAP.OK, CODCOLOR.BLACK)

        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH,
                                        app_DEFAULT, app_DEFAULT, app_DEFAULT, app_DEFAULT,
                                        BTNHORMAP.ESC, CODCOLOR.BLACK)

        'make listbox here for setup
        MakeListBox(LISTBOX_MODE.CREATE_TASK)
        fMain.Controls.Add(lstM)

        fMain.SuspendLayout()
        'abilita solo quelli che ci servono + BTNESC
        fMain.Controls.Add(gCtl.Ctl(CTL.LBLTITLE).ctl)
        fMain.Controls.Add(gCtl.Ctl(CTL.BTNESC).ctl)
        fMain.Controls.Add(gCtl.Ctl(CTL.BTNOK).ctl)
        gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
        gCtl.Ctl(CTL.BTNESC).ctl.Enabled = False
        gCtl.Ctl(CTL.BTNOK).ctl.Enabled = False
        fMain.ResumeLayout(False)
    End Function

    ''' <summary>
    ''' Builds the procedure menu with CTL_SELECT indices: five procedure buttons with small
    ''' pictures, a title, ESC (OK is hidden) and a logo image loaded from App.strPath. Which
    ''' procedure runs is decided only by the key code in SELECTPROCEDURE_USERINPUT.
    ''' </summary>
    Private Function CtlSetupSelectProcedure() As Int32
        Dim intTop As Int32
        Dim intHDimC As Int32
        Dim intVDimC As Int32
        Dim intMrgCx As Int32
        Dim intMrgCy As Int32
        Dim intMrgSup As Int32
        Dim intMrgInf As Int32
        Dim intDimOK As Int32
        Dim i As Int32
        Dim intDeltaTopC As Int32
        Dim intOffsetV As Int32

        'vertiamo come vndranno posizionati i tasti uno sotto l'altro
        intMrgSup = 50
        intMrgInf = 185
        ' Row pitch for five buttons: (185 - 50) \ 5 = 27.
        intHDimC = (intMrgInf - intMrgSup) \ 5
        intVDimC = 25
        intDimOK = 120

        'attiviamo i controlli che ci servono
        app_InitCtls(CTL_SELECT.LBLTITLE)

        ' intNumVoci = 4 passes the first test (intMrgCy becomes 240, intDeltaTopC becomes 20) but
        ' not the second, so intMrgCx stays 10.
        intNumVoci = 4
        intDeltaTopC = 0
        intMrgCx = 10
        intDimOK = 120
        intMrgCy = 120
        'se vanno su 2 righe incrmentiamo l'altezza del tasto
        If intNumVoci < 5 Then
            intMrgCy = 2 * intMrgCy
            intDeltaTopC = 20
            If intNumVoci < 3 Then
                intMrgCx = 50
            End If
        End If

        'definiamo i controlli
        i = CTL_SELECT.BTN0
        gCtl.Ctl(i).Text = lng_Gets(IDS.Automatica)

        i = i + 1
        gCtl.Ctl(i).Text = lng_Gets(IDS.Carica)

        i = i + 1
        gCtl.Ctl(i).Text = lng_Gets(IDS.Recupero)

        i = i + 1
        gCtl.Ctl(i).Text = lng_Gets(IDS.Vuoto)

        i = i + 1
        gCtl.Ctl(i).Text = lng_Gets(IDS.Flushing)

        i = CTL_SELECT.LBLTITLE
        gCtl.Ctl(i).Text = lng_Gets(IDS.Select_Procedure_to_Run)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, 10, 35, app_DEFAULT, 25,
                            BTNHORMAP.last, CODCOLOR.BLUE)

        i = CTL_SELECT.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH,
                            app_DEFAULT, app_DEFAULT, app_DEFAULT, app_DEFAULT,
                            BTNHORMAP.OK, CODCOLOR.BLACK)

        i = CTL_SELECT.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH,
                            app_DEFAULT, app_DEFAULT, app_DEFAULT, app_DEFAULT,
                            BTNHORMAP.ESC, CODCOLOR.BLACK)
        'a seconda del numero di voci distribuite i controlli
        For i = 0 To intNumVoci
            ' i \ 5 is 0 for every i from 0 to 4, so all five buttons share intTop = 30 and form
            ' one column. For i = 4 the offset is 50 + 4 * 27 = 158, giving 168. Each picture goes
            ' in slot i + 5.
            intTop = 30 + (30 + intDimOK) * (i \ 5)
            intOffsetV = intMrgSup + (i Mod 5) * intHDimC
            app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNV,
                                30 + intTop,
                                intMrgCx + intOffsetV,
                                intMrgCy,
                                intVDimC)
            'Direzione verticale: 1 colonna x 5 righe
            intTop = 5 + (30 + intDimOK) * (i \ 5)
            app_LayoutAndSetCtl(i + 5, CTLLAYOUTTYPE.BTNVPICMINI,
                                    intDeltaTopC + intTop,
                                    intMrgCx + intOffsetV,
                                    25, 25)

        Next

        fMain.SuspendLayout()

        ' The logo is a plain PictureBox added straight to fMain. It is not a gCtl slot, so the
        ' slot loops and Enabled and Visible settings below do not touch it.
        Dim cogo As New PictureBox
        cogo.Width = 24
        cogo.Height = 24
        cogo.Image = ce_GetBitmapFromFile(App.strPath & "logoIXTEVIO.bmp")
        cogo.Left = 30
        cogo.Top = 10
        cogo.SizeMode = PictureBoxSizeMode.StretchImage
        cogo.Visible = True
        fMain.Controls.Add(cogo)
        'abilita solo quelli che ci servono + BTNESC
        For i = CTL_SELECT.BTN0 To CTL_SELECT.LBLTITLE
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
            gCtl.Ctl(i).ctl.Visible = True
        Next

        gCtl.Ctl(CTL_SELECT.BTNOK).ctl.Visible = False
        fMain.ResumeLayout(False)
    End Function

    Private Function CtlSetupSelectProcedure_MoreTecDoc() As Int32
        Dim i As Int32
        'attiviamo i controlli che ci servono
        app_InitCtls(CTL.LBLTITLE)

        i = CTL.LBLTITLE
        gCtl.Ctl(i).Text = lng_Gets(IDS.Select_one_of_this_TecDoc)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, 10, 35, app_DEFAULT, 25,
                            BTNHORMAP.last, CODCOLOR.BLUE)

        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH,
                            app_DEFAULT, app_DEFAULT, app_DEFAULT, app_DEFAULT,
                            BTNHORMAP.OK, CODCOLOR.BLACK)

        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH,
                            app_DEFAULT, app_DEFAULT, app_DEFAULT, app_DEFAULT,
                            BTNHORMAP.ESC, CODCOLOR.BLACK)

        'make listbox here for setup
        MakeListBox(LISTBOX_MODE.TECDOCTYPE)
        fMain.Controls.Add(lstMTecDocs)

        fMain.SuspendLayout()
        'abilita solo quelli che ci servono + BTNESC
        fMain.Controls.Add(gCtl.Ctl(CTL.LBLTITLE).ctl)
        fMain.Controls.Add(gCtl.Ctl(CTL.BTNESC).ctl)
        fMain.Controls.Add(gCtl.Ctl(CTL.BTNOK).ctl)
        gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
        gCtl.Ctl(CTL.BTNESC).ctl.Enabled = False
        gCtl.Ctl(CTL.BTNOK).ctl.Enabled = False
        fMain.ResumeLayout(False)
    End Function

    ''' <summary>
    ''' Single entry for this page. intMode says why it was called: INIT restarts, GOTOSTS jumps to
    ''' the raw state in intParam, KEYPC delivers the pressed slot index, and IOMESSAGE delivers an
    ''' I/O message. Then the loop runs states back to back while each one sets bIterate, and the
    ''' sub returns when a state waits for a key or a flag.
    ''' </summary>
    Public Sub uPelveBex_Automa(Optional ByVal intMode As AUTOMA = AUTOMA.none, _
    Optional ByVal intParam As Int32 = -1, _
    Optional ByVal intOption As Int32 = -1)

        ' Last state written to the debug log, so each state is logged once on entry rather than
        ' on every call. -2 matches no state, and STS.done resets it so the next visit logs again.
        Static scs As Int32 = -2
        Dim intExitCode As PAG = PAG.init
        Dim intKeyPressed As Int32 = -1
        Dim iomsg As IOMSG = -1
        Dim bIterate As Boolean
        Dim intIdxTask As Int32 = -1

        ' Gestione degli eventi con i controlli attivi
        If intMode = AUTOMA.INIT Then
            intSts = STS.init
        End If

        If intMode = AUTOMA.GOTOSTS Then
            intSts = intParam
        End If

        If intMode = AUTOMA.KEYPC Then
            intKeyPressed = intParam
        End If

        If intMode = AUTOMA.IOMESSAGE Then
            ' I/O messages are dropped in these states and the sub returns before the loop runs.
            If intSts = STS.init Or
               intSts = STS.done Or
               intSts = STS.CONNECT_RESULT Or
               intSts = STS.SELECTPROCEDURE_INIT Or
               intSts = STS.SELECTPROCEDURE_RESULT Or
               intSts = STS.SELECTPROCEDURE_USERINPUT Or
               intSts = STS.SELECTPROCEDURE_COMPLETED_DONE Or
               intSts = STS.CREATETASK_INIT Then

                Exit Sub
            Else
                iomsg = intParam
                intIdxTask = intOption
            End If
        End If

        If gblnPelveBexIntroProc Then
            gblnPelveBexIntroProc = False
            bIterate = True
        End If

        ' On return from a procedure page, gblnPelveBexProcedurePDF overrides whatever state the
        ' caller requested and resumes the procedure menu.
        If gblnPelveBexProcedurePDF Then
            bIterate = True
            intSts = STS.SELECTPROCEDURE_INIT
        End If

        ' Each pass handles one state. A state that sets bIterate chains straight to the next one
        ' in the same call. A state that leaves it False ends the call, and the next KEYPC or
        ' GOTOSTS call resumes from intSts. DoEvents on every pass keeps the form painting during
        ' long chains.
        Do
            bIterate = False

            Application.DoEvents()

            If intSts <> scs Then
                scs = intSts
                io_DebugString("   " & "#uPelveBex: " & intSts.ToString, False)
            End If

            Select Case intSts

                ' Clears the screen, loads settings and resets the retry flags and
                ' gblnMoreTecDocType, then creates a fresh vehicle record and report. ggarageData
                ' is created only when missing, so workshop data from an earlier visit is kept.
                ' When a procedure page set the Db or Analisi flag, the next state is the
                ' procedure menu instead of the main menu.
                Case STS.init
                    app_TogliControlli(fMain, False)
                    app_LoadPelveBexSettings()

                    bIterate = True
                    intSts = STS.LAYOUT

                    blnRetryConcludeTask = False
                    blnRetrySendReport = False

                    gblnMoreTecDocType = False

                    ''' prepara variabili da trasferire alla prox pagina
                    If gblnPelveBexProcedureDb = True Or gblnPelveBexAnalisiDb = True Then
                        intSts = STS.SELECTPROCEDURE_INIT
                    End If

                    gvehicleData = New PelveBexReport.Vehicle

                    If ggarageData Is Nothing Then
                        ggarageData = New PelveBexWorkshop
                    End If

                    ' The header object must exist because PelveBex_GenerateReport writes
                    ' header.logoFilename without creating it.
                    report = New PelveBexReport
                    report.header = New PelveBexReport.ReportHeader

                ' Three ways out. With no connection and no failed attempt, show Wait and try to
                ' connect. If already connected, go to CONNECT_RESULT with 0 to reload workshop
                ' data and enable the task buttons. Otherwise wait on the menu with those buttons
                ' left disabled by CtlSetup.
                Case STS.LAYOUT
                    CtlSetup()
                    bIterate = True
                    gblnOnChangePag = False

                    If gPelvebexConnected = False And blnTentativo = False Then
                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Wait))
                        intSts = STS.CONNECT_TRY

                    ElseIf gPelvebex.IsConnected() Then
                        intResult = 0
                        intSts = STS.CONNECT_RESULT
                    Else
                        intSts = STS.USERINPUT_MAIN
                    End If


                ' Builds the server object once from gstrPelveBexConfig and reuses it on later
                ' visits. If task types are not yet registered it registers them, and a failure
                ' sets intResult = 1 with msgError for CONNECT_RESULT.
                Case STS.CONNECT_TRY
                    bIterate = False
                    ' Preset here because the branch where registration succeeds only sets
                    ' intResult and bIterate and relies on this state.
                    intSts = STS.CONNECT_RESULT
                    Dim intPort As Integer = 0
                    Try
                        ' A missing or non-numeric port throws, and the empty Catch leaves intPort
                        ' at 0.
                        intPort = CType(gstrPelveBexConfig(1), Integer)

                    Catch ex As Exception
                    End Try

                    If gPelvebex Is Nothing Then
                        gPelvebex = New PelveBexServer("https", gstrPelveBexConfig(0),
                                               intPort, gstrPelveBexConfig(2), gstrPelveBexConfig(3))
                    End If
                    If gPelvebex Is Nothing Then
                        app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Check_Connection), _
                                   2500)
                        bIterate = True
                        intSts = STS.done
                        intExitCode = app_GotoPag(PAG.STBY)
                    ElseIf gPelvebex IsNot Nothing Then
                        If gPelvebex.IsRegistered = False Then
                            Dim bPelveBexRegister = gPelvebex.RegisterTaskTypes()
                            If bPelveBexRegister = False Then
                                msgError = gPelvebex.GetErrorMessage()
                                gCtl.Ctl(CTL.BTN0).ctl.Enabled = False
                                gCtl.Ctl(CTL.BTN1).ctl.Enabled = False

                                intSts = STS.CONNECT_RESULT
                                intResult = 1
                                bIterate = True
                            Else
                                intResult = 0
                                bIterate = True
                            End If
                        Else
                            intSts = STS.CONNECT_RESULT
                            intResult = 0
                            bIterate = True
                        End If

                    End If

                ' Closes the Wait box first. On success it marks the connection, enables the task
                ' buttons and reads workshop data. On failure it shows the connection error with
                ' msgError, sets blnTentativo so the next layout does not retry by itself, and
                ' returns to the PELVEBEX page.
                Case STS.CONNECT_RESULT
                    app_MsgBox(False, MSGBOXTYP.INFO)

                    If intResult = 0 Then
                        bIterate = True
                        gPelvebexConnected = True
                        gCtl.Ctl(CTL.BTN0).ctl.Enabled = True
                        gCtl.Ctl(CTL.BTN1).ctl.Enabled = True
                        intSts = STS.USERINPUT_MAIN
                        ' Workshop data is read right after a successful connect. Without it the
                        ' module returns to PAG.PELVEBEX instead of the menu.
                        workshop = gPelvebex.GetWorkshopData()
                        If workshop Is Nothing Then
                            msgError = gPelvebex.GetErrorMessage()
                            app_MsgBox(True, MSGBOXTYP.ALARM, gPelvebex.GetErrorMessage, 2500)
                            blnCreateTask = False
                            blnSelectTask = False
                            app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Error_Get_Workshop_Data), 2500)
                            bIterate = True
                            intSts = STS.done
                            intExitCode = app_GotoPag(PAG.PELVEBEX)
                        Else
                            ' Copies field by field into the existing ggarageData instead of
                            ' replacing it, so the object that STS.init created once keeps
                            ' receiving fresh values.
                            ggarageData.company = workshop.company
                            ggarageData.address = workshop.address
                            ggarageData.postalCode = workshop.postalCode
                            ggarageData.city = workshop.city
                            ggarageData.state = workshop.state
                            ggarageData.phone = workshop.phone
                            ggarageData.phoneMobile = workshop.phoneMobile
                            ggarageData.fax = workshop.fax
                            ggarageData.email = workshop.email
                        End If
                    Else
                        ' Gives the alarm box detail text even when no failing call wrote
                        ' msgError.
                        If msgError Is Nothing Then
                            msgError = "uPelveBexAutoma - CONNECT_RESULT - No msgError?"
                        End If
                        app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Errore_connessione), _
                                   3500, True, msgError)
                        blnTentativo = True
                        gPelvebexConnected = False
                        bIterate = True
                        intSts = STS.done
                        intExitCode = app_GotoPag(PAG.PELVEBEX)
                    End If

                ' Shows Wait and sets intResult to 0 without calling the server, so when entered
                ' from here DISCONNECT_RESULT takes its success branch to STBY and clears
                ' blnTentativo.
                Case STS.DISCONNECT_TRY
                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Wait))
                    Application.DoEvents()

                    intResult = 0
                    bIterate = True
                    intSts = STS.DISCONNECT_RESULT

                Case STS.DISCONNECT_RESULT
                    app_MsgBox(False, MSGBOXTYP.INFO)

                    If intResult = 0 Then
                        blnTentativo = False
                        bIterate = True
                        intSts = STS.done
                        intExitCode = app_GotoPag(PAG.STBY)
                    Else
                        app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Errore_connessione), _
                                   3500, True, msgError)
                        blnTentativo = True
                        bIterate = True
                        intSts = STS.done
                        intExitCode = app_GotoPag(PAG.PELVEBEX)
                    End If

                ' Keys are gCtl slot indices. 0 and 1 act only while their buttons are enabled,
                ' which requires a connection. 2 opens the settings page and clears blnTentativo
                ' so the next visit connects again. 6 is ESC: it clears the path flags and
                ' gblnPelveBexProcedureDb, then goes through DISCONNECT_TRY when connected or
                ' straight to STBY when not.
                Case STS.USERINPUT_MAIN

                    If intKeyPressed > -1 Then
                        Select Case intKeyPressed
                            Case CTL.BTN0
                                If gCtl.Ctl(CTL.BTN0).ctl.Enabled Then
                                    bIterate = True
                                    intSts = STS.SELECTTASK_INIT
                                    blnSelectTask = True
                                End If

                            Case CTL.BTN1
                                If gCtl.Ctl(CTL.BTN1).ctl.Enabled Then
                                    bIterate = True
                                    intSts = STS.CREATETASK_INIT
                                    blnCreateTask = True
                                End If

                            Case 2

                                blnTentativo = False
                                bIterate = True
                                intSts = STS.done
                                intExitCode = app_GotoPag(PAG.PELVEBEX_CFG)

                                'BTNESC
                            Case 6
                                blnSelectTask = False
                                blnCreateTask = False
                                bIterate = True
                                gblnPelveBexProcedureDb = False
                                If gPelvebexConnected Then
                                    intSts = STS.DISCONNECT_TRY
                                Else
                                    intSts = STS.done
                                    intExitCode = app_GotoPag(PAG.STBY)
                                End If
                        End Select
                    End If


                ' Rebuilds the screen, shows Wait and fetches the tasks. The fetch result travels
                ' in intResult to SELECTTASK_RESULT on the next pass.
                Case STS.SELECTTASK_INIT
                    app_TogliControlli(fMain, False)
                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Wait))
                    CtlSetupSelectAvailableTask()
                    intResult = PelveBex_GetACServicesAvailable()

                    bIterate = True
                    intSts = STS.SELECTTASK_RESULT
                Case STS.SELECTTASK_RESULT
                    app_MsgBox(False, MSGBOXTYP.INFO)

                    If intResult = 0 Then
                        bIterate = True
                        gCtl.Ctl(CTL.BTNESC).ctl.Enabled = True
                        ' OK stays disabled when the fetch produced only the empty-list marker.
                        gCtl.Ctl(CTL.BTNOK).ctl.Enabled = IIf(aulstMdata(0).intdat <> -1, True, False)

                        ' Loads the rows, selects row 0 and scrolls to it. From here
                        ' lstM.SelectedIndex is the row every later step reads.
                        lstM.ItemsClear()
                        lstM.ItemsAdd(aulstMdata)

                        lstM.Visible = True
                        lstM.SelectedIndex = 0
                        lstM.ItemVisible(lstM.SelectedIndex)
                        lstM.Focus()

                        intSts = STS.SELECTTASK_USERINPUT
                    Else
                        app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Errore),
                                   3500, True, msgError)
                        bIterate = True
                        intSts = STS.done
                        intExitCode = app_GotoPag(PAG.PELVEBEX)
                    End If

                ' OK copies the selected row into gvehicleData and starts that task on the server.
                ' A start that reaches ACTIVE opens the procedure menu. Yes to the retry prompt
                ' reloads the list, and No returns to the PELVEBEX page. The plain error codes
                ' leave the state unchanged so the operator can press OK again. ESC leaves without
                ' touching the server.
                Case STS.SELECTTASK_USERINPUT
                    If intKeyPressed > -1 Then

                        Select Case intKeyPressed
                            Case CTL.BTNOK
                                If audtCoWotask Is Nothing Then
                                    Exit Select
                                End If
                                ' intdat = -1 is the empty-list marker. With it, selectTasks has
                                ' no entries and indexing it would fail.
                                If aulstMdata(0).intdat <> -1 Then
                                    gPelveBexSelectedTask = selectTasks(lstM.SelectedIndex)
                                    strTaskSelected = audtCoWotask(lstM.SelectedIndex).strTarga
                                    gvehicleData.name = audtCoWotask(lstM.SelectedIndex).strNome
                                    gvehicleData.surname = audtCoWotask(lstM.SelectedIndex).strCognome
                                    gvehicleData.make = audtCoWotask(lstM.SelectedIndex).strMarca
                                    gvehicleData.model = audtCoWotask(lstM.SelectedIndex).strModello
                                    gvehicleData.plate = audtCoWotask(lstM.SelectedIndex).strTarga
                                    ' strMileage is set only when the task has both a vehicle and
                                    ' a job card. Nothing converts to 0, but non-numeric text
                                    ' would throw here.
                                    gvehicleData.km = CType(audtCoWotask(lstM.SelectedIndex).strMileage, Integer)
                                    gvehicleData.vin = audtCoWotask(lstM.SelectedIndex).strVin

                                    ' Without a vehicle, gvehicleData.id keeps whatever value it
                                    ' already had.
                                    If selectTasks(lstM.SelectedIndex).vehicle IsNot Nothing Then
                                        gvehicleData.id = selectTasks(lstM.SelectedIndex).vehicle.id
                                    End If

                                    intResult = PelveBex_StartSelectACTask()

                                    Select Case intResult
                                        Case STARTACTASK_RETURNS.ZERO
                                            bIterate = True
                                            intSts = STS.SELECTPROCEDURE_INIT
                                        Case STARTACTASK_RETURNS.ERR_CORE_TASK_NOT_STARTED_YES
                                            bIterate = True
                                            intSts = STS.SELECTTASK_INIT
                                        Case STARTACTASK_RETURNS.ERR_CORE_TASK_NOT_STARTED_NO
                                            bIterate = True
                                            intSts = STS.done
                                            intExitCode = app_GotoPag(PAG.PELVEBEX)
                                        Case STARTACTASK_RETURNS.ERR_ADD_NEW_ACTASK
                                        Case STARTACTASK_RETURNS.ERR_START_TASK
                                    End Select
                                End If

                            Case CTL.BTNESC
                                blnSelectTask = False
                                blnCreateTask = False
                                bIterate = True
                                intSts = STS.done
                                intExitCode = app_GotoPag(PAG.PELVEBEX)
                        End Select
                    End If

                ' Same pattern as SELECTTASK_INIT, but it loads open job cards through
                ' PelveBex_GetAllJobCards.
                Case STS.CREATETASK_INIT
                    app_TogliControlli(fMain, False)
                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Wait))
                    CtlSetupCreateNewTask()
                    intResult = PelveBex_GetAllJobCards()

                    bIterate = True
                    intSts = STS.CREATETASK_RESULT

                Case STS.CREATETASK_RESULT
                    app_MsgBox(False, MSGBOXTYP.INFO)
                    If intResult = 0 Then
                        bIterate = True
                        gCtl.Ctl(CTL.BTNESC).ctl.Enabled = True
                        ' When no job cards came back, element 0 becomes the empty-list marker.
                        ' The fetch's ReDim aulstMdata(0) always leaves one default element, so
                        ' this test passes.
                        If audtPelveBexJobCard.Count > 0 Then
                            gCtl.Ctl(CTL.BTNOK).ctl.Enabled = True
                        Else
                            gCtl.Ctl(CTL.BTNOK).ctl.Enabled = False
                            If aulstMdata IsNot Nothing Then
                                aulstMdata(0).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
                                aulstMdata(0).intdat = -1
                                aulstMdata(0).des = "Empty task list"
                            End If
                        End If
                        lstM.ItemsClear()
                        lstM.ItemsAdd(aulstMdata)

                        lstM.Visible = True
                        lstM.SelectedIndex = 0
                        lstM.ItemVisible(lstM.SelectedIndex)
                        lstM.Focus()

                        intSts = STS.CREATETASK_USERINPUT
                    Else
                        app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Errore),
                                   3500, True, msgError)
                        bIterate = True
                        intSts = STS.done
                        intExitCode = app_GotoPag(PAG.PELVEBEX)

                    End If

                ' OK copies the selected job card, including its vehicle id, into gvehicleData,
                ' then creates and starts a task. On ZERO the new task becomes
                ' gPelveBexSelectedTask. Add and start failures show msgError and stay on the
                ' list. Yes to the core-task retry prompt opens the settings page, unlike the
                ' select path, and ERR_CREATION_NEW_TASK_YES leaves the operator on the list to
                ' press OK again.
                Case STS.CREATETASK_USERINPUT
                    If intKeyPressed > -1 Then
                        Select Case intKeyPressed
                            Case CTL.BTNOK

                                If aulstMdata(0).intdat <> -1 Then
                                    strJobCardSelected = audtPelveBexJobCard(lstM.SelectedIndex).strTarga
                                    gvehicleData.name = audtPelveBexJobCard(lstM.SelectedIndex).strNome
                                    gvehicleData.surname = audtPelveBexJobCard(lstM.SelectedIndex).strCognome
                                    gvehicleData.make = audtPelveBexJobCard(lstM.SelectedIndex).strMarca
                                    gvehicleData.model = audtPelveBexJobCard(lstM.SelectedIndex).strModello
                                    gvehicleData.plate = audtPelveBexJobCard(lstM.SelectedIndex).strTarga
                                    gvehicleData.km = CType(audtPelveBexJobCard(lstM.SelectedIndex).strMileage, Integer)
                                    gvehicleData.vin = audtPelveBexJobCard(lstM.SelectedIndex).strVin
                                    gvehicleData.id = audtPelveBexJobCard(lstM.SelectedIndex).strVehicleId
                                    intResult = PelveBex_StartNewACTask()

                                    Select Case intResult
                                        Case STARTACTASK_RETURNS.ZERO
                                            bIterate = True
                                            gPelveBexSelectedTask = startedTask
                                            intSts = STS.SELECTPROCEDURE_INIT
                                        Case STARTACTASK_RETURNS.ERR_ADD_NEW_ACTASK
                                            app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Errore),
                                                       3500, True, msgError)
                                        Case STARTACTASK_RETURNS.ERR_START_TASK
                                            app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Errore),
                                                       3500, True, msgError)
                                        Case STARTACTASK_RETURNS.ERR_CORE_TASK_NOT_STARTED_YES
                                            bIterate = True
                                            intSts = STS.done
                                            intExitCode = app_GotoPag(PAG.PELVEBEX_CFG)

                                        Case STARTACTASK_RETURNS.ERR_CORE_TASK_NOT_STARTED_NO
                                            bIterate = True
                                            intSts = STS.done
                                            intExitCode = app_GotoPag(PAG.PELVEBEX)
                                        Case STARTACTASK_RETURNS.ERR_CREATION_NEW_TASK_YES

                                        Case STARTACTASK_RETURNS.ERR_CREATION_NEW_TASK_NO
                                            bIterate = True
                                            intSts = STS.done
                                            intExitCode = app_GotoPag(PAG.PELVEBEX)

                                    End Select


                                End If

                            Case CTL.BTNESC
                                blnSelectTask = False
                                blnCreateTask = False
                                bIterate = True
                                intSts = STS.done
                                intExitCode = app_GotoPag(PAG.PELVEBEX)
                        End Select
                    End If

                ' Clears the screen and gblnPelveBexIntroProc before the menu is rebuilt.
                Case STS.SELECTPROCEDURE_INIT
                    app_TogliControlli(fMain, False)
                    gblnPelveBexIntroProc = False

                    bIterate = True
                    intSts = STS.SELECTPROCEDURE_LAYOUT
                ' Builds the menu and evaluates CheckTecDocType every time. Only the first entry
                ' goes on to SELECTPROCEDURE_RESULT. When the Db, PDF or Analisi flag shows a
                ' return from a procedure page, that flag is cleared and the state goes straight
                ' to input, so the key counting below is not repeated.
                Case STS.SELECTPROCEDURE_LAYOUT
                    CtlSetupSelectProcedure()
                    gblnOnChangePag = False

                    intResult = CheckTecDocType()

                    bIterate = True
                    intSts = STS.SELECTPROCEDURE_RESULT

                    If gblnPelveBexProcedureDb = True Then
                        gblnPelveBexProcedureDb = False
                        intSts = STS.SELECTPROCEDURE_USERINPUT
                    ElseIf gblnPelveBexProcedurePDF = True Then
                        gblnPelveBexProcedurePDF = False
                        intSts = STS.SELECTPROCEDURE_USERINPUT
                    End If

                    If gblnPelveBexAnalisiDb = True Then
                        gblnPelveBexAnalisiDb = False
                        intSts = STS.SELECTPROCEDURE_USERINPUT
                    End If
                    io_DebugString("gblnPelveBexProcedure: " & gblnPelveBexProcedureDb.ToString, False)

                ' intResult 0 (ACTIONS.YES, keys present) sets gblnPelveBexProcedureDb and counts
                ' the keys of the selected row. intResult 1 (ACTIONS.NO) sets
                ' gblnPelveBexAnalisiDb instead.
                Case STS.SELECTPROCEDURE_RESULT
                    io_DebugString("gblnPelveBexProcedure: " & gblnPelveBexProcedureDb.ToString, False)

                    Select Case intResult
                        Case 0
                            gblnPelveBexProcedureDb = True

                            Dim quanti As Integer
                            quanti = 0
                            ' Example: three keys give quanti = 3, so gblnMoreTecDocType becomes
                            ' True and gQuantiTecDoc becomes 2. A single key, or the one-element
                            ' "" placeholder, gives gQuantiTecDoc = 0.
                            For Each a As String In tecDocTypes(lstM.SelectedIndex)
                                quanti = quanti + 1
                            Next
                            If quanti > 1 Then
                                gblnMoreTecDocType = True
                                gQuantiTecDoc = quanti - 1
                            Else
                                gQuantiTecDoc = 0
                            End If

                        Case 1
                            gblnPelveBexAnalisiDb = True
                    End Select

                    bIterate = True
                    intSts = STS.SELECTPROCEDURE_USERINPUT

                Case STS.SELECTPROCEDURE_USERINPUT

                    ' gblnPelveBexProcedureCompleted and gblnPelveBexProcedureCanceled are set outside
                    ' this module. If both are set, the cancel check below runs second and its
                    ' state wins.
                    If gblnPelveBexProcedureCompleted Then
                        bIterate = True
                        intSts = STS.SELECTPROCEDURE_COMPLETED

                    End If

                    If gblnPelveBexProcedureCanceled Then
                        bIterate = True
                        intSts = STS.SELECTPROCEDURE_CANCELED
                    End If

                    ' Key 10 is CTL_SELECT.BTNESC. It sets the cancel flag and iterates. Because
                    ' intKeyPressed is reset to -1 at the end of the pass, the next pass of this
                    ' same state sees only the flag and moves to SELECTPROCEDURE_CANCELED.
                    If intKeyPressed > -1 Then
                        Select Case intKeyPressed
                            Case 0
                                ' Each procedure button stores the task type that
                                ' Pelvebex_ProcedureCompleted later sends with EditTaskType. It also
                                ' sets gblnPelveBexProcedurePDF, so returning to this module re-enters
                                ' SELECTPROCEDURE_INIT.
                                If gCtl.Ctl(CTL_SELECT.BTN0).ctl.Enabled Then
                                    gblnPelveBexProcedurePDF = True
                                    gAcTaskType = gPelvebex.TaskTypeAutomatic
                                    bIterate = True
                                    intSts = STS.done
                                    intExitCode = app_GotoPag(PAG.AUTOMATICA)
                                End If
                            Case 1
                                If gCtl.Ctl(CTL_SELECT.BTN1).ctl.Enabled Then
                                    gblnPelveBexProcedurePDF = True
                                    gAcTaskType = gPelvebex.TaskTypeCharge
                                    bIterate = True
                                    intSts = STS.done
                                    intExitCode = app_GotoPag(PAG.CARICA)
                                End If
                            Case 2
                                If gCtl.Ctl(CTL_SELECT.BTN2).ctl.Enabled Then
                                    gblnPelveBexProcedurePDF = True
                                    gAcTaskType = gPelvebex.TaskTypeRecovery
                                    bIterate = True
                                    intSts = STS.done
                                    intExitCode = app_GotoPag(PAG.RECUPERO)
                                End If
                            Case 3
                                If gCtl.Ctl(CTL_SELECT.BTN3).ctl.Enabled Then
                                    gblnPelveBexProcedurePDF = True
                                    gAcTaskType = gPelvebex.TaskTypeVacuum
                                    bIterate = True
                                    intSts = STS.done
                                    intExitCode = app_GotoPag(PAG.VUOTO)
                                End If
                            Case 4
                                If gCtl.Ctl(CTL_SELECT.BTN4).ctl.Enabled Then
                                    gblnPelveBexProcedurePDF = True
                                    gAcTaskType = gPelvebex.TaskTypeFlush
                                    bIterate = True
                                    intSts = STS.done
                                    intExitCode = app_GotoPag(PAG.FLUSHING)
                                End If

                            Case 10
                                gblnPelveBexProcedureCanceled = True
                                bIterate = True
                                gblnPelveBexProcedureDb = False
                                gblnPelveBexAnalisiDb = False

                        End Select
                    End If

                ' Runs the completion sequence with report sending on, and clears the flag so this
                ' work is not repeated. If the flag is not set, the state waits without iterating.
                Case STS.SELECTPROCEDURE_COMPLETED
                    'Se GUI screen completed
                    If gblnPelveBexProcedureCompleted Then
                        intResult = Pelvebex_ProcedureCompleted(True)
                        intSts = STS.SELECTPROCEDURE_COMPLETED_DONE
                        bIterate = True
                        gblnPelveBexProcedureCompleted = False
                    End If

                ' Acts on the completion code. Success clears the path flags, the PDF flag and the
                ' TecDoc choice, then goes to STBY. Every No answer also ends at STBY. The PDF and
                ' workshop errors show their message and go to the PELVEBEX page.
                Case STS.SELECTPROCEDURE_COMPLETED_DONE
                    Select Case intResult
                        Case PROCEDURECOMPLETED_RETURNS.ZERO
                            blnCreateTask = False
                            blnSelectTask = False

                            gblnPelveBexProcedureCompleted = False
                            gblnPelveBexProcedurePDF = False
                            glstMoreTecDocTypeData = Nothing
                            bIterate = True
                            intSts = STS.done
                            intExitCode = app_GotoPag(PAG.STBY)

                        Case PROCEDURECOMPLETED_RETURNS.NOT_SEND
                            blnCreateTask = False
                            blnSelectTask = False

                            gblnPelveBexProcedurePDF = False
                            bIterate = True
                            intSts = STS.done
                            intExitCode = app_GotoPag(PAG.STBY)

                        Case PROCEDURECOMPLETED_RETURNS.ERR_PDF_CREATION
                            blnCreateTask = False
                            blnSelectTask = False

                            app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Error_PDF_Creation), 2500)

                            bIterate = True
                            intSts = STS.done
                            intExitCode = app_GotoPag(PAG.PELVEBEX)
                        Case PROCEDURECOMPLETED_RETURNS.ERR_GET_WORKSHOP
                            blnCreateTask = False
                            blnSelectTask = False

                            app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Error_Get_Workshop_Data), 2500)

                            bIterate = True
                            intSts = STS.done
                            intExitCode = app_GotoPag(PAG.PELVEBEX)

                        Case PROCEDURECOMPLETED_RETURNS.ERR_SEND_REPORT_NO
                            blnCreateTask = False
                            blnSelectTask = False

                            gblnPelveBexProcedurePDF = False
                            bIterate = True
                            intSts = STS.done
                            intExitCode = app_GotoPag(PAG.STBY)
                        ' Both retry answers go back to SELECTPROCEDURE_COMPLETED with the
                        ' completed flag set again. The blnRetry flags that
                        ' Pelvebex_ProcedureCompleted set make the next pass skip the steps that
                        ' already succeeded.
                        Case PROCEDURECOMPLETED_RETURNS.ERR_SEND_REPORT_YES, PROCEDURECOMPLETED_RETURNS.ERR_IMPOSSIBLE_CONCLUDE_TASK_YES
                            bIterate = True
                            intSts = STS.SELECTPROCEDURE_COMPLETED
                            gblnPelveBexProcedureCompleted = True
                        Case PROCEDURECOMPLETED_RETURNS.ERR_IMPOSSIBLE_CONCLUDE_TASK_NO
                            blnCreateTask = False
                            blnSelectTask = False

                            gblnPelveBexProcedurePDF = False
                            bIterate = True
                            intSts = STS.done
                            intExitCode = app_GotoPag(PAG.STBY)
                    End Select

                Case STS.SELECTPROCEDURE_COMPLETED_USERINPUT

                ' Runs only while the cancel flag is set, and clears it first. It cancels the task
                ' on the server and, on the create path, also deletes the task that this visit
                ' created. It then reports a failed cancel, clears the path flags and the TecDoc
                ' choice, and leaves for the PELVEBEX page.
                Case STS.SELECTPROCEDURE_CANCELED
                    If gblnPelveBexProcedureCanceled Then
                        gblnPelveBexProcedureCanceled = False
                        gblnPelveBexProcedurePDF = False
                        gblnPelveBexAnalisiDb = False

                        intResult = PelveBex_CancelACTask()
                        If blnCreateTask Then
                            ' DeleteTask's result is not stored, so intResult and the error box
                            ' below reflect only the cancel.
                            gPelvebex.DeleteTask(startedTask)
                        End If


                        If intResult <> 0 Then
                            app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Errore),
                                       3500, True, msgError)
                        End If
                        blnCreateTask = False
                        blnSelectTask = False

                        bIterate = True
                        intSts = STS.done
                        intExitCode = app_GotoPag(PAG.PELVEBEX)
                        glstMoreTecDocTypeData = Nothing
                    End If

                ' Closes any message, progress or input box still open, parks the state at
                ' app_DEFAULT, resets the log marker and idles I/O. It then starts gPag with the
                ' exit code app_GotoPag returned. Leaving bIterate False ends the loop after this
                ' state.
                Case STS.done
                    bIterate = False

                    If gblnMsgBoxView Then
                        'chiudiamo il MSGBOX eventualmente aperto
                        app_MsgBox(False, MSGBOXTYP.INFO)
                    End If
                    If gblnPrgBarView Then
                        app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                    End If
                    If gblnInputBoxView Then
                        app_InputBox(False)
                    End If

                    intSts = app_DEFAULT
                    scs = -2

                    io_GoProcedure(IOPROC.IDLE)
                    app_StartPag(gPag, app_DEFAULT, intExitCode)

                Case app_DEFAULT

            End Select

            If Not bIterate Then
                Exit Do
            End If
            ' Each key is handled by one state only, so a chained state never sees the key that
            ' started the chain.
            intKeyPressed = -1
        Loop

    End Sub

    Private Function PelveBex_RegisterServer() As Int32
        Dim i As Boolean = gPelvebex.RegisterTaskTypes()
        If Not i Then
            msgError = gPelvebex.GetErrorMessage()
            Return 1
        End If
        Return 0
    End Function

    Private Function PelveBex_UnRegisterServer() As Int32
        Dim ibool = gPelvebex.UnRegisterTaskTypes()
        If ibool = False Then
            msgError = gPelvebex.GetErrorMessage()
            Return 1
        Else
            gPelvebexConnected = False
            Thread.Sleep(2500)
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Returns 1 with msgError set when the server returns nothing, replacing texts that start with
    ''' "Expected" by the localized check-job-cards message. Otherwise it builds audtCoWotask and
    ''' tecDocTypes one entry per task, drops FINISHED tasks from every parallel list, fills
    ''' aulstMdata and returns 0.
    ''' </summary>
    Private Function PelveBex_GetACServicesAvailable() As Int32
        Application.DoEvents()
        Dim tecDocTypesEl() As String
        Dim obj As Object
        obj = gPelvebex.GetAvailableAcTask()

        If obj Is Nothing Then
            msgError = gPelvebex.GetErrorMessage()
            If msgError.StartsWith("Expected", StringComparison.OrdinalIgnoreCase) Then
                msgError = lng_Gets(IDS.Check_JobCards)
            End If
            Return 1
        End If

        ' The Object result is assigned to a List(Of PelveBexTask) by implicit conversion, so any
        ' other runtime type would throw here.
        selectTasks = obj
        tecDocTypes = New List(Of String())
        'Carichiamo i dati in audtCoWotask
        audtCoWotask = New List(Of UDT_COWOTASK)
        For i = 0 To selectTasks.Count - 1
            Dim audtCoWotaskEl As New UDT_COWOTASK
            If selectTasks Is Nothing Then
                app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Errore), 2500)
            End If
            If selectTasks IsNot Nothing AndAlso selectTasks(i) IsNot Nothing Then
                If selectTasks(i).jobcard IsNot Nothing Then
                    audtCoWotaskEl.jobcard = selectTasks(i).jobcard
                End If
                If selectTasks(i).vehicle IsNot Nothing Then
                    With audtCoWotaskEl
                        .strVin = selectTasks(i).vehicle.vin
                        If selectTasks(i).jobcard IsNot Nothing Then .strMileage = selectTasks(i).jobcard.mileage.ToString
                        .strTarga = selectTasks(i).vehicle.licensePlate
                        .strMarca = selectTasks(i).vehicle.make
                        .strModello = selectTasks(i).vehicle.model
                        .strModello1 = selectTasks(i).vehicle.modeltype
                    End With
                End If
                If selectTasks(i).customer IsNot Nothing Then
                    With audtCoWotaskEl
                        .strAzienda = selectTasks(i).customer.company
                        .strNome = selectTasks(i).customer.firstName
                        .strCognome = selectTasks(i).customer.lastName
                        .strIndirizzo = selectTasks(i).customer.address
                        .strTelefono = selectTasks(i).customer.phone
                        .strCellulare = selectTasks(i).customer.phoneMobile
                        .strCity = selectTasks(i).customer.city
                        .strCap = selectTasks(i).customer.postalCode
                        .strEmail = selectTasks(i).customer.email
                    End With
                End If

                audtCoWotaskEl.strDate = ""

                Dim selectTasksEl As PelveBexTask = selectTasks(i)
                ' A row counts as blank when the vehicle has no make, model or modeltype and the
                ' customer has no last name. Such rows show the job card's creation time, or "--"
                ' without one, in dat1 so they can still be told apart. Rows with any of these
                ' fields keep strDate empty.
                Dim bBlankJobCard As Boolean = True
                If selectTasksEl.vehicle IsNot Nothing Then
                    If Not String.IsNullOrEmpty(selectTasksEl.vehicle.make) Then
                        bBlankJobCard = False
                    End If
                    If Not String.IsNullOrEmpty(selectTasksEl.vehicle.model) Then
                        bBlankJobCard = False
                    End If
                    If Not String.IsNullOrEmpty(selectTasksEl.vehicle.modeltype) Then
                        bBlankJobCard = False
                    End If
                End If
                If selectTasksEl.customer IsNot Nothing AndAlso Not String.IsNullOrEmpty(selectTasksEl.customer.lastName) Then
                    bBlankJobCard = False
                End If
                If bBlankJobCard Then
                    If selectTasksEl.jobcard IsNot Nothing Then audtCoWotaskEl.strDate = selectTasksEl.jobcard.created.ToString
                    If String.IsNullOrEmpty(audtCoWotaskEl.strDate) Then
                        audtCoWotaskEl.strDate = "--"
                    End If
                End If

                selectTasksEl = Nothing

            End If


            audtCoWotask.Add(audtCoWotaskEl)

            'setto dei globals che servono per lo screen setup

            gvehicleData.name = audtCoWotask(i).strNome
            gvehicleData.surname = audtCoWotask(i).strCognome
            gvehicleData.make = audtCoWotask(i).strMarca
            gvehicleData.model = audtCoWotask(i).strModello
            gvehicleData.plate = audtCoWotask(i).strTarga
            gvehicleData.km = CType(audtCoWotask(i).strMileage, Integer)
            gvehicleData.vin = audtCoWotask(i).strVin

            Dim k As Int32 = 0
            ' Builds the key array for this row. For example, two keys give a two-element array. A
            ' missing vehicle or missing keys give the one-element array holding "".
            If selectTasks(i) IsNot Nothing Then
                If selectTasks(i).vehicle IsNot Nothing Then
                    If selectTasks(i).vehicle.tecdocKeys IsNot Nothing Then
                        Dim arrsize As Int32 = selectTasks(i).vehicle.tecdocKeys.Length
                        ReDim tecDocTypesEl(arrsize - 1)

                        For Each a As String In selectTasks(i).vehicle.tecdocKeys
                            tecDocTypesEl(k) = a
                            io_DebugString("TecDocType " & a, False)
                            k = k + 1

                        Next
                    Else
                        ReDim tecDocTypesEl(0) 'espressa non nulla in quanto se no mi darebbe eccezione
                        tecDocTypesEl(k) = ""
                    End If
                Else
                    ReDim tecDocTypesEl(0) 'espressa non nulla in quanto se no mi darebbe eccezione
                    tecDocTypesEl(k) = ""
                End If
                tecDocTypes.Add(tecDocTypesEl)
            End If

        Next


        'non visualizzare i Tasks con Stato FINISHED: tolti da tutte le liste parallele
        For i = audtCoWotask.Count - 1 To 0 Step -1
            If audtCoWotask(i).jobcard IsNot Nothing AndAlso audtCoWotask(i).jobcard.state.CompareTo("FINISHED") = 0 Then
                audtCoWotask.RemoveAt(i)
                selectTasks.RemoveAt(i)
                If i < tecDocTypes.Count Then tecDocTypes.RemoveAt(i)
            End If
        Next

        'Carichiamo la MDATA per la prima scrmata
        ReDim aulstMdata(0)
        If (audtCoWotask IsNot Nothing) And audtCoWotask.Count > 0 Then
            'Carichiamo la data per la prima scrmata

            Dim l As Int32 = 0
            For i = 0 To audtCoWotask.Count - 1

                'non visualizzare i Tasks con Stato FINISHED
                If audtCoWotask(i).jobcard IsNot Nothing AndAlso audtCoWotask(i).jobcard.state.CompareTo("FINISHED") = 0 Then
                    Continue For
                End If

                ReDim Preserve aulstMdata(l)

                aulstMdata(l).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
                aulstMdata(l).intdat = 0
                aulstMdata(l).des = audtCoWotask(i).strTarga

                If audtCoWotask(i).strAzienda = "" And audtCoWotask(i).strCognome = "" Then
                    ' The leading line feeds and the trailing spaces are the same in
                    ' PelveBex_GetAllJobCards, so both lists render alike.
                    aulstMdata(l).des1 = vbLf & vbLf & vbLf

                ElseIf audtCoWotask(i).strAzienda = "" And audtCoWotask(i).strCognome <> "" Then
                    aulstMdata(l).des1 = vbLf & vbLf & vbLf & audtCoWotask(i).strCognome & "                   "

                ElseIf audtCoWotask(i).strAzienda <> "" And audtCoWotask(i).strCognome = "" Then
                    aulstMdata(l).des1 = vbLf & vbLf & vbLf & audtCoWotask(i).strAzienda & "                   "
                Else
                    aulstMdata(l).des1 = vbLf & vbLf & vbLf & audtCoWotask(i).strAzienda & ", " & audtCoWotask(i).strCognome & "                   "

                End If


                ' Nothing fields concatenate as empty text, so a task without a vehicle shows just
                ' the two separating spaces.
                aulstMdata(l).dat = audtCoWotask(i).strMarca & " " & audtCoWotask(i).strModello & " " & audtCoWotask(i).strModello1
                aulstMdata(l).dat1 = vbLf & audtCoWotask(i).strDate
                l = l + 1

            Next
        Else
            aulstMdata(0).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
            aulstMdata(0).intdat = -1
            aulstMdata(0).des = "Empty task list"
        End If

        Return 0
    End Function

    'Start accetta solo Tasks di tipo Reset Procedure
    Private Function PelveBex_StartSelectACTask() As Int32

        Dim currentState As PelveBexTask = gPelvebex.TaskStart(selectTasks(lstM.SelectedIndex))
        If currentState Is Nothing Then
            msgError = gPelvebex.GetErrorMessage()
            Return 1
        Else
            If currentState.state.CompareTo("ACTIVE") = 0 Then
                'Se task è Active salva l'ID
                audtCoWotask(lstM.SelectedIndex).strId = currentState.id.ToString
                startedTask = currentState

                app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Task_In_Progress), 2500)
                io_DebugString("Task in Progress", False)
            Else
                'Se Task non e' partito
                io_DebugString("Core task not started", False)
                app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Core_task_not_started), 2500)

                'breviamo il messaggio altrimenti troppo lungo
                action = mkMessageBoxYN(MsgBoxStyle.Critical,
                                        lng_Gets(IDS.Core_Task_Error), lng_Gets(IDS.WIFI_Please_retry) & "?")
                If action = ACTIONS.NO Then
                    Return STARTACTASK_RETURNS.ERR_CORE_TASK_NOT_STARTED_NO
                Else
                    Return STARTACTASK_RETURNS.ERR_CORE_TASK_NOT_STARTED_YES
                End If
            End If
        End If

        Return STARTACTASK_RETURNS.ZERO

    End Function

    'Start accetta solo Tasks di tipo Reset Procedure
    Private Function PelveBex_StartNewACTask() As Int32


        startedTask = gPelvebex.AddNewAcTask(lstM.SelectedIndex, listJobCards(
                                         lstM.SelectedIndex), gPelvebex.TaskTypeAc)

        If startedTask Is Nothing Then
            msgError = gPelvebex.GetErrorMessage()
            Return STARTACTASK_RETURNS.ERR_ADD_NEW_ACTASK
        Else

            If startedTask.state.CompareTo("NEW") = 0 Then
                io_DebugString("ID Current: " & startedTask.id.ToString, False)
                audtPelveBexJobCard(lstM.SelectedIndex).strId = startedTask.id.ToString

                Dim currentState As PelveBexTask = gPelvebex.TaskStart(startedTask)
                If currentState Is Nothing Then
                    msgError = gPelvebex.GetErrorMessage()
                    Return STARTACTASK_RETURNS.ERR_START_TASK
                Else
                    io_DebugString("ID Returned: " & currentState.id.ToString, False)
                    If currentState.state.CompareTo("ACTIVE") = 0 Then
                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Task_In_Progress), 2500)
                        io_DebugString("Task in Progress", False)

                    Else
                        io_DebugString("Core task not started", False)
                        app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Core_task_not_started), 2500)
                        action = mkMessageBoxYN(MsgBoxStyle.Critical,
                                                lng_Gets(IDS.Core_Task_Error), lng_Gets(IDS.WIFI_Please_retry) & "?")
                        If action = ACTIONS.NO Then
                            Return STARTACTASK_RETURNS.ERR_CORE_TASK_NOT_STARTED_NO
                        Else
                            Return STARTACTASK_RETURNS.ERR_CORE_TASK_NOT_STARTED_YES
                        End If
                    End If
                End If
            Else
                io_DebugString("New Task not created", False)
                app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.New_Task_not_created), 2500)
                'breviamo il messaggio altrimenti troppo lungo
                action = mkMessageBoxYN(MsgBoxStyle.Critical,
                                        lng_Gets(IDS.Task_Creation_Error), lng_Gets(IDS.WIFI_Please_retry) & "?")
                If action = ACTIONS.NO Then
                    Return STARTACTASK_RETURNS.ERR_CREATION_NEW_TASK_NO
                Else
                    Return STARTACTASK_RETURNS.ERR_CREATION_NEW_TASK_YES
                End If

            End If
        End If

        Return STARTACTASK_RETURNS.ZERO


    End Function

    ''' <summary>
    ''' Fetches the open job cards and fills listJobCards, audtPelveBexJobCard, tecDocTypes and
    ''' aulstMdata. Returns 1 with msgError set only when the fetch fails.
    ''' </summary>
    Private Function PelveBex_GetAllJobCards() As Int32
        Application.DoEvents()
        Dim tecDocTypesEl() As String

        Dim objJobCards As List(Of PelveBexJobcard) = gPelvebex.GetAllOpenJobCards()

        If objJobCards Is Nothing Then
            msgError = gPelvebex.GetErrorMessage()
            If msgError.StartsWith("Expected", StringComparison.OrdinalIgnoreCase) Then
                msgError = lng_Gets(IDS.Check_JobCards)
            End If
            Return 1
        End If

        listJobCards = objJobCards
        tecDocTypes = New List(Of String())
        'Carichiamo i dati in audtPelveBexJobCard
        audtPelveBexJobCard = New List(Of UDT_COWOJOBCARD)
        If listJobCards.Count > 0 Then
            For i = 0 To listJobCards.Count - 1
                Dim audtPelveBexJobCardEl As New UDT_COWOJOBCARD
                If listJobCards Is Nothing Then
                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Errore), 2500)
                End If
                If listJobCards IsNot Nothing AndAlso listJobCards(i) IsNot Nothing Then
                    If listJobCards(i).vehicle IsNot Nothing Then
                        With audtPelveBexJobCardEl
                            .strVin = listJobCards(i).vehicle.vin
                            .strMileage = listJobCards(i).mileage.ToString
                            .strTarga = listJobCards(i).vehicle.licensePlate
                            .strMarca = listJobCards(i).vehicle.make
                            .strModello = listJobCards(i).vehicle.model
                            .strModello1 = listJobCards(i).vehicle.modeltype
                            .strVehicleId = listJobCards(i).vehicle.id
                        End With
                    End If
                    If listJobCards(i).customer IsNot Nothing Then
                        With audtPelveBexJobCardEl
                            .strAzienda = listJobCards(i).customer.company
                            .strNome = listJobCards(i).customer.firstName
                            .strCognome = listJobCards(i).customer.lastName
                            .strIndirizzo = listJobCards(i).customer.address
                            .strTelefono = listJobCards(i).customer.phone
                            .strCellulare = listJobCards(i).customer.phoneMobile
                            .strCity = listJobCards(i).customer.city
                            .strCap = listJobCards(i).customer.postalCode
                            .strEmail = listJobCards(i).customer.email
                        End With
                    End If

                    audtPelveBexJobCardEl.strDate = ""

                    Dim listJobCardsEl As PelveBexJobcard = listJobCards(i)
                    ' Cards without a vehicle show their creation time in dat1, or "EE" when that
                    ' text is empty.
                    If listJobCardsEl.vehicle Is Nothing Then
                        audtPelveBexJobCardEl.strDate = listJobCardsEl.created.ToString
                        If String.IsNullOrEmpty(audtPelveBexJobCardEl.strDate) Then
                            audtPelveBexJobCardEl.strDate = "EE"
                        End If

                    End If
                    listJobCardsEl = Nothing

                    audtPelveBexJobCard.Add(audtPelveBexJobCardEl)
                End If

                'setto dei globals che servono per lo screen setup

                gvehicleData.name = audtPelveBexJobCard(i).strNome
                gvehicleData.surname = audtPelveBexJobCard(i).strCognome
                gvehicleData.make = audtPelveBexJobCard(i).strMarca
                gvehicleData.model = audtPelveBexJobCard(i).strModello
                gvehicleData.plate = audtPelveBexJobCard(i).strTarga
                gvehicleData.km = CType(audtPelveBexJobCard(i).strMileage, Integer)
                gvehicleData.vin = audtPelveBexJobCard(i).strVin
                gvehicleData.id = audtPelveBexJobCard(i).strVehicleId

                Dim k As Int32 = 0
                If listJobCards(i) IsNot Nothing Then
                    If listJobCards(i).vehicle IsNot Nothing Then
                        If listJobCards(i).vehicle.tecdocKeys IsNot Nothing Then
                            Dim arrsize As Int32 = listJobCards(i).vehicle.tecdocKeys.Length
                            ReDim tecDocTypesEl(arrsize - 1)

                            For Each a As String In listJobCards(i).vehicle.tecdocKeys
                                tecDocTypesEl(k) = a
                                io_DebugString("TecDocType " & a, False)
                                k = k + 1

                            Next
                        Else
                            ReDim tecDocTypesEl(0) 'espressa non nulla in quanto se no mi darebbe eccezione
                            tecDocTypesEl(k) = ""
                        End If
                    Else
                        ReDim tecDocTypesEl(0) 'espressa non nulla in quanto se no mi darebbe eccezione
                        tecDocTypesEl(k) = ""
                    End If
                    tecDocTypes.Add(tecDocTypesEl)
                End If

            Next
        End If

        'Carichiamo la MDATA per la prima scrmata
        ReDim aulstMdata(0)


        'Carichiamo la data per la prima scrmata
        For i = 0 To audtPelveBexJobCard.Count - 1
            ReDim Preserve aulstMdata(i)

            aulstMdata(i).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
            aulstMdata(i).intdat = 0
            aulstMdata(i).des = audtPelveBexJobCard(i).strTarga

            If audtPelveBexJobCard(i).strAzienda = "" And audtPelveBexJobCard(i).strCognome = "" Then
                aulstMdata(i).des1 = vbLf & vbLf & vbLf

            ElseIf audtPelveBexJobCard(i).strAzienda = "" And audtPelveBexJobCard(i).strCognome <> "" Then
                aulstMdata(i).des1 = vbLf & vbLf & vbLf & audtPelveBexJobCard(i).strCognome & "                   "

            ElseIf audtPelveBexJobCard(i).strAzienda <> "" And audtPelveBexJobCard(i).strCognome = "" Then
                aulstMdata(i).des1 = vbLf & vbLf & vbLf & audtPelveBexJobCard(i).strAzienda & "                   "
            Else
                aulstMdata(i).des1 = vbLf & vbLf & vbLf & audtPelveBexJobCard(i).strAzienda & ", " & audtPelveBexJobCard(i).strCognome & "                   "

            End If


            aulstMdata(i).dat = audtPelveBexJobCard(i).strMarca & " " & audtPelveBexJobCard(i).strModello & " " & audtPelveBexJobCard(i).strModello1
            aulstMdata(i).dat1 = vbLf & audtPelveBexJobCard(i).strDate

        Next

        Return 0
    End Function

    ''' <summary>
    ''' taskCancelled starts True, so with neither path flag set the function reports success
    ''' without calling the server. The create path cancels startedTask, and the select path cancels
    ''' the selected list entry. If both flags were set, the select result would decide the return
    ''' value.
    ''' </summary>
    Private Function PelveBex_CancelACTask() As Int32

        Dim taskCancelled As Boolean = True
        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Reset_CoRe_Task_in_Progress), 2500)

        If blnCreateTask Then
            taskCancelled = gPelvebex.TaskCancel(startedTask)
        End If

        If blnSelectTask Then
            taskCancelled = gPelvebex.TaskCancel(selectTasks(lstM.SelectedIndex))
        End If

        If Not taskCancelled Then
            msgError = gPelvebex.GetErrorMessage()
            Return 1
        Else
            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Cancel_the_current_task), 2500)
            Return 0
        End If
    End Function


    ''' <summary>
    ''' Patches vehicle, operator and mileage data on startedTask according to the server's Flag
    ''' settings, showing only a warning when a patch fails. It then generates and posts the
    ''' reports, sends the task type and finishes the task. The return value is a
    ''' PROCEDURECOMPLETED_RETURNS code. A posting or finishing failure prompts the operator and
    ''' records the answer in a retry flag, which the next call reads to skip the steps that already
    ''' worked.
    ''' </summary>
    Private Function Pelvebex_ProcedureCompleted(ByVal bSendReport As Boolean) As Int32
        Dim taskModified As Boolean
        Dim pdfSent As Boolean = True
        Dim xmlSent As Boolean = True
        Dim taskFinished As Boolean
        Dim intReportResult As Int32

        If Not startedTask Is Nothing Then
            'Inviare EditVehicleData
            'Inviare EditOperatorData
            'Inviare EditMileageData
            'Inviare PostReport
            'Inviare cambio di stato

            If gPelvebex.FlagSendPatchVehicle Then
                taskModified = gPelvebex.EditVehicleData(gvehicleData)
                If Not taskModified Then
                    MessageBox.Show(gPelvebex.GetErrorMessage(), "ProcedureCompleted", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                End If
            End If
            If gPelvebex.FlagSendPatchOperator Then
                taskModified = gPelvebex.EditOperatorData(startedTask, gvehicleData.operator_)
                If Not taskModified Then
                    MessageBox.Show(gPelvebex.GetErrorMessage(), "ProcedureCompleted", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                End If
            End If
            If gPelvebex.FlagSendPatchMileage Then
                If gvehicleData IsNot Nothing AndAlso startedTask.jobcard IsNot Nothing Then
                    taskModified = gPelvebex.EditMileageData(startedTask, gvehicleData.km)
                    If Not taskModified Then
                        MessageBox.Show(gPelvebex.GetErrorMessage(), "ProcedureCompleted", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                    End If
                End If

            End If
        Else
            MessageBox.Show("StartedTask is Nothing, no data to PATCH", "ProcedureCompleted", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
        End If

        ' Retry trace. With blnRetrySendReport True, report generation is skipped but both files
        ' are posted again. With blnRetryConcludeTask True, generation and posting are both
        ' skipped, pdfSent and xmlSent stay True, and control goes straight to EditTaskType and
        ' TaskFinish.
        If bSendReport Then
            'Create PDF report
            'Invia report pdf

            If Not blnRetryConcludeTask Then
                If Not blnRetrySendReport Then
                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Procedura_completata), 2500)
                    glstMoreTecDocTypeData = Nothing

                    If blnSelectTask Then
                        intReportResult = PelveBex_GenerateReport(audtCoWotask(lstM.SelectedIndex).strId)
                    End If
                    If blnCreateTask Then
                        intReportResult = PelveBex_GenerateReport(audtPelveBexJobCard(lstM.SelectedIndex).strId)
                    End If

                    ' intReportResult stays 0 when neither path flag is set.
                    ' PelveBex_GenerateReport returns only 0 or 6, and any 6 or 7 stops the
                    ' sequence before posting.
                    If intReportResult = 6 Or intReportResult = 7 Then
                        Return intReportResult
                    End If

                End If
                If blnSelectTask Then
                    ' Each path posts the XML result file and the generated PDF under the task id
                    ' that the start function stored in the selected row. An empty id there means
                    ' the start did not record one.
                    xmlSent = gPelvebex.PostReport(audtCoWotask(lstM.SelectedIndex).strId, "\NANDFlash\ac\ResultIXTEVIO.xml")
                    pdfSent = gPelvebex.PostReport(audtCoWotask(lstM.SelectedIndex).strId, "testreport.pdf")
                End If
                If blnCreateTask Then
                    xmlSent = gPelvebex.PostReport(audtPelveBexJobCard(lstM.SelectedIndex).strId, "\NANDFlash\ac\ResultIXTEVIO.xml")
                    pdfSent = gPelvebex.PostReport(audtPelveBexJobCard(lstM.SelectedIndex).strId, "testreport.pdf")
                End If
            End If

            ' Either failed post triggers the retry prompt. A Yes sets blnRetrySendReport, which
            ' stays set after a later success because only STS.init clears it.
            If pdfSent And xmlSent Then
                If Not blnRetryConcludeTask Then
                    io_DebugString("PDF and XML Report sent", False)
                End If

            Else

                io_DebugString("Error sending report: " & gPelvebex.GetErrorMessage() &
                               " [ pdf=" & pdfSent & " xml=" & xmlSent & "]", False)

                app_MsgBox(True, MSGBOXTYP.ALARM, gPelvebex.GetErrorMessage(), 2500)

                action = mkMessageBoxYN(MsgBoxStyle.Information,
                                        lng_Gets(IDS.Server_Error), lng_Gets(IDS.Impossible_to_send_the_report) & ", " & lng_Gets(IDS.WIFI_Please_retry) & "?")
                If action = ACTIONS.NO Then
                    blnRetrySendReport = False
                    Return PROCEDURECOMPLETED_RETURNS.ERR_SEND_REPORT_NO
                Else
                    blnRetrySendReport = True
                    Return PROCEDURECOMPLETED_RETURNS.ERR_SEND_REPORT_YES
                End If

            End If
        End If

        ' The task type comes from the procedure button pressed. The result goes into taskModified
        ' and is not tested, so the finish step runs even if this call fails.
        taskModified = gPelvebex.EditTaskType(startedTask, gAcTaskType)

        If blnSelectTask Then
            taskFinished = gPelvebex.TaskFinish(selectTasks(lstM.SelectedIndex))
        End If

        If blnCreateTask Then
            taskFinished = gPelvebex.TaskFinish(startedTask)
        End If

        ' taskFinished stays False when neither path flag is set, which leads to the conclude-task
        ' retry prompt.
        If taskFinished Then
            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Task_completed_successfully), 2500)
            Return PROCEDURECOMPLETED_RETURNS.ZERO
        Else
            app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Server_is_not_responding), 2500)
            'breviamo il messaggio altrimenti troppo lungo
            action = mkMessageBoxYN(MsgBoxStyle.Information,
                                    lng_Gets(IDS.Server_Error), lng_Gets(IDS.Impossible_to_conclude_the_task) & ", " & lng_Gets(IDS.WIFI_Please_retry) & "?")
            If action = ACTIONS.NO Then
                blnRetryConcludeTask = False
                Return PROCEDURECOMPLETED_RETURNS.ERR_IMPOSSIBLE_CONCLUDE_TASK_NO
            Else
                blnRetryConcludeTask = True
                Return PROCEDURECOMPLETED_RETURNS.ERR_IMPOSSIBLE_CONCLUDE_TASK_YES
            End If

        End If

    End Function

    ''' <summary>
    ''' Does two jobs. When no TecDoc choice exists yet, it stores one inner list holding the
    ''' selected row's keys from the active path's list. It then returns ACTIONS.NO unless the
    ''' selected tecDocTypes entry exists and its first element is a non-empty string. For example,
    ''' a row that had no keys holds {""} and gives NO. With no As clause the result is an Object,
    ''' and intResult receives it.
    ''' </summary>
    Private Function CheckTecDocType()
        ' The choice is built once per task. Success, cancel and report generation set it back to
        ' Nothing, so returning from a procedure page to the menu keeps the first list.
        If glstMoreTecDocTypeData Is Nothing Then 'tecdoc scelti dall'utente
            Dim k As Int32 = 0

            io_DebugString("CheckTecDocType() SelectedIndex: " & lstM.SelectedIndex, False)

            glstMoreTecDocTypeData = New List(Of List(Of String))
            Dim lstMoreTecDocTypeDataEl As New List(Of String)

            If blnSelectTask Then

                If selectTasks(lstM.SelectedIndex).vehicle IsNot Nothing Then
                    If selectTasks(lstM.SelectedIndex).vehicle.tecdocKeys IsNot Nothing Then
                        For Each a As String In selectTasks(lstM.SelectedIndex).vehicle.tecdocKeys
                            io_DebugString("TecDocType " & a, False)
                            lstMoreTecDocTypeDataEl.Add(a)
                            k = k + 1
                        Next

                    End If

                End If
            ElseIf blnCreateTask Then
                If listJobCards(lstM.SelectedIndex).vehicle IsNot Nothing Then

                    If listJobCards(lstM.SelectedIndex).vehicle.tecdocKeys IsNot Nothing Then
                        For Each a As String In listJobCards(lstM.SelectedIndex).vehicle.tecdocKeys
                            io_DebugString("TecDocType " & a, False)
                            lstMoreTecDocTypeDataEl.Add(a)
                            k = k + 1
                        Next

                    End If
                End If
            End If
            glstMoreTecDocTypeData.Add(lstMoreTecDocTypeDataEl)

        End If

        If tecDocTypes Is Nothing Then
            Return ACTIONS.NO
        End If

        If tecDocTypes(lstM.SelectedIndex) Is Nothing Then
            Return ACTIONS.NO
        End If

        If tecDocTypes(lstM.SelectedIndex)(0) Is Nothing Then
            Return ACTIONS.NO
        End If

        If tecDocTypes(lstM.SelectedIndex)(0).CompareTo("") = 0 Then
            Return ACTIONS.NO
        End If

        Return ACTIONS.YES

    End Function

    ''' <summary>
    ''' Fills the report before calling GenerateReport: two unit lines (product version and
    ''' refrigerant), the logo path, vehicle and customer fields, and a copy of the procedure
    ''' measures. It returns 0 on success, or ERR_PDF_CREATION after showing report.errMessage.
    ''' </summary>
    Private Function PelveBex_GenerateReport(ByVal jobid As String) As Int32

        report.unitData = New List(Of PelveBexReport.AcUnit)

        Dim ver As String
        Dim major As Int32
        Dim minor As Int32
        ver = app_GetProductVersion(major, minor)
        Dim dspver As String = "-.-"
        ' Example: major 2 and minor 5 give "2.5". If either comes back below 0, the display text
        ' stays "-.-".
        If major > -1 And minor > -1 Then
            dspver = major.ToString & "." & minor.ToString
        End If
        report.unitData.Add(New PelveBexReport.AcUnit(ver, dspver))
        report.unitData.Add(New PelveBexReport.AcUnit("Refriger.", "R134a"))

        report.header.logoFilename = App.strPath & "logoIxdalin.jpg"

        report.vehicleData = New PelveBexReport.Vehicle

        ' Both blocks take vehicle fields from gvehicleData and customer fields from the selected
        ' row of the active path's list. If both flags were set, the select block runs last and
        ' its values remain.
        If blnCreateTask Then
            report.vehicleData.name = audtPelveBexJobCard(lstM.SelectedIndex).strNome
            report.vehicleData.surname = audtPelveBexJobCard(lstM.SelectedIndex).strCognome
            report.vehicleData.phone = audtPelveBexJobCard(lstM.SelectedIndex).strTelefono
            report.vehicleData.town = audtPelveBexJobCard(lstM.SelectedIndex).strCity
            report.vehicleData.zipcode = audtPelveBexJobCard(lstM.SelectedIndex).strCap
            report.vehicleData.email = audtPelveBexJobCard(lstM.SelectedIndex).strEmail
            report.vehicleData.operator_ = gvehicleData.operator_
            report.vehicleData.km = gvehicleData.km
            report.vehicleData.vin = gvehicleData.vin
            report.vehicleData.plate = gvehicleData.plate
            report.vehicleData.make = gvehicleData.make
            report.vehicleData.model = gvehicleData.model
        End If

        If blnSelectTask Then
            report.vehicleData.operator_ = gvehicleData.operator_
            report.vehicleData.vin = gvehicleData.vin
            report.vehicleData.km = gvehicleData.km
            report.vehicleData.plate = gvehicleData.plate
            report.vehicleData.make = gvehicleData.make
            report.vehicleData.model = gvehicleData.model
            report.vehicleData.name = audtCoWotask(lstM.SelectedIndex).strNome
            report.vehicleData.surname = audtCoWotask(lstM.SelectedIndex).strCognome
            report.vehicleData.phone = audtCoWotask(lstM.SelectedIndex).strTelefono
            report.vehicleData.town = audtCoWotask(lstM.SelectedIndex).strCity
            report.vehicleData.zipcode = audtCoWotask(lstM.SelectedIndex).strCap
            report.vehicleData.email = audtCoWotask(lstM.SelectedIndex).strEmail
        End If

        report.measuresData = New List(Of PelveBexReport.Measure)

        ' The list is new, but it holds the same Measure objects as gmeasuresProcedure.
        If gmeasuresProcedure IsNot Nothing Then
            For i = 0 To gmeasuresProcedure.Count - 1
                report.measuresData.Add(gmeasuresProcedure(i))
            Next
        End If

        Dim iRet = report.GenerateReport()
        If iRet Then
            'msgBox per vedere il report
            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Report), 2500)
            io_DebugString("Report: " & report.header.reportFilename, False)
        Else
            io_DebugString("Report error: " & report.errMessage, False)
            app_MsgBox(True, MSGBOXTYP.ALARM, report.errMessage, 2500)
            ' ERR_PDF_CREATION (6) is what Pelvebex_ProcedureCompleted passes straight back to the
            ' caller.
            Return PROCEDURECOMPLETED_RETURNS.ERR_PDF_CREATION
        End If

        Return 0
    End Function

    Private Function PelveBex_GetCustomerInfo() As Int32
        Application.DoEvents()

        Thread.Sleep(3500)
        Return 0
    End Function

    ''' <summary>
    ''' Creates a fresh list control with a fixed appearance each call. Both task modes assign lstM,
    ''' so the previous instance is replaced, and TECDOCTYPE builds lstMTecDocs with the same
    ''' settings. The control starts hidden, and the _RESULT states make it visible after loading
    ''' rows. The return value is always True.
    ''' </summary>
    Private Function MakeListBox(ByVal come As LISTBOX_MODE) As Boolean
        Select Case come
            Case LISTBOX_MODE.SELECT_TASK, LISTBOX_MODE.CREATE_TASK
                lstM = New clsLstMobile
                lstM.Triplo = True
                lstM.BackColor = System.Drawing.Color.White
                lstM.ColFrame = System.Drawing.Color.Black
                lstM.Font = New System.Drawing.Font("Arial", 12, System.Drawing.FontStyle.Bold)
                lstM.FontMini = New System.Drawing.Font("Courier New", 8, System.Drawing.FontStyle.Regular)
                lstM.ForeColor = System.Drawing.Color.Black
                lstM.Grid = True
                lstM.HeightItem = 68
                lstM.LeftTextItem = 1
                lstM.Location = New System.Drawing.Point(5, 65)
                lstM.Name = "lstM"
                lstM.ScrollVerticalVisible = True
                lstM.SelectedIndex = -1
                lstM.Size = New System.Drawing.Size(310, 140)
                lstM.Text = ""
                lstM.TopTextItem = 0
                lstM.TriploWidth1 = 210
                lstM.TriploWidth2 = 60
                lstM.TriploBackcolor2 = System.Drawing.Color.White
                lstM.ForeColor = System.Drawing.Color.Black
                lstM.TriploForecolor2 = System.Drawing.Color.Blue
                lstM.TriploFont2 = New System.Drawing.Font("Courier New", 7.5, System.Drawing.FontStyle.Bold)
                lstM.TriploFont3 = New System.Drawing.Font("Courier New", 7.5, System.Drawing.FontStyle.Regular)
                lstM.StandardTextAlignHor = System.Drawing.StringAlignment.Near
                lstM.Visible = False

            Case LISTBOX_MODE.TECDOCTYPE
                lstMTecDocs = New clsLstMobile
                lstMTecDocs.Triplo = True
                lstMTecDocs.BackColor = System.Drawing.Color.White
                lstMTecDocs.ColFrame = System.Drawing.Color.Black
                lstMTecDocs.Font = New System.Drawing.Font("Arial", 12, System.Drawing.FontStyle.Bold)
                lstMTecDocs.FontMini = New System.Drawing.Font("Courier New", 8, System.Drawing.FontStyle.Regular)
                lstMTecDocs.ForeColor = System.Drawing.Color.Black
                lstMTecDocs.Grid = True
                lstMTecDocs.HeightItem = 68
                lstMTecDocs.LeftTextItem = 1
                lstMTecDocs.Location = New System.Drawing.Point(5, 65)
                lstMTecDocs.Name = "lstM"
                lstMTecDocs.ScrollVerticalVisible = True
                lstMTecDocs.SelectedIndex = -1
                lstMTecDocs.Size = New System.Drawing.Size(310, 140)
                lstMTecDocs.Text = ""
                lstMTecDocs.TopTextItem = 0
                lstMTecDocs.TriploWidth1 = 210
                lstMTecDocs.TriploWidth2 = 60
                lstMTecDocs.TriploBackcolor2 = System.Drawing.Color.White
                lstMTecDocs.ForeColor = System.Drawing.Color.Black
                lstMTecDocs.TriploForecolor2 = System.Drawing.Color.Blue
                lstMTecDocs.TriploFont2 = New System.Drawing.Font("Courier New", 7.5, System.Drawing.FontStyle.Bold)
                lstMTecDocs.TriploFont3 = New System.Drawing.Font("Courier New", 7.5, System.Drawing.FontStyle.Regular)
                lstMTecDocs.StandardTextAlignHor = System.Drawing.StringAlignment.Near
                lstMTecDocs.Visible = False
        End Select


        Return True

    End Function

    ''' <summary>
    ''' Shows a modal Yes/No box. MsgBoxStyle.OkOnly is 0, so the style reduces to type Or YesNo.
    ''' After the box closes it sounds an error beep, waits 300 ms and beeps again. Only a Yes reply
    ''' gives ACTIONS.YES, and every other result maps to ACTIONS.NO.
    ''' </summary>
    Private Function mkMessageBoxYN(ByVal type As MsgBoxStyle,
                ByVal title As String,
                ByVal msg As String) As ACTIONS

        Dim style As MsgBoxStyle = MsgBoxStyle.OkOnly Or type Or MsgBoxStyle.YesNo
        Dim rsp As MsgBoxResult = MsgBox(msg, style, title)


        'beep
        io_IoUtility(IOUTILITY.BEEP_ERR, "", -1, -1, -1)
        'delay
        System.Threading.Thread.Sleep(300)
        'beep
        io_IoUtility(IOUTILITY.BEEP, "", -1, -1, -1)

        If rsp = MsgBoxResult.Yes Then
            Return ACTIONS.YES
        End If

        Return ACTIONS.NO

    End Function
End Module
