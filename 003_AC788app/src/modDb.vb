''' <summary>
''' Reads a proprietary big-endian database file that drives a layered vehicle selection,
''' per-vehicle data tables and a diagnostic lookup. db_GetDBList finds which of the three known
''' files exist in the application folder. db_ReadHeader fills the shared uHead header and sizes
''' uLevel, and must run before any other reader, because every seek is based on its pointers.
''' db_DbScroll opens the file named by gstrNfDb and walks the levels through app_ReadLevel,
''' app_ReadVoceList and app_ReadData, which leave their results in the module-level uLevel, uList
''' and uDati between calls. Texts come from zero-separated message areas through ReadMsg, and
''' db_Read_AreaDiagnostica interpolates limit tables against an ambient temperature to pick result
''' messages.
''' </summary>
Module modDb
    ''' <summary>
    ''' EU is 0 and each following member is one higher, so AU, TR, UNKNOWN and last are 1 to 4.
    ''' </summary>
    Public Enum GIDDB
        EU = 0
        AU
        TR
        UNKNOWN
        last
    End Enum
    ''' <summary>
    ''' One entry per database file found by db_GetDBList; idmenu is not set there.
    ''' </summary>
    Public Structure GUDT_DB
        Public id As GIDDB
        Public strNf As String
        Public strDes As String
        Public idmenu As Integer
        Public copyright As Boolean
    End Structure
    Public gblnDbOnLine As Boolean = False
    ''' <summary>
    ''' Grown one slot at a time by db_GetDBList with ReDim Preserve; it stays Nothing when no
    ''' database file exists.
    ''' </summary>
    Public gauDbIds() As GUDT_DB
    Public gidDbSel As Integer = -1
    Public Const NF_DBEU As String = "dbecold.db"
    Public Const NF_DBAU As String = "dbaustralia.db"
    Public Const NF_DBTRUCK As String = "dbtruck.db"
    ''' <summary>
    ''' Full path opened by db_DbScroll and db_Read_AreaDiagnostica; the diagnostic reader compares
    ''' only its file-name part with NF_DBEU.
    ''' </summary>
    Public gstrNfDb As String

    Public ias As Integer = -1
    Public astr As String()

    ''' <summary>
    ''' External routine that ReadMsg calls on each message text, passing a key built from TypeDB
    ''' and VersioneDB and the text length.
    ''' </summary>
    Private Declare Sub I007crypt Lib "AC788lib.dll" (ByVal s As String, ByVal Id As UInt32, ByVal slen As UInt32)


    ''' <summary>
    ''' DBHEADER(.DB)
    ''' </summary>
    Public Structure UDT_DBHEADER
        ''' <summary>
        ''' The fixed part is 44 (&amp;H2C) bytes on disk: two UInt16 followed by ten UInt32, all
        ''' stored most significant byte first and read in this field order.
        ''' </summary>
        Public TypeDB As UInt16                ' tipo file  0x0010
        Public VersioneDB As UInt16            ' versione database (25 -> 2.5)

        Public DimDB As UInt32                 ' dimensione tot.db

        Public DimAreaPtr As UInt32            ' dimensione area punatori e database
        Public ptrAreaMSGValori As UInt32      ' ptr area descrizioni valori
        Public ptrAreaSelezioneAuto As UInt32  ' ptr area selezione automaobile
        Public ptrAreaDatiAuto As UInt32       ' ptr area tabella prestazionali automobili
        Public ptrAreaDiagnostica_1105 As UInt32       ' ptr area decodifica VAG_1105
        Public ptrAreaDiagnostica As UInt32    ' ptr area diagnostica
        Public ptrAreaEsiti As UInt32          ' ptr area esiti
        Public ptrAreaMSGLingua As UInt32      ' ptr area Msg in Lingua
        Public ptrTblBlockMsg As UInt32

        'Allocato dopo
        Public numLivelliSelAuto As Short      ' numero livelli database auto

        ''' <summary>
        ''' Read from the first two bytes at ptrAreaMSGLingua.
        ''' </summary>
        Public numLingue As UInt16
        ''' <summary>
        ''' Start of the message area for the language chosen in db_ReadHeader, taken from the
        ''' pointer table that follows numLingue.
        ''' </summary>
        Public ptrLingua As UInt32
    End Structure
    Public uHead As UDT_DBHEADER
    ''' <summary>
    ''' Sized by db_ReadHeader with upper bound numLivelliSelAuto, so it holds one more entry than
    ''' the level count; the lvl argument of the readers indexes it.
    ''' </summary>
    Public uLevel() As UDT_DBULEVEL
    ''' <summary>
    ''' strutture di strato 'Auto'
    ''' </summary>
    Public Structure UDT_DBULEVEL
        ''' <summary>
        ''' Entry count of a level block and the offset of its parent block, read as a 6-byte header
        ''' by app_ReadLevel; BACKWARD uses PtrPadre to reload the parent list.
        ''' </summary>
        Public TotVoci As UInt16
        Public PtrPadre As UInt32
    End Structure
    ''' <summary>
    ''' Entries of the level block read last; each app_ReadVoceList call replaces it, and the id
    ''' argument of db_DbScroll indexes it.
    ''' </summary>
    Public uList() As UDT_DBLIST
    ''' <summary>
    ''' strutture di strato 'Auto'
    ''' </summary>
    Public Structure UDT_DBLIST
        ''' <summary>
        ''' id is a message index into ptrAreaMSGValori; ptr is the file offset of the next level or
        ''' data block, or 0.
        ''' </summary>
        Public id As UInt16
        Public ptr As UInt32
        Public str As String
    End Structure
    ''' <summary>
    ''' Filled by app_ReadData; DATA scrolls hand its arrays to the caller.
    ''' </summary>
    Public uDati As UDT_DBDATA
    ''' <summary>
    ''' strutture di strato 'Auto'
    ''' </summary>
    Public Structure UDT_DBDATA
        ''' <summary>
        ''' First UInt16 of the data block.
        ''' </summary>
        Public intCarica As Integer
        Public astrDes() As String
        Public astrDat() As String
        ''' <summary>
        ''' UInt16 stored right after the description/value id pairs of the data block.
        ''' </summary>
        Public IdTabellaDiagnostica As UInt16
    End Structure
    ''' <summary>
    ''' IDCLI.last is 7, so the upper bound is 6 and there is one slot for each IDCLI member before
    ''' last.
    ''' </summary>
    Public gastrCliente(IDCLI.last - 1) As String
    Public gblnDbPersonalSelected As Boolean = False
    Public gblnDbAutoSelected As Boolean = False

    ''' <summary>
    ''' Indexes into gastrCliente; last gives the slot count.
    ''' </summary>
    Public Enum IDCLI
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
    ''' Individua i database presenti.
    ''' </summary>
    Public Function db_GetDBList() As Boolean
        ' Checks the three files in the fixed order EU, AU, TR; total starts at -1, so the first
        ' file found lands at index 0. Example: only the AU and TR files present gives
        ' gauDbIds(0)=AU and gauDbIds(1)=TR and returns True. App.strPath is concatenated
        ' directly, so it must already end with a path separator.
        Dim ris As Boolean = False
        Dim total As Integer = -1

        If (System.IO.File.Exists(App.strPath & NF_DBEU)) Then
            total += 1
            ReDim Preserve gauDbIds(total)
            gauDbIds(total).id = GIDDB.EU
            gauDbIds(total).strNf = NF_DBEU
            gauDbIds(total).strDes = lng_Gets(IDS.DB_Europeo)
            gauDbIds(total).copyright = True
        End If
        If (System.IO.File.Exists(App.strPath & NF_DBAU)) Then
            total += 1
            ReDim Preserve gauDbIds(total)
            gauDbIds(total).id = GIDDB.AU
            gauDbIds(total).strNf = NF_DBAU
            gauDbIds(total).strDes = lng_Gets(IDS.DB_Australia)
            gauDbIds(total).copyright = False
        End If
        If (System.IO.File.Exists(App.strPath & NF_DBTRUCK)) Then
            total += 1
            ReDim Preserve gauDbIds(total)
            gauDbIds(total).id = GIDDB.TR
            gauDbIds(total).strNf = NF_DBTRUCK
            gauDbIds(total).strDes = lng_Gets(IDS.DB_Truck)
            gauDbIds(total).copyright = False
        End If

        ' True when at least one file exists; with none, gauDbIds is left as it was.
        ris = IIf(total > -1, True, False)
        Return ris
    End Function
    ''' <summary>
    '''  Caricamento Header del database. RileggiHeader
    ''' </summary>
    Public Function db_ReadHeader(ByVal strF As String, ByVal idLngg As LNGG) As Int32
        ' Returns 0 on success, -1 when the file is shorter than the 44-byte header, or the error
        ' number of any exception; the Finally block closes the stream on every path.
        Dim ris As Integer = 0
        Dim dati() As Byte
        Dim i As UInt32
        Dim t As Integer
        Dim aux As UInt32
        Dim id_lingua As Integer
        Dim sr As System.IO.FileStream = Nothing

        Try
            sr = System.IO.File.OpenRead(strF)
            If (sr.Length < &H2C) Then
                ris = -1
                Exit Try
            End If
            'Header base
            ReDim dati(&H2B)
            sr.Read(dati, 0, &H2C)
            ' Two bytes, high first: 12 34 gives &H1234.
            uHead.TypeDB = dati(0) * &H100 + dati(1) * &H1
            uHead.VersioneDB = dati(2) * &H100 + dati(3) * &H1
            t = 4
            'pallino
            aux = 0
            ' Each UInt32 is four bytes, high first: 00 01 02 03 gives &H00010203 = 66051. t moves
            ' 4 bytes per field, from 4 up to 44.
            i = dati(t + 0) : i = i * &H1000000L : aux += i
            i = dati(t + 1) : i = i * &H10000L : aux += i
            i = dati(t + 2) : i = i * &H100L : aux += i
            i = dati(t + 3) : i = i * &H1L : aux += i
            uHead.DimDB = aux : t += 4
            'pallino
            aux = 0
            i = dati(t + 0) : i = i * &H1000000L : aux += i
            i = dati(t + 1) : i = i * &H10000L : aux += i
            i = dati(t + 2) : i = i * &H100L : aux += i
            i = dati(t + 3) : i = i * &H1L : aux += i
            uHead.DimAreaPtr = aux : t += 4
            'pallino
            aux = 0
            i = dati(t + 0) : i = i * &H1000000L : aux += i
            i = dati(t + 1) : i = i * &H10000L : aux += i
            i = dati(t + 2) : i = i * &H100L : aux += i
            i = dati(t + 3) : i = i * &H1L : aux += i
            uHead.ptrAreaMSGValori = aux : t += 4
            'pallino
            aux = 0
            i = dati(t + 0) : i = i * &H1000000L : aux += i
            i = dati(t + 1) : i = i * &H10000L : aux += i
            i = dati(t + 2) : i = i * &H100L : aux += i
            i = dati(t + 3) : i = i * &H1L : aux += i
            uHead.ptrAreaSelezioneAuto = aux : t += 4
            'pallino
            aux = 0
            i = dati(t + 0) : i = i * &H1000000L : aux += i
            i = dati(t + 1) : i = i * &H10000L : aux += i
            i = dati(t + 2) : i = i * &H100L : aux += i
            i = dati(t + 3) : i = i * &H1L : aux += i
            uHead.ptrAreaDatiAuto = aux : t += 4

            'pallino
            aux = 0
            i = dati(t + 0) : i = i * &H1000000L : aux += i
            i = dati(t + 1) : i = i * &H10000L : aux += i
            i = dati(t + 2) : i = i * &H100L : aux += i
            i = dati(t + 3) : i = i * &H1L : aux += i
            uHead.ptrAreaDiagnostica_1105 = aux : t += 4

            'pallino
            aux = 0
            i = dati(t + 0) : i = i * &H1000000L : aux += i
            i = dati(t + 1) : i = i * &H10000L : aux += i
            i = dati(t + 2) : i = i * &H100L : aux += i
            i = dati(t + 3) : i = i * &H1L : aux += i
            uHead.ptrAreaDiagnostica = aux : t += 4
            'pallino
            aux = 0
            i = dati(t + 0) : i = i * &H1000000L : aux += i
            i = dati(t + 1) : i = i * &H10000L : aux += i
            i = dati(t + 2) : i = i * &H100L : aux += i
            i = dati(t + 3) : i = i * &H1L : aux += i
            uHead.ptrAreaEsiti = aux : t += 4
            'pallino
            aux = 0
            i = dati(t + 0) : i = i * &H1000000L : aux += i
            i = dati(t + 1) : i = i * &H10000L : aux += i
            i = dati(t + 2) : i = i * &H100L : aux += i
            i = dati(t + 3) : i = i * &H1L : aux += i
            uHead.ptrAreaMSGLingua = aux : t += 4
            'pallino
            aux = 0
            i = dati(t + 0) : i = i * &H1000000L : aux += i
            i = dati(t + 1) : i = i * &H10000L : aux += i
            i = dati(t + 2) : i = i * &H100L : aux += i
            i = dati(t + 3) : i = i * &H1L : aux += i
            uHead.ptrTblBlockMsg = aux : t += 4

            'num livelli auto
            sr.Seek(uHead.ptrAreaSelezioneAuto, System.IO.SeekOrigin.Begin)
            ' The first UInt16 at ptrAreaSelezioneAuto is the level count; the first level block
            ' starts 2 bytes later, where app_ReadLevel looks when given address 0.
            ReDim dati(1)
            sr.Read(dati, 0, 2)
            uHead.numLivelliSelAuto = dati(0) * &H100 + dati(1) * &H1
            ' Upper bound equals the count, so 4 levels give indices 0 to 4.
            ReDim uLevel(uHead.numLivelliSelAuto)

            sr.Seek(uHead.ptrAreaMSGLingua, System.IO.SeekOrigin.Begin)

            ' The language area starts with a UInt16 language count followed by one 4-byte pointer
            ' per language.
            ReDim dati(1)
            sr.Read(dati, 0, 2)
            t = 0
            'Tot.lingue
            'pallino
            aux = 0
            i = dati(t + 0) : i = i * &H100L : aux += i
            i = dati(t + 1) : i = i * &H1L : aux += i
            uHead.numLingue = aux : t += 2

            id_lingua = idLngg
            ' Offset is ptrAreaMSGLingua + 2 + idLngg*4, e.g. idLngg 3 reads the pointer at
            ' base+14; &H0 is SeekOrigin.Begin. idLngg is not compared with numLingue, so callers
            ' must pass a valid index.
            sr.Seek(uHead.ptrAreaMSGLingua + 2 + id_lingua * 4, &H0)
            'pallino
            ReDim dati(3)
            sr.Read(dati, 0, 4)
            t = 0
            aux = 0
            i = dati(t + 0) : i = i * &H1000000L : aux += i
            i = dati(t + 1) : i = i * &H10000L : aux += i
            i = dati(t + 2) : i = i * &H100L : aux += i
            i = dati(t + 3) : i = i * &H1L : aux += i
            uHead.ptrLingua = aux : t += 4

            sr.Close()
            ' inizializzo
            ReDim uList(0)
        Catch ex As Exception
            ' Err.Number reflects the caught exception and becomes the return value.
            ris = Err.Number
        Finally
            If sr IsNot Nothing Then sr.Close()
        End Try

        Return ris
    End Function

    ''' <summary>
    ''' Selects what db_DbScroll reads: the next level, the parent level, or the data block of an
    ''' entry.
    ''' </summary>
    Public Enum DBAUTO_NEXTLVL
        FORWARD
        BACKWARD
        DATA
    End Enum

    ''' <summary>
    ''' Returns the entry count for FORWARD and BACKWARD, the row count for DATA, and -1 when a
    ''' helper reports an error or an exception occurs, since the Catch swallows it. id refers to
    ''' uList as left by the previous call and lvl to uLevel; the file is reopened on every call.
    ''' </summary>
    Public Function db_DbScroll(ByVal come As DBAUTO_NEXTLVL, ByVal id As Integer, _
                                ByVal lvl As Integer, ByRef astr0 As String(), ByRef astr1 As String()) As Integer
        Dim ris As Integer = -1

        Dim intErr As Integer
        Dim stream As System.IO.FileStream = Nothing
        Dim i As Integer
        Dim addrlevel As UInt32

        Try
            stream = System.IO.File.OpenRead(gstrNfDb)
            Select Case come
                Case DBAUTO_NEXTLVL.FORWARD  'ENTER
                    ' quando premo ENTER seleziono un elemento e avanzo di livello
                    addrlevel = IIf(lvl = 0, 0, uList(id).ptr)
                    ' At level 0 address 0 means the first level block; otherwise the chosen
                    ' entry's ptr is taken before app_ReadVoceList overwrites uList. Helpers
                    ' return a nonzero error number on failure.
                    intErr = app_ReadLevel(stream, addrlevel, lvl)
                    If (intErr > 0) Then Exit Try

                    ' Entries are read from the same block whose header was just loaded into
                    ' uLevel(lvl).
                    intErr = app_ReadVoceList(stream, uLevel(lvl).TotVoci, addrlevel)
                    If (intErr > 0) Then Exit Try
                    ': Restituisco la nuova lista
                    ReDim astr0(uLevel(lvl).TotVoci - 1)
                    ' A level with TotVoci 0 yields an empty array and the loop does not run.
                    For i = 0 To uLevel(lvl).TotVoci - 1
                        astr0(i) = uList(i).str
                    Next
                    ris = uLevel(lvl).TotVoci
                Case DBAUTO_NEXTLVL.BACKWARD    'BACK
                    ' quando premo BACK leggo il padre dati del livello corrente e retrogdo di un livello
                    If (lvl > 0) Then
                        ' Reloads the parent list, using the previous level's count and this
                        ' level's parent pointer, so that the uList(id).ptr below refers to entry
                        ' id of the parent list.
                        intErr = app_ReadVoceList(stream, uLevel(lvl - 1).TotVoci, uLevel(lvl).PtrPadre)
                        If (intErr > 0) Then Exit Try
                    End If
                    addrlevel = IIf(lvl = 0, 0, uList(id).ptr)
                    intErr = app_ReadLevel(stream, addrlevel, lvl)
                    If (intErr > 0) Then Exit Try

                    intErr = app_ReadVoceList(stream, uLevel(lvl).TotVoci, addrlevel)
                    If (intErr > 0) Then Exit Try
                    ': Restituisco la nuova lista
                    ReDim astr0(uLevel(lvl).TotVoci - 1)
                    For i = 0 To uLevel(lvl).TotVoci - 1
                        astr0(i) = uList(i).str
                    Next
                    ris = uLevel(lvl).TotVoci
                Case DBAUTO_NEXTLVL.DATA 'DATA
                    ' The level header and the data block are both read from the entry's ptr, so
                    ' the same bytes are decoded twice.
                    intErr = app_ReadLevel(stream, uList(id).ptr, lvl)
                    If (intErr > 0) Then Exit Try

                    intErr = app_ReadData(stream, uList(id).ptr)
                    If (intErr > 0) Then Exit Try
                    ': Restituisco la nuova lista
                    astr0 = uDati.astrDes
                    ' The caller receives uDati's own arrays; the next app_ReadData builds new
                    ' arrays with ReDim, so arrays already returned are not changed.
                    astr1 = uDati.astrDat

                    ris = uDati.astrDat.Length
            End Select

            stream.Close()
        Catch ex As Exception
        Finally
            If stream IsNot Nothing Then stream.Close()
        End Try
        Return ris
    End Function

    ''' <summary>
    ''' Reads a 6-byte level header, a UInt16 entry count and a UInt32 parent pointer both high byte
    ''' first, into uLevel(intLvl). Returns 0 or the error number, after showing a message box.
    ''' </summary>
    Public Function app_ReadLevel(ByVal stream As System.IO.FileStream, ByVal addrlevel As UInt32, ByVal intLvl As Integer) As Integer
        Dim dati(5) As Byte
        Dim intErr As Integer = 0
        Try
            Dim addr As UInt32
            Dim aux As UInt32
            Dim i As UInt32

            ' Address 0 stands for the first level block, 2 bytes past ptrAreaSelezioneAuto: with
            ' &H1000 the header is read at &H1002.
            addr = IIf(addrlevel = 0, uHead.ptrAreaSelezioneAuto + &H2, addrlevel)

            stream.Seek(addr, System.IO.SeekOrigin.Begin)
            stream.Read(dati, 0, 6)

            uLevel(intLvl).TotVoci = dati(0) * &H100 + dati(1) * &H1  '(num)
            'pallino (puntatore al padre)
            aux = 0
            i = dati(2) : i = i * &H1000000L : aux += i
            i = dati(3) : i = i * &H10000L : aux += i
            i = dati(4) : i = i * &H100L : aux += i
            i = dati(5) : aux += i
            uLevel(intLvl).PtrPadre = aux '(Adr)
        Catch ex As Exception
            intErr = Err.Number
            MessageBox.Show("app_ReadLevel() Error " & Err.Number & vbCrLf & Err.Description)
        End Try
        Return intErr
    End Function

    ''' <summary>
    ''' Scans byte by byte from base, counting zero bytes; message quale is the text after the
    ''' quale-th zero and before the next one. Example: quale 2 over "AB\0CD\0EF\0" returns "EF".
    ''' The scan always starts at the area start, so cost grows with the index.
    ''' </summary>
    Private Function ReadMsg(ByVal sin As System.IO.FileStream, ByVal base As UInt32, ByVal quale As Integer) As String
        Dim strRet As String = ""
        Dim b As Byte
        Dim ok As Boolean
        Dim IdMsg As UInt32
        Dim count As Integer
        Dim ms As String
        Dim cont_msg As Int32

        sin.Seek(base, System.IO.SeekOrigin.Begin)
        count = 0
        cont_msg = 0
        ms = ""
        ok = False
        Do While Not ok
            b = sin.ReadByte
            cont_msg = cont_msg + 1
            If b = 0 Then
                count = count + 1
                If (count > quale) Then
                    Exit Do
                End If
            Else
                ' Each byte becomes one character through Chr, which uses the ANSI code page for
                ' values above 127.
                If (count = quale) Then ms = ms & Chr(b)
            End If
        Loop
        '30Jan2013 - cifratura msg.
        IdMsg = Len(ms)
        ' Only files with TypeDB of 10 or more pass the text to I007crypt; the key is
        ' TypeDB*&H10000+VersioneDB, e.g. &H10 and 25 give &H100019.
        If uHead.TypeDB >= 10 Then
            I007crypt(ms, uHead.TypeDB * &H10000 + uHead.VersioneDB, IdMsg)
        End If

        strRet = ms

        Return strRet
    End Function

    ''' <summary>
    ''' Entries follow the 6-byte level header, 6 bytes each: a UInt16 message id and a 4-byte
    ''' pointer. quante 0 gives an empty uList. Returns 0 or the error number after a message box.
    ''' </summary>
    Public Function app_ReadVoceList(ByVal stream As System.IO.FileStream, ByVal quante As Integer, ByVal addrlevel As UInt32) As Integer
        Dim dati(5) As Byte
        Dim intErr As Integer = 0

        Dim id As Integer
        Dim addr As UInt32
        Dim ricy As Byte

        Try
            ReDim uList(quante - 1)
            For id = 0 To quante - 1
                addr = IIf(addrlevel = 0, uHead.ptrAreaSelezioneAuto + &H2, addrlevel)
                ' The seek is repeated for each entry because ReadMsg moves the stream; entry 2 of
                ' a block at &H1002 is at &H1002+6+12 = &H1014.
                stream.Seek(addr + 6 + 6 * id, System.IO.SeekOrigin.Begin)
                stream.Read(dati, 0, 6)
                uList(id).id = (dati(0) * &H100 + dati(1) * &H1)
                'inverto(pallino)
                ricy = dati(2) : dati(2) = dati(5) : dati(5) = ricy
                ricy = dati(3) : dati(3) = dati(4) : dati(4) = ricy
                uList(id).ptr = BitConverter.ToUInt32(dati, 2) 'pallino (byte4,3,2,1) oppure 0

                uList(id).str = ReadMsg(stream, uHead.ptrAreaMSGValori, uList(id).id)
            Next
        Catch ex As Exception
            intErr = Err.Number
            MessageBox.Show("app_ReadVoceList() Error " & Err.Number & vbCrLf & Err.Description)
        End Try
        Return intErr
    End Function

    ''' <summary>
    ''' Data block layout: UInt16 stored in intCarica, UInt16 row count, one pair of UInt16 ids per
    ''' row, then a UInt16 table id. All ids are read before any ReadMsg call because ReadMsg moves
    ''' the stream position. Returns 0 or the error number after a message box.
    ''' </summary>
    Public Function app_ReadData(ByVal stream As System.IO.FileStream, ByVal addrlevel As UInt32) As Integer
        Dim intErr As Integer = 0

        Dim dati() As Byte
        Dim id_f(), id_r() As UInt16
        Dim i As Integer
        Dim aux, aux1, aux2 As UInt16
        Dim Dim1 As UInt16
        Dim Dim2 As UInt16
        Dim adr As UInt32

        Try
            adr = addrlevel
            stream.Seek(adr, System.IO.SeekOrigin.Begin)
            ReDim dati(3)
            stream.Read(dati, 0, 4)
            aux = 0
            aux1 = dati(0) : aux1 = aux1 * &H100
            aux = aux + aux1 : aux1 = dati(1) : aux1 = aux1 * &H1
            aux = aux + aux1
            Dim1 = aux
            uDati.intCarica = Dim1    'Area Msg -> Dim1

            aux = 0
            aux1 = dati(2) : aux1 = aux1 * &H100
            aux = aux + aux1 : aux1 = dati(3) : aux1 = aux1 * &H1
            aux = aux + aux1
            Dim2 = aux
            ReDim id_f(Dim2 - 1)
            ReDim id_r(Dim2 - 1)

            For i = 0 To Dim2 - 1
                ReDim dati(3)
                stream.Read(dati, 0, 4)
                aux = 0
                aux1 = dati(0) : aux1 = aux1 * &H100
                aux = aux + aux1 : aux1 = dati(1) : aux1 = aux1 * &H1
                aux = aux + aux1
                aux1 = aux
                id_f(i) = aux1
                aux = 0
                aux1 = dati(2) : aux1 = aux1 * &H100
                aux = aux + aux1 : aux1 = dati(3) : aux1 = aux1 * &H1
                aux = aux + aux1
                aux2 = aux
                id_r(i) = aux2
            Next

            ReDim dati(1)
            stream.Read(dati, 0, 2)
            aux = 0
            aux1 = dati(0) : aux1 = aux1 * &H100
            aux = aux + aux1 : aux1 = dati(1) : aux1 = aux1 * &H1
            aux = aux + aux1
            uDati.IdTabellaDiagnostica = aux 'tabella diagnostica dati a confronto 

            ReDim uDati.astrDes(Dim2 - 1)
            ReDim uDati.astrDat(Dim2 - 1)
            Dim ris As String
            For i = 0 To uDati.astrDes.Length - 1
                aux1 = id_f(i)
                aux2 = id_r(i)

                ' Comparing with the value masked by &H7FFF tests bit 15: &H8005 means message 5
                ' of the language area at ptrLingua, &H0005 message 5 of ptrAreaMSGValori.
                Dim mask As UInt16 = (aux1 And &H7FFF)
                Dim b As Boolean = IIf(mask = aux1, False, True)
                If b Then
                    aux1 = (aux1 And &H7FFF)
                    ris = ReadMsg(stream, uHead.ptrLingua, aux1)
                Else
                    ris = ReadMsg(stream, uHead.ptrAreaMSGValori, aux1)
                End If
                uDati.astrDes(i) = ris

                mask = (aux2 And &H7FFF)
                b = IIf(mask = aux2, False, True)
                If b Then
                    aux2 = (aux2 And &H7FFF)
                    ris = ReadMsg(stream, uHead.ptrLingua, aux2)
                Else
                    ris = ReadMsg(stream, uHead.ptrAreaMSGValori, aux2)
                End If
                uDati.astrDat(i) = ris
            Next
        Catch ex As Exception
            intErr = Err.Number
            MessageBox.Show("app_ReadData() Error " & Err.Number & vbCrLf & Err.Description)
        End Try
        Return intErr
    End Function
    ''' <summary>
    '''  Legge AREA Diagnostica
    ''' </summary>
    Public Function db_Read_AreaDiagnostica(ByVal TAmbient As Single, _
                                        ByVal HP As Single, _
                                        ByVal LP As Single, _
                                        ByVal Tventola As Single, _
                                        ByVal Dato_TabellaDiagnostica As UInt16, _
                                        ByRef astrF() As String, _
                                        ByRef astrR() As String _
                                        ) As Integer
        Dim ris As Integer = 0

        ' Only the EU file has this area; for any other file the function returns 0 and leaves
        ' both arrays untouched.
        If System.IO.Path.GetFileName(gstrNfDb) <> NF_DBEU Then
            Return ris
        End If

        Dim sr As System.IO.FileStream
        sr = System.IO.File.OpenRead(gstrNfDb)

        Dim v(5) As Single
        Dim dati() As Byte
        Dim stato(2) As Short
        Dim temp2(11) As UInt16
        Dim temp1 As Int16
        Dim rit2 As UInt32
        Dim rit6 As UInt32
        Dim dim5 As UInt32
        Dim txt() As UInt16
        Dim id_rf, id_rr As UInt16
        Dim i, j As Int32
        Dim a As UInt16
        Dim id_f() As UInt16
        Dim nEsiti As Int16 = 0
        Dim cont_carat As Integer = 0

        ' Inputs are scaled to tenths and rounded into Int16 to match the table units: 25.3
        ' becomes 253.
        Dim TAmbient1 As Int16 = TAmbient * 10
        Dim HP1 As Int16 = HP * 10
        Dim LP1 As Int16 = LP * 10
        Dim Tventola1 As Int16 = Tventola * 10

        Dim Dim3, Dim2, Dim1 As UInt16

        Try
            sr.Seek(uHead.ptrAreaDiagnostica, System.IO.SeekOrigin.Begin)
            ReDim dati(7)
            sr.Read(dati, 0, 8)

            ' Area header: a UInt16 that is not used, the breakpoint count Dim2, a UInt32, then
            ' Dim2 UInt16 temperature breakpoints.
            Dim3 = dati(0) * &H100 + dati(1) * &H1
            Dim2 = dati(2) * &H100 + dati(3) * &H1

            'pallino
            Dim u As UInt32
            u = 0
            Dim e As UInt32
            Dim ar As Int16
            ar = 4
            e = dati(ar + 0) : e = e * &H1000000L : u += e
            e = dati(ar + 1) : e = CUInt(e) * &H10000L : u += e
            e = dati(ar + 2) : e = e * &H100L : u += e
            e = dati(ar + 3) : e = e * &H1L : u += e
            dim5 = u

            ReDim dati(Dim2 * 2 - 1)
            sr.Read(dati, 0, Dim2 * 2)

            Dim cont As Int16 = 0

            ReDim txt(Dim2 - 1)
            For i = 0 To Dim2 * 2 - 1
                Dim1 = dati(i) * &H100 + dati(i + 1) * &H1
                txt(cont) = Dim1
                i = i + 1
                cont = cont + 1
            Next

            ' temp1 becomes the first breakpoint above the ambient value: with breakpoints 100,
            ' 200, 300 and 253 it is 2. Values outside the range give -1; a value equal to the
            ' last breakpoint gives its index.
            For i = 0 To cont - 1
                If TAmbient1 - txt(i) < 0 Then
                    temp1 = i
                    Exit For
                End If
            Next

            If TAmbient1 < txt(0) Or TAmbient1 > txt(cont - 1) Then
                temp1 = -1
            End If

            If TAmbient1 = txt(cont - 1) Then
                temp1 = cont - 1
            End If

            ' Directly after the breakpoints lies a table of UInt32 pointers;
            ' Dato_TabellaDiagnostica+1 of them are read and only the last is kept, so rit2 is the
            ' pointer at index Dato_TabellaDiagnostica.
            ReDim dati(Dato_TabellaDiagnostica * 4 + 3)
            sr.Read(dati, 0, Dato_TabellaDiagnostica * 4 + 4)
            For i = 0 To Dato_TabellaDiagnostica * 4 + 3
                u = 0
                e = dati(i + 0) : e = e * &H1000000L : u += e
                e = dati(i + 1) : e = CUInt(e) * &H10000L : u += e
                e = dati(i + 2) : e = e * &H100L : u += e
                e = dati(i + 3) : e = e * &H1L : u += e
                rit2 = u
                i = i + 3
            Next
            sr.Seek(rit2, System.IO.SeekOrigin.Begin)
            Dim D_VV As UInt16
            If temp1 <> -1 Then
                j = 0 : Dim g As Int16 = 0
                ' Reads six rows of Dim2 values; from each row it keeps the values at temp1-1
                ' (held in D_VV) and temp1, filling temp2 with six pairs.
                Do
                    ReDim dati(Dim2 * 2 - 1)
                    sr.Read(dati, 0, Dim2 * 2)
                    cont_carat = 0
                    For i = 0 To Dim2 * 2 - 1
                        Dim1 = dati(i) * &H100 + dati(i + 1) * &H1
                        If cont_carat = temp1 Then
                            temp2(j) = D_VV : j = j + 1
                            temp2(j) = Dim1 : j = j + 1
                        End If
                        D_VV = Dim1
                        i = i + 1
                        cont_carat = cont_carat + 1
                    Next
                    g = g + 1
                Loop Until g > 5
                j = 0 : i = 0
                Dim rit4 As Int16
                Dim rit5 As Int16
                Do
                    ' Linear interpolation between the two breakpoints: with 200, 300, ambient 253
                    ' and row values 10, 20, rit4 = 10*53 = 530, rit5 = 100 and v = 15.3. rit4 is
                    ' Int16, so the product must stay within its range.
                    rit4 = (CInt(temp2(i + 1)) - temp2(i)) * (TAmbient1 - txt(temp1 - 1))
                    rit5 = txt(temp1) - txt(temp1 - 1)
                    v(j) = (rit4 / rit5) + temp2(i)
                    i = i + 1 : j = j + 1
                    i = i + 1
                Loop Until i > 11
                ' Each measurement is checked against a pair of limits: below the first gives 1,
                ' above the second gives 0, otherwise 2. Pairs 0-1, 2-3 and 4-5 belong to HP, LP
                ' and the fan temperature.
                If HP1 < v(0) Then
                    stato(0) = 1
                ElseIf HP1 > v(1) Then
                    stato(0) = 0
                Else
                    stato(0) = 2
                End If
                If LP1 < v(2) Then
                    stato(1) = 1
                ElseIf LP1 > v(3) Then
                    stato(1) = 0
                Else
                    stato(1) = 2
                End If
                If Tventola1 < v(4) Then
                    stato(2) = 1
                ElseIf Tventola1 > v(5) Then
                    stato(2) = 0
                Else
                    stato(2) = 2
                End If
            Else
                ' An ambient value outside the breakpoints sets all three states to 1.
                stato(0) = 1 : stato(1) = 1 : stato(2) = 1
            End If
            'Vado nella tabella esiti
            sr.Seek(uHead.ptrAreaEsiti, System.IO.SeekOrigin.Begin)
            Dim rit3 As Int16
            ' The three states form a three-digit string mapped to 1..27; rit3 UInt32 pointers are
            ' read from ptrAreaEsiti and the last one, at index rit3-1, is kept. Example: states
            ' 1, 0, 2 give "102", so 12 pointers are read.
            rit3 = app_Count_tripletta((stato(0) & stato(1) & stato(2)).ToString)
            ReDim dati(rit3 * 4 - 1)
            sr.Read(dati, 0, rit3 * 4)
            For i = 0 To rit3 * 4 - 1
                u = 0
                e = dati(i + 0) : e = e * &H1000000L : u += e
                e = dati(i + 1) : e = CUInt(e) * &H10000L : u += e
                e = dati(i + 2) : e = e * &H100L : u += e
                e = dati(i + 3) : e = e * &H1L : u += e
                rit6 = u
                i = i + 3
            Next
            sr.Seek(rit6, System.IO.SeekOrigin.Begin)
            ReDim dati(1)
            sr.Read(dati, 0, 2)
            Dim dim6 As UInt16 'numero di esiti per tripletta
            ' The result block holds a UInt16 count followed by that many pairs of UInt16 message
            ' ids.
            dim6 = dati(0) * &H100 + dati(1) * &H1
            ReDim dati(dim6 * 4 - 1)
            sr.Read(dati, 0, dim6 * 4)
            ReDim id_f(dim6 * 2 - 1)
            For cont = 0 To dim6 * 4 - 1
                id_f(nEsiti) = dati(cont) * &H100 + dati(cont + 1) * &H1
                nEsiti = nEsiti + 1
                cont = cont + 1
            Next

            ' nEsiti is twice the pair count, so each array gets one slot per pair; each id uses
            ' the same bit-15 rule as app_ReadData, and the return value is the pair count, or -1
            ' after an exception.
            ReDim Preserve astrF(nEsiti \ 2 - 1)
            ReDim Preserve astrR(nEsiti \ 2 - 1)
            j = 0
            For i = 0 To nEsiti - 1
                id_rf = id_f(i)
                a = (id_f(i) And &H7FFF)
                Dim b_1 As Boolean = IIf(a = id_rf, False, True)
                If b_1 Then
                    id_rf = (id_rf And &H7FFF)
                    astrF(j) = ReadMsg(sr, uHead.ptrLingua, id_rf)
                Else
                    astrF(j) = ReadMsg(sr, uHead.ptrAreaMSGValori, id_rf)
                End If
                id_rr = id_f(i + 1)
                a = (id_f(i + 1) And &H7FFF)
                b_1 = IIf(a = id_rr, False, True)
                If b_1 Then
                    id_rr = (id_rr And &H7FFF)
                    astrR(j) = ReadMsg(sr, uHead.ptrLingua, id_rr)
                Else
                    astrR(j) = ReadMsg(sr, uHead.ptrAreaMSGValori, id_rr)
                End If
                i = i + 1 : j = j + 1
            Next
            sr.Close()
            ris = j
        Catch ex As Exception
            ris = -1
            sr.Close()
        End Try
        Return ris
    End Function

    ''' <summary>
    ''' Reads the string as base-3 digits plus one, so "abc" gives 9a+3b+c+1; any other string falls
    ''' through and returns 0, the default for Short.
    ''' </summary>
    Private Function app_Count_tripletta(ByVal trip As String) As Short
        Select Case trip
            Case "000" : Return 1
            Case "001" : Return 2
            Case "002" : Return 3
            Case "010" : Return 4
            Case "011" : Return 5
            Case "012" : Return 6
            Case "020" : Return 7
            Case "021" : Return 8
            Case "022" : Return 9
            Case "100" : Return 10
            Case "101" : Return 11
            Case "102" : Return 12
            Case "110" : Return 13
            Case "111" : Return 14
            Case "112" : Return 15
            Case "120" : Return 16
            Case "121" : Return 17
            Case "122" : Return 18
            Case "200" : Return 19
            Case "201" : Return 20
            Case "202" : Return 21
            Case "210" : Return 22
            Case "211" : Return 23
            Case "212" : Return 24
            Case "220" : Return 25
            Case "221" : Return 26
            Case "222" : Return 27
        End Select
    End Function

    ''' <summary>
    ''' The argument picks the format, but the number always comes from uHead, so db_ReadHeader must
    ''' run first. From 10 upwards it is tenths, so 25 shows as 2.5; below that high and low byte,
    ''' so &amp;H0203 shows as 2.3.
    ''' </summary>
    Public Function ShowDbVersion(ByVal TypeDb As UInt16) As String
        Dim strRet As String
        If (TypeDb >= 10) Then
            strRet = lng_Gets(IDS.Versione_abilitata) & ": rel. " & (uHead.VersioneDB \ 10) & "." & uHead.VersioneDB Mod 10
        Else
            strRet = lng_Gets(IDS.Versione_abilitata) & ": rel. " & (uHead.VersioneDB \ &H100) & "." & uHead.VersioneDB Mod &H100
        End If
        Return strRet
    End Function
End Module
