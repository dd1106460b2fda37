' Loads a big-endian binary database into module-level state and serves a selection tree, leaf
' data records and diagnostic results from it. db_GetDBList fills gauDbIds from whichever of the
' three known files exist under App.strPath. db_ReadHeader must then run to fill uHead, size
' uLevel and reset uList before any navigation. db_DbScroll walks the tree through app_ReadLevel,
' app_ReadVoceList and app_ReadData, which overwrite uLevel, uList and uDati in place.
' db_Read_AreaDiagnostica interpolates thresholds against an ambient temperature and returns
' result string pairs. Every displayed string comes from ReadMsg, which indexes zero-terminated
' string tables.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices


''' <summary>
''' The public fields below are shared, mutable state, so the results of one call depend on which
''' header, level and list the previous calls left behind.
''' </summary>
Module modDb

    '****************************************
    '* Info DataBases
    '****************************************
    '******************
    'id Database
    '******************
    Enum GIDDB
        ''' <summary>
        ''' db_GetDBList stores these values in GUDT_DB.id; they start at zero and follow
        ''' declaration order.
        ''' </summary>
        EU = 0
        AU
        TR
        UNKNOWN
        last
    End Enum

    ''' <summary>
    ''' Describes one database file found on disk. strNf holds only the file name, which
    ''' db_GetDBList joins to App.strPath for the existence check; idmenu is not set anywhere in
    ''' this module.
    ''' </summary>
    Structure GUDT_DB
        Dim id As GIDDB
        Dim strNf As String
        Dim strDes As String
        Dim idmenu As Integer
        Dim copyright As Boolean
    End Structure


    'Struttura header database
    Structure UDT_DBHEADER
        Dim TypeDB As UInt16 '@0
        Dim VersioneDB As UInt16 '@2
        Dim DimDB As UInt32 '@4
        Dim DimAreaPtr As UInt32 '@8
        Dim ptrAreaMSGValori As UInt32 '@12
        Dim ptrAreaSelezioneAuto As UInt32 '@16
        Dim ptrAreaDatiAuto As UInt32 '@20
        Dim ptrAreaDiagnostica_1105 As UInt32 '@24 old sw
        Dim ptrAreaDiagnostica As UInt32 '@28
        Dim ptrAreaEsiti As UInt32 '@32
        Dim ptrAreaMSGLingua As UInt32 '@36
        '-------------------------------
        Dim ptrTblBlockMsg As UInt32 '@40
        ''' <summary>
        ''' Read as two bytes at ptrAreaSelezioneAuto; numLingue and ptrLingua come from the table
        ''' at ptrAreaMSGLingua instead.
        ''' </summary>
        Dim numLivelliSelAuto As Int16
        Dim numLingue As UInt16
        Dim ptrLingua As UInt32
    End Structure

    'Struttura Livelli selezione automatica
    Structure UDT_DBULEVEL
        ''' <summary>
        ''' Mirrors a 6-byte level header on disk: a 2-byte entry count, then a 4-byte address that
        ''' BACKWARD navigation uses to reload the parent list.
        ''' </summary>
        Dim TotVoci As UInt16
        Dim PtrPadre As UInt32
    End Structure

    'Struttura Livelli selezione automatica
    Structure UDT_DBLIST
        ''' <summary>
        ''' Mirrors a 6-byte list entry: a 2-byte string index into the ptrAreaMSGValori table and a
        ''' 4-byte address of a child level or data record; str holds the text that ReadMsg
        ''' resolved.
        ''' </summary>
        Dim id As UInt16
        Dim ptr As UInt32
        Dim str As String
    End Structure

    'Dati Livelli selezione automatica
    Structure UDT_DBDATA
        ''' <summary>
        ''' Filled by app_ReadData. astrDes and astrDat are parallel arrays of equal length, and
        ''' IdTabellaDiagnostica is the word stored after the pairs in the record.
        ''' </summary>
        Dim intCarica As Integer
        Dim astrDes() As String
        Dim astrDat() As String
        Dim IdTabellaDiagnostica As UInt16
    End Structure

    '====================================
    Enum DBAUTO_NEXTLVL
        ''' <summary>
        ''' Selects the branch taken inside db_DbScroll.
        ''' </summary>
        FORWARD = 0
        BACKWARD
        DATA
    End Enum

    ''' <summary>
    ''' The seven named indices CLIENTE through CARICA match the slots 0 to 6 of gastrCliente.
    ''' </summary>
    Enum IDCLI
        CLIENTE = 0
        MARCA
        MODELLO
        TARGA
        KM
        VIN
        CARICA
        last
    End Enum

    ''' <summary>
    ''' An upper bound of 6 gives seven elements, one for each IDCLI value before last.
    ''' </summary>
    Public gastrCliente(6) As String

    Public gblnDbOnLine As Boolean = False

    Public gidDbSel As Integer = -1

    Public ias As Integer = -1
    Public gblnDbPersonalSelected As Boolean = False
    Public gblnDbAutoSelected As Boolean = False

    ''' <summary>
    ''' db_GetDBList prefixes these names with App.strPath. db_Read_AreaDiagnostica compares the
    ''' file name of gstrNfDb exactly against NF_DBEU.
    ''' </summary>
    Public Const NF_DBEU As String = "dbecold.db"
    Public Const NF_DBAU As String = "dbaustralia.db"
    Public Const NF_DBTRUCK As String = "dbtruck.db"
    Public gauDbIds() As GUDT_DB
    ''' <summary>
    ''' Path that db_DbScroll's helpers and db_Read_AreaDiagnostica open; it must name a file whose
    ''' header is already in uHead.
    ''' </summary>
    Public gstrNfDb As String
    Public astr() As String ' Descrizioni
    ''' <summary>
    ''' Header of the most recently read file; every address and string table lookup in the module
    ''' is taken from it.
    ''' </summary>
    Public uHead As UDT_DBHEADER
    ''' <summary>
    ''' Indexed by level number; db_ReadHeader sizes it to numLivelliSelAuto + 1 slots.
    ''' </summary>
    Public uLevel() As UDT_DBULEVEL
    ''' <summary>
    ''' Holds only the list that was read last; db_DbScroll reads uList(id).ptr before
    ''' app_ReadVoceList replaces the array.
    ''' </summary>
    Public uList() As UDT_DBLIST
    Public uDati As UDT_DBDATA

    'Opzionale
    <DllImport("AC788lib.dll")> _
    Private Sub I007crypt(ByVal s As String, ByVal Id As UInt32, ByVal slen As UInt32)
    End Sub

    ''' <summary>
    ''' Returns True when at least one database file exists. The order is fixed as EU, AU, TR, so an
    ''' index is a position among the files found: with only the AU and TR files present, AU lands
    ''' at 0 and TR at 1.
    ''' </summary>
    Public Function db_GetDBList() As Boolean
        Dim b As Boolean = False 'ok
        Dim i As Integer
        Dim j As Integer

        ' -1 means nothing has been found yet. Each hit increments i before ReDim Preserve, so the
        ' upper bound of gauDbIds always equals i. If no file exists, the array is left as it was.
        i = -1
        If File.Exists(App.strPath & NF_DBEU) Then
            i += 1
            ReDim Preserve gauDbIds(i)
            gauDbIds(i).id = GIDDB.EU
            gauDbIds(i).strNf = NF_DBEU
            gauDbIds(i).strDes = lng_Gets(IDS.DB_Europeo)
            gauDbIds(i).copyright = True
        End If

        If File.Exists(App.strPath & NF_DBAU) Then
            i += 1
            ReDim Preserve gauDbIds(i)
            gauDbIds(i).id = GIDDB.AU
            gauDbIds(i).strNf = NF_DBAU
            gauDbIds(i).strDes = lng_Gets(IDS.DB_Australia)
            gauDbIds(i).copyright = False
        End If

        If File.Exists(App.strPath & NF_DBTRUCK) Then
            i += 1
            ReDim Preserve gauDbIds(i)
            gauDbIds(i).id = GIDDB.TR
            gauDbIds(i).strNf = NF_DBTRUCK
            gauDbIds(i).strDes = lng_Gets(IDS.DB_Truck)
            gauDbIds(i).copyright = False
        End If

        ' True exactly when at least one file was added.
        b = IIf(i > -1, True, False)

        db_GetDBList = b
    End Function

    ''' <summary>
    ''' Returns 0 on success, -1 when the file is shorter than the 44-byte header, or Err.Number
    ''' when an exception occurs. Besides filling uHead, it reads the level count, the language
    ''' count and the string table address for the language idLngg.
    ''' </summary>
    Public Function db_ReadHeader(ByVal strF As String, ByVal idLngg As LNGG) As Integer
        Dim bytebuf() As Byte
        Dim intlng As Integer
        Dim k As Integer
        Dim i As UInt32
        Dim UIntTmp As UInt32

        Dim ret As Integer = 0
        Dim stream As FileStream = Nothing
        Try

            stream = File.OpenRead(strF)
            ' 2 + 2 bytes plus ten 4-byte fields make up the 44 bytes. The Finally block still
            ' closes the stream on this early return.
            If stream.Length < 44 Then
                Return -1
            End If

            ReDim bytebuf(43)
            stream.Read(bytebuf, 0, 44)

            ' Big-endian 16-bit value: bytes 01 02 give 1*256 + 2 = 258.
            uHead.TypeDB = bytebuf(0) * 256 + bytebuf(1)
            uHead.VersioneDB = bytebuf(2) * 256 + bytebuf(3)

            k = 4

            'DimDB 
            UIntTmp = 0
            ' Big-endian 32-bit value built in the UInt32 i, so 255 * 16777216 still fits: bytes
            ' 00 00 01 2C give 256 + 44 = 300.
            i = bytebuf(k + 0)
            i = i * 16777216
            UIntTmp = UIntTmp + i
            i = bytebuf(k + 1)
            i = i * 65536
            UIntTmp = UIntTmp + i
            i = bytebuf(k + 2)
            i = i * 256
            UIntTmp = UIntTmp + i
            i = bytebuf(k + 3)
            i = i * 1
            UIntTmp = UIntTmp + i
            '
            uHead.DimDB = UIntTmp

            ' Each field advances k by 4, which keeps the reads aligned with the @ offsets in
            ' UDT_DBHEADER.
            k = k + 4

            'DimAreaPtr
            UIntTmp = 0
            i = bytebuf(k + 0)
            i = i * 16777216
            UIntTmp = UIntTmp + i
            i = bytebuf(k + 1)
            i = i * 65536
            UIntTmp = UIntTmp + i
            i = bytebuf(k + 2)
            i = i * 256
            UIntTmp = UIntTmp + i
            i = bytebuf(k + 3)
            i = i * 1
            UIntTmp = UIntTmp + i
            '
            uHead.DimAreaPtr = UIntTmp

            k = k + 4

            'ptrAreaMSGValori
            UIntTmp = 0
            i = bytebuf(k + 0)
            i = i * 16777216
            UIntTmp = UIntTmp + i
            i = bytebuf(k + 1)
            i = i * 65536
            UIntTmp = UIntTmp + i
            i = bytebuf(k + 2)
            i = i * 256
            UIntTmp = UIntTmp + i
            i = bytebuf(k + 3)
            i = i * 1
            UIntTmp = UIntTmp + i
            '
            uHead.ptrAreaMSGValori = UIntTmp

            k = k + 4

            'ptrAreaSelezioneAuto
            UIntTmp = 0
            i = bytebuf(k + 0)
            i = i * 16777216
            UIntTmp = UIntTmp + i
            i = bytebuf(k + 1)
            i = i * 65536
            UIntTmp = UIntTmp + i
            i = bytebuf(k + 2)
            i = i * 256
            UIntTmp = UIntTmp + i
            i = bytebuf(k + 3)
            i = i * 1
            UIntTmp = UIntTmp + i
            '
            uHead.ptrAreaSelezioneAuto = UIntTmp

            k = k + 4

            'ptrAreaDatiAuto
            UIntTmp = 0
            i = bytebuf(k + 0)
            i = i * 16777216
            UIntTmp = UIntTmp + i
            i = bytebuf(k + 1)
            i = i * 65536
            UIntTmp = UIntTmp + i
            i = bytebuf(k + 2)
            i = i * 256
            UIntTmp = UIntTmp + i
            i = bytebuf(k + 3)
            i = i * 1
            UIntTmp = UIntTmp + i
            '
            uHead.ptrAreaDatiAuto = UIntTmp

            k = k + 4

            'ptrAreaDiagnostica_1105
            UIntTmp = 0
            i = bytebuf(k + 0)
            i = i * 16777216
            UIntTmp = UIntTmp + i
            i = bytebuf(k + 1)
            i = i * 65536
            UIntTmp = UIntTmp + i
            i = bytebuf(k + 2)
            i = i * 256
            UIntTmp = UIntTmp + i
            i = bytebuf(k + 3)
            i = i * 1
            UIntTmp = UIntTmp + i
            '
            uHead.ptrAreaDiagnostica_1105 = UIntTmp

            k = k + 4

            'ptrAreaDiagnostica
            UIntTmp = 0
            i = bytebuf(k + 0)
            i = i * 16777216
            UIntTmp = UIntTmp + i
            i = bytebuf(k + 1)
            i = i * 65536
            UIntTmp = UIntTmp + i
            i = bytebuf(k + 2)
            i = i * 256
            UIntTmp = UIntTmp + i
            i = bytebuf(k + 3)
            i = i * 1
            UIntTmp = UIntTmp + i
            '
            uHead.ptrAreaDiagnostica = UIntTmp

            k = k + 4

            'ptrAreaEsiti
            UIntTmp = 0
            i = bytebuf(k + 0)
            i = i * 16777216
            UIntTmp = UIntTmp + i
            i = bytebuf(k + 1)
            i = i * 65536
            UIntTmp = UIntTmp + i
            i = bytebuf(k + 2)
            i = i * 256
            UIntTmp = UIntTmp + i
            i = bytebuf(k + 3)
            i = i * 1
            UIntTmp = UIntTmp + i
            '
            uHead.ptrAreaEsiti = UIntTmp

            k = k + 4

            'ptrAreaMSGLingua
            UIntTmp = 0
            i = bytebuf(k + 0)
            i = i * 16777216
            UIntTmp = UIntTmp + i
            i = bytebuf(k + 1)
            i = i * 65536
            UIntTmp = UIntTmp + i
            i = bytebuf(k + 2)
            i = i * 256
            UIntTmp = UIntTmp + i
            i = bytebuf(k + 3)
            i = i * 1
            UIntTmp = UIntTmp + i
            '
            uHead.ptrAreaMSGLingua = UIntTmp

            k = k + 4

            'ptrTblBlockMsg
            UIntTmp = 0
            i = bytebuf(k + 0)
            i = i * 16777216
            UIntTmp = UIntTmp + i
            i = bytebuf(k + 1)
            i = i * 65536
            UIntTmp = UIntTmp + i
            i = bytebuf(k + 2)
            i = i * 256
            UIntTmp = UIntTmp + i
            i = bytebuf(k + 3)
            i = i * 1
            UIntTmp = UIntTmp + i
            '
            uHead.ptrTblBlockMsg = UIntTmp

            k = k + 4

            'upd selezione
            '----------------------------------
            'A Selezione auto
            stream.Seek(uHead.ptrAreaSelezioneAuto, SeekOrigin.Begin)
            ' The selection area starts with a 2-byte level count, and app_ReadLevel finds the
            ' root level header two bytes past it. uLevel is then sized with that count as its
            ' upper bound.
            ReDim bytebuf(1)
            stream.Read(bytebuf, 0, 2)
            ' Built as an Integer and stored into Int16, so a high byte of 0x80 or more overflows;
            ' the Catch turns that into a non-zero return.
            uHead.numLivelliSelAuto = bytebuf(0) * 256 + bytebuf(1)

            'A Preparo spazio
            ReDim uLevel(uHead.numLivelliSelAuto)

            'upd lingue
            '----------------------------------
            Dim lng As Integer

            ' The language area holds a 2-byte count followed by one 4-byte string table address
            ' per language.
            stream.Seek(uHead.ptrAreaMSGLingua, SeekOrigin.Begin)
            ReDim bytebuf(1)
            stream.Read(bytebuf, 0, 2)

            k = 0
            UIntTmp = 0
            i = bytebuf(k + 0)
            i = i * 256
            UIntTmp = UIntTmp + i
            i = bytebuf(k + 1)
            i = i * 1
            UIntTmp = UIntTmp + i
            '
            uHead.numLingue = UIntTmp

            k = k + 2

            'puntatore
            lng = CInt(idLngg)
            ' Entry address for language lng: for lng = 2 the read starts at ptrAreaMSGLingua + 2
            ' + 8.
            stream.Seek(uHead.ptrAreaMSGLingua + 2 + lng * 4, SeekOrigin.Begin)
            ReDim bytebuf(3)
            stream.Read(bytebuf, 0, 4)

            k = 0
            UIntTmp = 0
            i = bytebuf(k + 0)
            i = i * 16777216
            UIntTmp = UIntTmp + i
            i = bytebuf(k + 1)
            i = i * 65536
            UIntTmp = UIntTmp + i
            i = bytebuf(k + 2)
            i = i * 256
            UIntTmp = UIntTmp + i
            i = bytebuf(k + 3)
            i = i * 1
            UIntTmp = UIntTmp + i
            '
            uHead.ptrLingua = UIntTmp

            k = k + 4 ' = 4

            ' The Finally block closes the stream again; calling FileStream.Close more than once
            ' is allowed.
            stream.Close()

            ' Leaves a single empty entry, so uList(0) exists for the first FORWARD call at level
            ' 0.
            ReDim uList(0) ' azz per prima selezione

        Catch ex As Exception
            ' A non-zero Err.Number tells the caller that the header is incomplete.
            ret = Err.Number
        Finally
            If stream IsNot Nothing Then stream.Close()
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Returns the number of entries, or of data pairs for DATA, and writes the strings to astr0
    ''' (and astr1 for DATA). It returns -1 when a helper fails or an exception occurs. A helper
    ''' reports failure with a positive code, which jumps past the assignment of ret.
    ''' </summary>
    Public Function db_DbScroll(ByVal come As DBAUTO_NEXTLVL _
    , ByVal id As Integer _
    , ByVal lvl As Integer _
    , ByRef astr0() As String _
    , ByRef astr1() As String) As Integer

        Dim i As Integer
        Dim addrlevel As UInt32
        Dim ret As Integer = -1

        Try
            Select Case come
                Case DBAUTO_NEXTLVL.FORWARD

                    ' IIf evaluates both arguments, so uList(id) must be a valid index even at lvl
                    ' = 0. Address 0 makes app_ReadLevel and app_ReadVoceList use the root header.
                    addrlevel = IIf(lvl = 0, 0, uList(id).ptr)

                    ' Fills uLevel(lvl) with the entry count and parent address before the entries
                    ' are read.
                    i = app_ReadLevel(gstrNfDb, addrlevel, lvl)
                    If i > 0 Then GoTo errdbscroll

                    i = app_ReadVoceList(gstrNfDb, uLevel(lvl).TotVoci, addrlevel)
                    If i > 0 Then GoTo errdbscroll

                    ' With TotVoci = 0 this becomes ReDim astr0(-1), an empty array.
                    ReDim astr0(uLevel(lvl).TotVoci - 1)
                    For i = 0 To uLevel(lvl).TotVoci - 1
                        astr0(i) = uList(i).str
                    Next i

                    ret = uLevel(lvl).TotVoci

                ' Going back, uList holds the list of level lvl, so uList(id) would not point to
                ' the right level. The parent list is first reloaded from uLevel(lvl).PtrPadre,
                ' and id must then index that parent list.
                Case DBAUTO_NEXTLVL.BACKWARD
                    '-------------------------------
                    'prima rileggo padre di lvl per recuperare la lista padre
                    'della lista, attraverso il corrispondente id
                    If lvl > 0 Then
                        ' Uses the entry count stored for level lvl - 1, so that level must have
                        ' been read earlier in the same walk.
                        i = app_ReadVoceList(gstrNfDb _
                        , uLevel(lvl - 1).TotVoci _
                        , uLevel(lvl).PtrPadre _
                        )
                        If i > 0 Then GoTo errdbscroll
                    End If


                    ' From here on the code matches FORWARD, but uList(id) now refers to the
                    ' reloaded parent list.
                    addrlevel = IIf(lvl = 0, 0, uList(id).ptr)

                    i = app_ReadLevel(gstrNfDb, addrlevel, lvl)
                    If i > 0 Then GoTo errdbscroll

                    i = app_ReadVoceList(gstrNfDb, uLevel(lvl).TotVoci, addrlevel)
                    If i > 0 Then GoTo errdbscroll

                    ReDim astr0(uLevel(lvl).TotVoci - 1)
                    For i = 0 To uLevel(lvl).TotVoci - 1
                        astr0(i) = uList(i).str
                    Next i

                    ret = uLevel(lvl).TotVoci

                Case DBAUTO_NEXTLVL.DATA

                    ' Reads six bytes of the data record into uLevel(lvl) as a level header. This
                    ' replaces the stored TotVoci and PtrPadre for that level.
                    i = app_ReadLevel(gstrNfDb, uList(id).ptr, lvl)
                    If i > 0 Then GoTo errdbscroll

                    i = app_ReadData(gstrNfDb, uList(id).ptr)
                    If i > 0 Then GoTo errdbscroll

                    ' Arrays are reference types, so the caller gets the same arrays that uDati
                    ' holds until the next app_ReadData replaces them.
                    astr0 = uDati.astrDes
                    astr1 = uDati.astrDat

                    ' The number of description/data pairs.
                    ret = uDati.astrDat.Length
            End Select

        Catch err As Exception
        End Try

' Reached on success and through GoTo alike; ret is still -1 if no branch completed.
errdbscroll:
        Return ret

    End Function

    ''' <summary>
    ''' Loads the 6-byte level header at addrlevel into uLevel(intLvl), using ptrAreaSelezioneAuto +
    ''' 2 when addrlevel is 0. Returns 0 or Err.Number and shows a message box on failure. intLvl
    ''' must lie within the bounds that db_ReadHeader gave uLevel.
    ''' </summary>
    Public Function app_ReadLevel(ByVal strF As String, ByVal addrlevel As UInt32, ByVal intLvl As Integer) As Integer
        Dim bytebuf() As Byte
        Dim k As Integer
        Dim i As UInt32
        Dim UIntTmp As UInt32

        Dim ret As Integer = 0
        Dim stream As FileStream = Nothing
        Try
            stream = File.OpenRead(strF)

            'Tot Record
            UIntTmp = IIf(addrlevel = 0, uHead.ptrAreaSelezioneAuto + 2, addrlevel)
            ' Address 0 stands for the root level, which sits right after the 2-byte level count.
            stream.Seek(UIntTmp, SeekOrigin.Begin)

            ReDim bytebuf(5)
            stream.Read(bytebuf, 0, 6)

            k = 0

            ' Big-endian count of the entries that app_ReadVoceList reads next.
            uLevel(intLvl).TotVoci = bytebuf(k + 0) * 256 + bytebuf(k + 1)

            k = k + 2 ' Salto TotVoci

            'ptr padre
            UIntTmp = 0
            i = bytebuf(k + 0)
            i = i * 16777216
            UIntTmp = UIntTmp + i
            i = bytebuf(k + 1)
            i = i * 65536
            UIntTmp = UIntTmp + i
            i = bytebuf(k + 2)
            i = i * 256
            UIntTmp = UIntTmp + i
            i = bytebuf(k + 3)
            i = i * 1
            UIntTmp = UIntTmp + i
            '
            uLevel(intLvl).PtrPadre = UIntTmp

            k = k + 4

            stream.Close()

        Catch ex As Exception
            ret = Err.Number
            MessageBox.Show("app_ReadLevel() Error " & Err.Number & vbCrLf & Err.Description)
            If stream IsNot Nothing Then stream.Close()
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Returns string number quale from the zero-terminated table at base. It counts zero bytes,
    ''' keeps the bytes read while exactly quale zeros have passed, and stops at zero number quale +
    ''' 1. For table bytes "AB\0CD\0EF\0" and quale = 2 it returns "EF". The stream is left just
    ''' after that terminator.
    ''' </summary>
    Private Function ReadMsg( _
    ByVal sin As FileStream, _
    ByVal base As UInt32, _
    ByVal quale As Integer _
    ) As String

        Dim num As Integer
        Dim bb As Byte
        Dim Found As Boolean
        Dim cnt As Integer
        Dim strMsg As String
        Dim uilng As UInt32

        ' Every call seeks first, so callers can interleave lookups with their own reads as long
        ' as they seek again afterwards.
        sin.Seek(base, SeekOrigin.Begin)

        ReadMsg = ""

        num = 0
        cnt = 0
        strMsg = ""
        Found = False

        Do Until Found
            ' ReadByte returns -1 at the end of the stream; converting -1 to Byte raises an
            ' overflow that the caller's Try handles.
            bb = sin.ReadByte()

            cnt += 1
            If bb = 0 Then
                'a Ho beccato uno 0
                num += 1 ' contatore 0
                If num <= quale Then
                Else
                    Found = True
                End If
            Else
                If num = quale Then
                    ' Each byte becomes one character through Chr.
                    strMsg = strMsg & Chr(bb)
                End If
            End If
        Loop

        uilng = Len(strMsg)

        ' For TypeDB of 10 or more, the string and its length go to I007crypt in AC788lib.dll
        ' together with the value TypeDB * 65536 + VersioneDB.
        If uHead.TypeDB >= 10 Then
            I007crypt(strMsg, uHead.TypeDB * 65536 + uHead.VersioneDB, uilng)
        End If

        ReadMsg = strMsg
    End Function

    ''' <summary>
    ''' Reads quante 6-byte entries that follow the level header at addrlevel (or the root header
    ''' when addrlevel is 0) into a freshly sized uList, and resolves each id to text. Returns 0 or
    ''' Err.Number, showing a message box on failure.
    ''' </summary>
    Public Function app_ReadVoceList(ByVal strF As String, ByVal quante As Integer, ByVal addrlevel As UInt32) As Integer
        Dim i As Integer
        Dim bytebuf() As Byte
        Dim k As Integer
        Dim UIntTmp As UInt32

        Dim ret As Integer = 0
        Dim stream As FileStream = Nothing
        Try
            stream = File.OpenRead(strF)

            'Tot Record
            ReDim uList(quante - 1)
            ' ReadMsg moves the shared stream, so every entry is located by a fresh seek: for
            ' addrlevel 1000 and i = 2 it reads at 1000 + 6 + 12 = 1018. The 6 skips the level's
            ' own TotVoci and PtrPadre.
            For i = 0 To quante - 1
                UIntTmp = IIf(addrlevel = 0, uHead.ptrAreaSelezioneAuto + 2, addrlevel)
                stream.Seek(UIntTmp + 6 + (6 * i), SeekOrigin.Begin)

                ReDim bytebuf(5)
                stream.Read(bytebuf, 0, 6)

                k = 0

                'id
                uList(i).id = bytebuf(k + 0) * 256 + bytebuf(k + 1)
                k += 2

                'ptr
                UIntTmp = 0
                Dim UInttmp2 As UInt32

                UInttmp2 = bytebuf(k + 0)
                UInttmp2 = UInttmp2 * 16777216
                UIntTmp = UIntTmp + UInttmp2
                UInttmp2 = bytebuf(k + 1)
                UInttmp2 = UInttmp2 * 65536
                UIntTmp = UIntTmp + UInttmp2
                UInttmp2 = bytebuf(k + 2)
                UInttmp2 = UInttmp2 * 256
                UIntTmp = UIntTmp + UInttmp2
                UInttmp2 = bytebuf(k + 3)
                UInttmp2 = UInttmp2 * 1
                UIntTmp = UIntTmp + UInttmp2

                uList(i).ptr = UIntTmp
                '
                'cerco 'base puntatore stringhe, cerco quale, id;
                uList(i).str = ReadMsg(stream, uHead.ptrAreaMSGValori, uList(i).id)
            Next i

            stream.Close()

        Catch ex As Exception
            ret = Err.Number
            MessageBox.Show("app_ReadVoceList() Error " & Err.Number & vbCrLf & Err.Description)
            If stream IsNot Nothing Then stream.Close()
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Reads a data record at addrlevel: a 2-byte value stored in intCarica, a 2-byte pair count N,
    ''' N pairs of 2-byte string ids, then a 2-byte diagnostic table id. Returns 0 or Err.Number,
    ''' showing a message box on failure.
    ''' </summary>
    Public Function app_ReadData(ByVal strF As String, ByVal addrlevel As UInt32) As Integer
        Dim i As Integer
        Dim bytebuf() As Byte

        Dim ret As Integer = 0
        Dim stream As FileStream = Nothing
        Try
            stream = File.OpenRead(strF)

            Dim Carica As UInt16
            Dim TotTraduzioni As UInt16

            Dim descr() As UInt16
            Dim daton() As UInt16

            Dim descrl As UInt16
            Dim datonl As UInt16

            Dim e As Integer
            Dim udesc As UInt16
            Dim udat As UInt16

            Dim uaddrlevel As UInt32

            uaddrlevel = addrlevel

            stream.Seek(uaddrlevel, SeekOrigin.Begin)

            ReDim bytebuf(3)

            stream.Read(bytebuf, 0, 4)

            Dim uitmp1 As UInt16
            Dim uitmp2 As UInt16

            uitmp1 = 0
            uitmp2 = bytebuf(0)
            uitmp2 = uitmp2 * 256
            uitmp1 = uitmp1 + uitmp2
            '
            uitmp2 = bytebuf(1)
            uitmp2 = uitmp2 * 1
            uitmp1 = uitmp1 + uitmp2
            '
            Carica = uitmp1

            'ok, memorizzo la carica
            'memorizzo le coppie id in un vettore, il dato in un vettore
            'ricerco l'id, poi prendo il dato e lo visualizzo.
            '
            uDati.intCarica = Carica
            '   '------------------------

            uitmp1 = 0
            uitmp2 = bytebuf(2)
            uitmp2 = uitmp2 * 256
            uitmp1 = uitmp1 + uitmp2
            '
            uitmp2 = bytebuf(3)
            uitmp2 = uitmp2 * 1
            uitmp1 = uitmp1 + uitmp2
            '
            TotTraduzioni = uitmp1

            ReDim daton(TotTraduzioni - 1)
            ReDim descr(TotTraduzioni - 1)
            e = 0
            ' Pairs are read back to back from the current position, with no seek between them.
            For i = 0 To TotTraduzioni - 1
                ReDim bytebuf(3)
                stream.Read(bytebuf, 0, 4)
                uitmp1 = 0
                uitmp2 = bytebuf(0)
                uitmp2 = uitmp2 * 256
                uitmp1 = uitmp1 + uitmp2
                '
                uitmp2 = bytebuf(1)
                uitmp2 = uitmp2 * 1
                uitmp1 = uitmp1 + uitmp2
                '
                descrl = uitmp1

                uitmp1 = 0
                uitmp2 = bytebuf(2)
                uitmp2 = uitmp2 * 256
                uitmp1 = uitmp1 + uitmp2
                '
                uitmp2 = bytebuf(3)
                uitmp2 = uitmp2 * 1
                uitmp1 = uitmp1 + uitmp2
                '
                datonl = uitmp1

                descr(i) = descrl
                daton(i) = datonl
            Next i

            'tabella switch diagnostica
            ReDim bytebuf(1)
            stream.Read(bytebuf, 0, 2)
            uitmp1 = 0
            uitmp2 = bytebuf(0)
            uitmp2 = uitmp2 * 256
            uitmp1 = uitmp1 + uitmp2
            '
            uitmp2 = bytebuf(1)
            uitmp2 = uitmp2 * 1
            uitmp1 = uitmp1 + uitmp2
            '
            uDati.IdTabellaDiagnostica = uitmp1
            ' Both arrays get N slots, matching the pair count read above.
            ReDim uDati.astrDes(TotTraduzioni - 1)
            ReDim uDati.astrDat(TotTraduzioni - 1)

            For i = 0 To uDati.astrDes.Length - 1
                udesc = descr(i)
                udat = daton(i)
                Dim ulBit As UInt16
                Dim fBit As Boolean

                ' Bit 15 selects the table. 0x8005 clears to 5 and is looked up in the language
                ' table at ptrLingua, while 0x0005 stays 5 and is looked up in the
                ' ptrAreaMSGValori table.
                ulBit = udesc And &H7FFF
                fBit = IIf(ulBit = udesc, False, True)

                'Testo da lingua
                If fBit Then
                    udesc = udesc And &H7FFF
                    uDati.astrDes(i) = ReadMsg(stream, uHead.ptrLingua, udesc)
                Else
                    uDati.astrDes(i) = ReadMsg(stream, uHead.ptrAreaMSGValori, udesc)
                End If

                '******************************************
                ulBit = udat And &H7FFF
                fBit = IIf(ulBit = udat, False, True)

                'Testo da lingua
                If fBit Then
                    udat = udat And &H7FFF
                    uDati.astrDat(i) = ReadMsg(stream, uHead.ptrLingua, udat)
                Else
                    uDati.astrDat(i) = ReadMsg(stream, uHead.ptrAreaMSGValori, udat)
                End If
            Next i

            stream.Close()

        Catch ex As Exception
            ret = Err.Number
            MessageBox.Show("app_ReadData() Error " & Err.Number & vbCrLf & Err.Description)
            If stream IsNot Nothing Then stream.Close()
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' For the EU file only: scales the four readings by 10 and finds the temperature interval that
    ''' contains TAmbient. It interpolates six thresholds from the table chosen by
    ''' Dato_TabellaDiagnostica, rates HP, LP and Tventola with digits 0, 1 or 2, and uses the three
    ''' digits to pick a result list of string pairs for astrF and astrR. Returns the pair count, 0
    ''' for another file, or -1 on an exception.
    ''' </summary>
    Public Function db_Read_AreaDiagnostica( _
    ByVal TAmbient As Single, _
    ByVal HP As Single, _
    ByVal LP As Single, _
    ByVal Tventola As Single, _
    ByVal Dato_TabellaDiagnostica As UInt16, _
    ByRef astrF() As String, _
    ByRef astrR() As String) As Integer

        Dim sF(5) As Single
        Dim bytebuf() As Byte
        Dim appoggio(11) As UInt16
        Dim Uinternal(2) As Int16
        Dim Fle() As UInt16
        Dim arrayFreq() As UInt16

        Dim j As Integer
        Dim k As Int16
        Dim i As Int16
        Dim iniz As Int16

        Dim descr As UInt16
        Dim daton As UInt16

        Dim OldFreq As UInt16
        Dim actByte As UInt16
        Dim totEntryFreq As UInt16

        Dim cercoOffset As Int16
        Dim Pos As Int16
        Dim valoreCarica As Int16
        Dim totIndiciFreq As Int16 = 0

        Dim oitmp1 As Int16
        Dim oitmp2 As Int16

        Dim Untw1 As UInt16
        Dim Untw2 As UInt16

        Dim UIntTmp As UInt32
        Dim UIntTmp2 As UInt32
        Dim DiagnAddr As UInt32
        Dim lbl_punt_tab As UInt32
        Dim lbl_esiti As UInt32

        Dim ulBit As UInt16
        Dim fBit As Boolean

        Dim strMsg As String

        db_Read_AreaDiagnostica = 0

        ' For any other database the function returns 0 and leaves astrF and astrR untouched.
        If Path.GetFileName(gstrNfDb) <> NF_DBEU Then Exit Function

        ' Opened outside the Try, so an exception from File.OpenRead reaches the caller instead of
        ' producing -1.
        Dim stream As FileStream = File.OpenRead(gstrNfDb)

        'multiply temp ambiente, convert to integer
        Dim taL As Int16
        Dim HpL As Int16
        Dim LpL As Int16
        Dim tmpvenL As Int16

        ' Tenths as whole numbers: 25.3 becomes 253. CInt rounds halves to the nearest even
        ' number.
        taL = CInt(TAmbient * 10)
        HpL = CInt(HP * 10)
        LpL = CInt(LP * 10)
        tmpvenL = CInt(Tventola * 10)

        Try
            stream.Seek(uHead.ptrAreaDiagnostica, SeekOrigin.Begin)

            ReDim bytebuf(7)
            ' The diagnostic area starts with two 16-bit counts and a 4-byte address; only the
            ' second count, the number of temperature breakpoints, is used below.
            stream.Read(bytebuf, 0, 8)

            'numero trattini di taratura
            Untw1 = bytebuf(0) * 256 + bytebuf(1)
            Untw2 = bytebuf(2) * 256 + bytebuf(3)

            k = 4

            'quattro byte DiagnAddr
            UIntTmp = 0
            UIntTmp2 = bytebuf(k + 0)
            UIntTmp2 = UIntTmp2 * 16777216
            UIntTmp = UIntTmp + UIntTmp2
            UIntTmp2 = bytebuf(k + 1)
            UIntTmp2 = UIntTmp2 * 65536
            UIntTmp = UIntTmp + UIntTmp2
            UIntTmp2 = bytebuf(k + 2)
            UIntTmp2 = UIntTmp2 * 256
            UIntTmp = UIntTmp + UIntTmp2
            UIntTmp2 = bytebuf(k + 3)
            UIntTmp2 = UIntTmp2 * 1
            UIntTmp = UIntTmp + UIntTmp2
            '
            DiagnAddr = UIntTmp

            ReDim bytebuf(Untw2 * 2 - 1)
            ' The breakpoints follow the 8-byte block directly, so this read continues without a
            ' seek.
            stream.Read(bytebuf, 0, Untw2 * 2)

            k = 0

            ReDim Fle(Untw2 - 1)

            ' The body's j = j + 1 together with Next moves two bytes per pass, so k ends equal to
            ' Untw2.
            For j = 0 To Untw2 * 2 - 1
                actByte = bytebuf(j) * 256 + bytebuf(j + 1)
                Fle(k) = actByte
                j = j + 1

                k = k + 1
            Next j

            ' iniz becomes the first breakpoint above taL. With Fle = 100, 200, 300 and taL = 250,
            ' iniz is 2, and the interval used is 200 to 300.
            For j = 0 To k - 1
                If taL - Fle(j) < 0 Then
                    iniz = j
                    Exit For
                End If
            Next j

            ' Outside the breakpoint range no interpolation happens, and all three ratings below
            ' fall back to 1.
            If taL < Fle(0) Or taL > Fle(k - 1) Then
                iniz = -1
            End If
            '
            If taL = Fle(k - 1) Then
                ' A value equal to the last breakpoint has no greater breakpoint, so the loop sets
                ' nothing; iniz is forced to the last interval instead.
                iniz = k - 1
            End If

            '================================================================
            ReDim bytebuf((Dato_TabellaDiagnostica + 1) * 4 - 1)
            ' Reads table addresses 0 to Dato_TabellaDiagnostica in sequence and keeps only the
            ' last one: for Dato_TabellaDiagnostica = 2 it reads 12 bytes and uses bytes 8 to 11.
            stream.Read(bytebuf, 0, (Dato_TabellaDiagnostica + 1) * 4)

            For j = 0 To (Dato_TabellaDiagnostica + 1) * 4 - 1
                UIntTmp = 0
                UIntTmp2 = bytebuf(j + 0)
                UIntTmp2 = UIntTmp2 * 16777216
                UIntTmp = UIntTmp + UIntTmp2
                UIntTmp2 = bytebuf(j + 1)
                UIntTmp2 = UIntTmp2 * 65536
                UIntTmp = UIntTmp + UIntTmp2
                UIntTmp2 = bytebuf(j + 2)
                UIntTmp2 = UIntTmp2 * 256
                UIntTmp = UIntTmp + UIntTmp2
                UIntTmp2 = bytebuf(j + 3)
                UIntTmp2 = UIntTmp2 * 1
                UIntTmp = UIntTmp + UIntTmp2
                '
                lbl_punt_tab = UIntTmp
                j = j + 3
            Next j

            stream.Seek(lbl_punt_tab, SeekOrigin.Begin)

            ' The selected table holds six rows of Untw2 values that line up with the breakpoints
            ' in Fle.
            If iniz <> -1 Then

                cercoOffset = 0
                Pos = 0
                ' From each row, the values at columns iniz - 1 and iniz are stored as a pair,
                ' which fills appoggio(0..11) with six pairs.
                Do
                    ReDim bytebuf(Untw2 * 2 - 1)
                    stream.Read(bytebuf, 0, Untw2 * 2)
                    k = 0
                    For j = 0 To Untw2 * 2 - 1
                        actByte = bytebuf(j) * 256 + bytebuf(j + 1)
                        If k = iniz Then
                            appoggio(cercoOffset) = OldFreq
                            cercoOffset = cercoOffset + 1
                            appoggio(cercoOffset) = actByte
                            cercoOffset = cercoOffset + 1
                        End If
                        OldFreq = actByte
                        j = j + 1
                        k = k + 1
                    Next j
                    Pos = Pos + 1
                Loop Until Pos > 5

                'interpolazione lineare tra le soglie
                cercoOffset = 0
                j = 0
                Do
                    ' Linear interpolation for each pair (a0, a1). With a0 = 100, a1 = 140, Fle(1)
                    ' = 200, Fle(2) = 300 and taL = 250: 40 * 50 / 100 + 100 = 120.
                    oitmp2 = (CInt(appoggio(j + 1)) - appoggio(j)) * (taL - Fle(iniz - 1))
                    oitmp1 = Fle(iniz) - Fle(iniz - 1)
                    sF(cercoOffset) = oitmp2 / oitmp1 + appoggio(j)
                    j = j + 1
                    cercoOffset = cercoOffset + 1
                    j = j + 1
                Loop Until j > 11

                ' Pairs 0 and 1 bound HP, pairs 2 and 3 bound LP, and pairs 4 and 5 bound
                ' Tventola. Below the low bound rates 1, above the high bound rates 0, and
                ' anything in between rates 2.
                If HpL < sF(0) Then
                    Uinternal(0) = 1
                ElseIf HpL > sF(1) Then
                    Uinternal(0) = 0
                Else
                    Uinternal(0) = 2
                End If

                If LpL < sF(2) Then
                    Uinternal(1) = 1
                ElseIf LpL > sF(3) Then
                    Uinternal(1) = 0
                Else
                    Uinternal(1) = 2
                End If

                If tmpvenL < sF(4) Then
                    Uinternal(2) = 1
                ElseIf tmpvenL > sF(5) Then
                    Uinternal(2) = 0
                Else
                    Uinternal(2) = 2
                End If

            Else
                Uinternal(0) = 1
                Uinternal(1) = 1
                Uinternal(2) = 1
            End If
            ' The results area starts with a table of 4-byte addresses, one for each rating
            ' combination.
            stream.Seek(uHead.ptrAreaEsiti, SeekOrigin.Begin)

            '===========================================
            ' numero tripletta

            valoreCarica = _
            app_Count_tripletta((Uinternal(0) & Uinternal(1) & Uinternal(2)).ToString())

            ReDim bytebuf(valoreCarica * 4 - 1)
            ' Reads addresses 1 to valoreCarica and keeps the last one, so code 12 reads 48 bytes
            ' and uses the twelfth address.
            stream.Read(bytebuf, 0, valoreCarica * 4)

            k = 0

            For j = 0 To valoreCarica * 4 - 1
                UIntTmp = 0
                UIntTmp2 = bytebuf(j + 0)
                UIntTmp2 = UIntTmp2 * 16777216
                UIntTmp = UIntTmp + UIntTmp2
                UIntTmp2 = bytebuf(j + 1)
                UIntTmp2 = UIntTmp2 * 65536
                UIntTmp = UIntTmp + UIntTmp2
                UIntTmp2 = bytebuf(j + 2)
                UIntTmp2 = UIntTmp2 * 256
                UIntTmp = UIntTmp + UIntTmp2
                UIntTmp2 = bytebuf(j + 3)
                UIntTmp2 = UIntTmp2 * 1
                UIntTmp = UIntTmp + UIntTmp2
                '
                lbl_esiti = UIntTmp
                j = j + 3
                k = k + 1
            Next j

            stream.Seek(lbl_esiti, SeekOrigin.Begin)

            '==========================================

            ReDim bytebuf(1)
            stream.Read(bytebuf, 0, 2)

            ' The result list holds a 2-byte pair count, then that many pairs of 2-byte string
            ' ids.
            totEntryFreq = bytebuf(0) * 256 + bytebuf(1)
            '
            ReDim bytebuf(totEntryFreq * 4 - 1)
            stream.Read(bytebuf, 0, totEntryFreq * 4)

            'carico il vettore
            k = 0
            ReDim arrayFreq(totEntryFreq * 2 - 1)

            ' Two bytes per pass, so arrayFreq ends with 2 * totEntryFreq ids and totIndiciFreq
            ' holds the same number.
            For k = 0 To totEntryFreq * 4 - 1
                arrayFreq(totIndiciFreq) = bytebuf(k) * 256 + bytebuf(k + 1)
                totIndiciFreq = totIndiciFreq + 1
                k = k + 1
            Next k

            ' One slot for each pair.
            ReDim Preserve astrF(totIndiciFreq \ 2 - 1)
            ReDim Preserve astrR(totIndiciFreq \ 2 - 1)

            i = 0

            ' Even positions hold the text for astrF and odd positions the text for astrR; both
            ' follow the bit 15 table rule used in app_ReadData.
            For j = 0 To totIndiciFreq - 1
                descr = arrayFreq(j)
                ulBit = arrayFreq(j) And &H7FFF
                fBit = IIf(ulBit = descr, False, True)

                If fBit Then
                    descr = descr And &H7FFF
                    strMsg = ReadMsg(stream, uHead.ptrLingua, descr)
                Else
                    strMsg = ReadMsg(stream, uHead.ptrAreaMSGValori, descr)
                End If

                astrF(i) = strMsg
                '
                daton = arrayFreq(j + 1)
                ulBit = arrayFreq(j + 1) And &H7FFF
                fBit = IIf(ulBit = daton, False, True)

                If fBit Then
                    daton = daton And &H7FFF
                    strMsg = ReadMsg(stream, uHead.ptrLingua, daton)
                Else
                    strMsg = ReadMsg(stream, uHead.ptrAreaMSGValori, daton)
                End If

                astrR(i) = strMsg
                j = j + 1
                i = i + 1
            Next j

            stream.Close()

            ' i counts the resolved pairs.
            db_Read_AreaDiagnostica = i

        Catch ex As Exception
            db_Read_AreaDiagnostica = -1

            stream.Close()
        End Try
    End Function

    ''' <summary>
    ''' Treats the three characters as base-3 digits and returns their value plus one: "000" gives
    ''' 1, "102" gives 9 + 0 + 2 + 1 = 12, and "222" gives 27. Any other text leaves the Select and
    ''' returns 0.
    ''' </summary>
    Private Function app_Count_tripletta(ByVal trip As String) As Int16
        Select Case (trip)
            Case "000" : Return (1)
            Case "001" : Return (2)
            Case "002" : Return (3)
            Case "010" : Return (4)
            Case "011" : Return (5)
            Case "012" : Return (6)
            Case "020" : Return (7)
            Case "021" : Return (8)
            Case "022" : Return (9)
            Case "100" : Return (10)
            Case "101" : Return (11)
            Case "102" : Return (12)
            Case "110" : Return (13)
            Case "111" : Return (14)
            Case "112" : Return (15)
            Case "120" : Return (16)
            Case "121" : Return (17)
            Case "122" : Return (18)
            Case "200" : Return (19)
            Case "201" : Return (20)
            Case "202" : Return (21)
            Case "210" : Return (22)
            Case "211" : Return (23)
            Case "212" : Return (24)
            Case "220" : Return (25)
            Case "221" : Return (26)
            Case "222" : Return (27)


        End Select
    End Function

    ''' <summary>
    ''' Formats VersioneDB according to the TypeDb argument. From 10 upward, the tens and the ones
    ''' of a decimal value are used, so 23 shows as "2.3". Below 10, the high and low byte are used,
    ''' so 258 shows as "1.2". The version itself always comes from uHead.
    ''' </summary>
    Public Function ShowDbVersion(ByVal TypeDb As UInt16) As String
        If TypeDb >= 10 Then
            Return (lng_Gets(IDS.Versione_abilitata) & ": rel. " & uHead.VersioneDB \ 10 & "." & uHead.VersioneDB Mod 10)
        Else
            Return (lng_Gets(IDS.Versione_abilitata) & ": rel. " & uHead.VersioneDB \ 256 & "." & uHead.VersioneDB Mod 256)
        End If
    End Function

End Module
