' Imports companies and their staff from an .mdb file, opened through the ACE OLEDB provider, into
' the archive's Main table (companies) and Main1 table (operators) through modArchivi.InsertDato.
' The key for new companies continues from field 0 of the record that modArchivi exposes after a
' descending filter on Main. One OleDb connection then serves three passes in a fixed order:
' companies with staff, people linked to no company, and companies with no staff. Each operator
' key is the company key times 100 plus a per-company counter. Company and operator totals build
' up across all passes for a closing summary, after which the form closes.
Imports EcArch
Imports Valvano

''' <summary>
''' The form holds no fields, so all import state (the running company key, the per-company counter
''' and the totals) lives in locals of the OK handler.
''' </summary>
Public Class frmMain

    ''' <summary>
    ''' Runs the whole import in one go. A failed insert is reported and skipped, and the loop goes
    ''' on. A failed query closes the reader and the connection, restores the UI and rethrows.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim aDataLoad As EcDataLoad
        Dim TmpUltKeyRif As Integer
        Dim TmpPrevDitta As Integer
        Dim TmpPrevPersona As Integer
        Dim TmpCount As Integer
        Dim totDitte As Integer
        Dim totOperatori As Integer
        Dim aConnDB As OleDb.OleDbConnection
        Dim aRecordSet As OleDb.OleDbDataReader = Nothing
        Dim aSQL As String
        Dim aPathAnagrafica As String
        Dim aErrMsg As String = ""
        Dim aMsg As EcMsg
        Dim aRecord As Collections.Hashtable

        aDataLoad = New EcDataLoad
        aConnDB = New OleDb.OleDbConnection
        aErrMsg = ""

        aPathAnagrafica = EcSystem.IniGet("Ec-Menu", "PERCORSI", "ARCHIVI", "")

        aMsg = New EcMsg
        ' Overwritten below, because the key is always taken from the archive before any insert.
        TmpUltKeyRif = 10
        ' A value of -1 means "no previous row", so the first row read always starts a new company
        ' and a new person, unless its ID is itself -1.
        TmpPrevDitta = -1
        TmpPrevPersona = -1
        totDitte = 0
        totOperatori = 0

        ' The wait cursor and the disabled button are restored at the end of the method and in
        ' each Catch before the rethrow.
        Me.Cursor = Cursors.WaitCursor
        cmdOK.Enabled = False

        '------------------
        'RETRIEVE KEY RIF
        '------------------
        aMsg.MsgTitle = My.Application.Info.Title

        ' Filters Main on an order expression on field 0, descending, so that CurrentRecord can
        ' supply the last used company key.
        modArchivi.FiltraDati(EcDitte.eArcDB.ArcMain, EcDitte.eArcTable.Main, EcDitte.eArcType.Dato, "", "@0@ DESC")
        ' With no current record the count starts from 0, so the first imported company gets key 1
        ' and its first operator gets key 101.
        If modArchivi.CurrentRecord Is Nothing Then
            TmpUltKeyRif = 0
        Else
            TmpUltKeyRif = CInt(modArchivi.CurrentRecord(0))
        End If

        ' The source file is always the Anagrafica subfolder's Anagrafica.mdb, below the ARCHIVI
        ' path read from the INI file.
        aPathAnagrafica = EcSystem.AddSlash(aPathAnagrafica) & "Anagrafica\Anagrafica.mdb"

        ' On a missing file, or a failed connection in the next branch, no pass runs. Execution
        ' still reaches the summary, which reports 0 Ditte and 0 Operatori, and then the form
        ' closes.
        If Not EcSystem.ExistFile(aPathAnagrafica) Then
            aMsg.Message("Archivio da cui importare non trovato:" & vbCr & aPathAnagrafica, "!", "")

        'PRIMA di tutto apri il vecchio DB
        ElseIf EcDataObj.EcDatabase(aConnDB, "Microsoft.ACE.OLEDB.12.0", aPathAnagrafica, "", "DB_PASSWORD", aErrMsg) = EcDataObj.eDataErr.Err Then

            aMsg.Message(aErrMsg, "x", "")

        Else

            ' The INNER JOIN keeps only companies that have staff rows, and ORDER BY IDDitta, IDPersona
            ' keeps each company's rows together, and within them each person's. The company- and
            ' person-change checks below depend on that order, so a company or a person split across
            ' the result would be inserted twice. Columns whose names occur in several joined tables
            ' are read with the table prefix, as in "tabDitte.nome".
            aSQL = "SELECT * FROM ((((((tabPersonaleDitte INNER JOIN tabDitte ON tabPersonaleDitte.IDDitta = tabDitte.IDDitta) LEFT JOIN tabAnagrafica ON tabPersonaleDitte.IDPersona = tabAnagrafica.IDPersona) LEFT JOIN tabQualifica ON tabPersonaleDitte.IDQualifica = tabQualifica.IDQualifica) LEFT JOIN tabSettore ON tabDitte.settore = tabSettore.IDSettore) LEFT JOIN tabTitolo ON tabAnagrafica.titolo = tabTitolo.IDTitolo) LEFT JOIN tabAlbo ON tabAnagrafica.albo = tabAlbo.IDAlbo) ORDER BY tabDitte.IDDitta, tabPersonaleDitte.IDPersona"
            Try
                Dim aErrSQL As String = ""
                ' EcForwardOnly opens a forward-only reader on the shared connection. NoErr is
                ' read row by row, NoDato skips the pass, and Err is turned into an exception.
                Dim aResult As EcDataObj.eDataErr = EcDataObj.EcForwardOnly(aRecordSet, aSQL, aConnDB, aErrSQL)
                ' One Hashtable is cleared and refilled for each company and each operator. The
                ' integer keys 0, 1, 2 and so on are the target field positions.
                aRecord = New Collections.Hashtable
                Select Case aResult
                    Case EcDataObj.eDataErr.Err
                        Throw New System.Exception(aErrSQL)
                    Case EcDataObj.eDataErr.NoErr
                        While aRecordSet.Read
                            'vedo se la ditta è diversa dalla precedente
                            If TmpPrevDitta <> CInt(aRecordSet("tabDitte.IDDitta")) Then
                                'inserisco ditta
                                TmpUltKeyRif += 1
                                totDitte += 1
                                ' Resetting the counter here makes the first operator of each new
                                ' company get suffix 01.
                                TmpCount = 0
                                aRecord.Clear()
                                ' Field 0 is the new company key. Field 2 is always 3 and field 16
                                ' is always 15, in the company records of all three passes.
                                aRecord.Add(0, TmpUltKeyRif)
                                aRecord.Add(1, EcBase.NullDef(aRecordSet("tabDitte.nome"), ""))
                                aRecord.Add(2, 3)
                                aRecord.Add(3, EcBase.NullDef(aRecordSet("tabDitte.via"), ""))
                                aRecord.Add(4, EcBase.NullDef(aRecordSet("tabDitte.numero"), ""))
                                aRecord.Add(5, EcBase.NullDef(aRecordSet("tabDitte.cap"), ""))
                                aRecord.Add(6, EcBase.NullDef(aRecordSet("tabDitte.comune"), ""))
                                aRecord.Add(7, EcBase.NullDef(aRecordSet("tabDitte.provincia"), ""))
                                aRecord.Add(8, EcBase.NullDef(aRecordSet("tabDitte.telefono"), ""))
                                aRecord.Add(9, EcBase.NullDef(aRecordSet("tabDitte.fax"), ""))
                                aRecord.Add(10, EcBase.NullDef(aRecordSet("tabDitte.email"), ""))
                                aRecord.Add(11, "")
                                aRecord.Add(12, EcBase.NullDef(aRecordSet("sitoWeb"), ""))
                                aRecord.Add(13, EcBase.NullDef(aRecordSet("partitaIVA"), ""))

                                ' The two registry fields always come from the same source.
                                ' Example: a null or empty localitàAlboArtigiani gives fields 14
                                ' and 15 as localitàCCIAA and numeroCCIAA. A filled one gives
                                ' localitàAlboArtigiani with numeroAlboArtigiani, even when that
                                ' number is empty.
                                If CStr(EcBase.NullDef(aRecordSet("localitàAlboArtigiani"), "")) = "" Then
                                    aRecord.Add(14, EcBase.NullDef(aRecordSet("localitàCCIAA"), ""))
                                    aRecord.Add(15, EcBase.NullDef(aRecordSet("numeroCCIAA"), ""))
                                Else
                                    aRecord.Add(14, EcBase.NullDef(aRecordSet("localitàAlboArtigiani"), ""))
                                    aRecord.Add(15, EcBase.NullDef(aRecordSet("numeroAlboArtigiani"), ""))
                                End If
                                aRecord.Add(16, 15)
                                aRecord.Add(17, "")
                                aRecord.Add(18, "")
                                aRecord.Add(19, "")

                                'inserimento record
                                If Not modArchivi.InsertDato(EcDitte.eArcDB.ArcMain, EcDitte.eArcTable.Main, aRecord) Then
                                    ' The key and the totDitte count are already used up at this
                                    ' point. The summary therefore counts the failed company, and
                                    ' its operators are still inserted under that key.
                                    aMsg.Message("Errore inserimento ditta - " & CStr(EcBase.NullDef(aRecordSet("tabDitte.nome"), "")), "!", "")
                                End If
                            End If

                            'inserimento operatore
                            If Not IsDBNull(aRecordSet("tabAnagrafica.IDPersona")) AndAlso _
                                (TmpPrevPersona <> CInt(aRecordSet("tabAnagrafica.IDPersona")) Or TmpPrevDitta <> CInt(aRecordSet("tabDitte.IDDitta"))) Then
                                ' Reached only for a non-null person whose ID or company differs
                                ' from the previous row's. Repeated rows of one person within one
                                ' company add a single operator, and a person employed by two
                                ' companies is added once under each. At 99, each further operator
                                ' is reported and skipped, so the suffix stays two digits, from 01
                                ' to 99.
                                If TmpCount = 99 Then
                                    aMsg.Message("Superato num. max (99) operatori per ditta - " & CStr(EcBase.NullDef(aRecordSet("cognome"), "")), "!", "")
                                Else
                                    aRecord.Clear()

                                    TmpCount += 1
                                    ' Counted before the insert, so the summary includes operators
                                    ' whose insert failed.
                                    totOperatori += 1

                                    ' Example: the third operator of company 42 gets key 4203.
                                    aRecord.Add(0, TmpUltKeyRif * 100 + TmpCount)
                                    ' Field 1 links the operator to the company key it was
                                    ' numbered under.
                                    aRecord.Add(1, TmpUltKeyRif)
                                    aRecord.Add(2, EcBase.NullDef(aRecordSet("cognome"), ""))
                                    aRecord.Add(3, EcBase.NullDef(aRecordSet("tabAnagrafica.nome"), ""))
                                    aRecord.Add(4, EcBase.NullDef(aRecordSet("tabTitolo.titolo"), ""))
                                    aRecord.Add(5, EcBase.NullDef(aRecordSet("tabAlbo.albo"), ""))
                                    aRecord.Add(6, EcBase.NullDef(aRecordSet("città"), ""))
                                    aRecord.Add(7, EcBase.NullDef(aRecordSet("nIscrizione"), ""))
                                    aRecord.Add(8, EcBase.NullDef(aRecordSet("tabAnagrafica.via"), ""))
                                    aRecord.Add(9, EcBase.NullDef(aRecordSet("tabAnagrafica.numero"), ""))
                                    aRecord.Add(10, EcBase.NullDef(aRecordSet("tabAnagrafica.cap"), ""))
                                    aRecord.Add(11, EcBase.NullDef(aRecordSet("tabAnagrafica.comune"), ""))
                                    aRecord.Add(12, EcBase.NullDef(aRecordSet("tabAnagrafica.provincia"), ""))
                                    ' Phone and mobile are joined with one space. When both are
                                    ' null the field is a single space.
                                    aRecord.Add(13, CStr(EcBase.NullDef(aRecordSet("tabAnagrafica.telefono"), "")) & " " & CStr(EcBase.NullDef(aRecordSet("cellulare"), "")))
                                    aRecord.Add(14, EcBase.NullDef(aRecordSet("tabAnagrafica.fax"), ""))
                                    aRecord.Add(15, EcBase.NullDef(aRecordSet("tabAnagrafica.email"), ""))
                                    aRecord.Add(16, "")
                                    aRecord.Add(17, EcBase.NullDef(aRecordSet("qualifica"), ""))
                                    ' Field 19 is added before field 18. Hashtable keys carry no
                                    ' order, so only the key numbers place the values.
                                    aRecord.Add(19, EcBase.NullDef(aRecordSet("nIscrizioneMinInt"), ""))
                                    aRecord.Add(18, 15)
                                    aRecord.Add(20, "")

                                    'inserimento record
                                    If Not modArchivi.InsertDato(EcDitte.eArcDB.ArcMain, EcDitte.eArcTable.Main1, aRecord) Then
                                        aMsg.Message("Errore inserimento operatore - " & CStr(EcBase.NullDef(aRecordSet("cognome"), "")), "!", "")
                                    End If
                                End If
                            End If

                            ' Updated on every row, including rows whose operator was skipped. A
                            ' null person becomes -1, so the next non-null person always counts as
                            ' a change.
                            TmpPrevDitta = CInt(EcBase.NullDef(aRecordSet("tabDitte.IDDitta"), -1))
                            TmpPrevPersona = CInt(EcBase.NullDef(aRecordSet("tabAnagrafica.IDPersona"), -1))
                        End While

                    ' With no rows, nothing is inserted and the next pass runs.
                    Case EcDataObj.eDataErr.NoDato
                End Select
            Catch ex As System.Exception
                ' The reader and the connection are closed, and the cursor and the button restored,
                ' before the error propagates. The later passes, the summary and the closing of the
                ' form are then skipped.
                EcDataObj.EcObjClose(aRecordSet)
                EcDataObj.EcObjClose(aConnDB)
                Me.Cursor = Cursors.Default
                cmdOK.Enabled = True
                Throw ex
            End Try
            ' The reader must be closed before the next pass opens another one on the same
            ' connection.
            EcDataObj.EcObjClose(aRecordSet)

            '------------------
            'OPERATORI SENZA ANAG
            '------------------
            aSQL = "SELECT * FROM (((tabAnagrafica LEFT JOIN tabTitolo ON tabAnagrafica.titolo = tabTitolo.IDTitolo) LEFT JOIN tabAlbo ON tabAnagrafica.albo = tabAlbo.IDAlbo) LEFT JOIN tabPersonaleDitte ON tabPersonaleDitte.IDPersona = tabAnagrafica.IDPersona) WHERE tabPersonaleDitte.IDPersona IS NULL"
            ' This pass selects people in tabAnagrafica that have no tabPersonaleDitte row,
            ' through a LEFT JOIN with IS NULL. It carries on the company key and the totals from
            ' the first pass.
            Try
                Dim aErrSQL As String = ""
                Dim aResult As EcDataObj.eDataErr = EcDataObj.EcForwardOnly(aRecordSet, aSQL, aConnDB, aErrSQL)
                aRecord = New Collections.Hashtable
                Select Case aResult
                    Case EcDataObj.eDataErr.Err
                        Throw New System.Exception(aErrSQL)
                    Case EcDataObj.eDataErr.NoErr
                        'inserisco ditta
                        TmpUltKeyRif += 1
                        totDitte += 1
                        ' A single placeholder company is inserted as soon as the query reports
                        ' NoErr, before any row is read. All the people found here go under its
                        ' key. With NoDato it is not created.
                        TmpCount = 0

                        aRecord.Clear()
                        aRecord.Add(0, TmpUltKeyRif)
                        ' Only the name and the same constants as the imported companies are set.
                        ' Every other company field is empty.
                        aRecord.Add(1, "Ditta NUOVA per Operatori individuali")
                        aRecord.Add(2, 3)
                        aRecord.Add(3, "")
                        aRecord.Add(4, "")
                        aRecord.Add(5, "")
                        aRecord.Add(6, "")
                        aRecord.Add(7, "")
                        aRecord.Add(8, "")
                        aRecord.Add(9, "")
                        aRecord.Add(10, "")
                        aRecord.Add(11, "")
                        aRecord.Add(12, "")
                        aRecord.Add(13, "")
                        aRecord.Add(14, "")
                        aRecord.Add(15, "")
                        aRecord.Add(16, 15)
                        aRecord.Add(17, "")
                        aRecord.Add(18, "")
                        aRecord.Add(19, "")

                        'inserimento record
                        If Not modArchivi.InsertDato(EcDitte.eArcDB.ArcMain, EcDitte.eArcTable.Main, aRecord) Then
                            aMsg.Message("Errore inserimento ditta - NUOVA", "!", "")
                        End If

                        While aRecordSet.Read
                            'inserimento operatori
                            If TmpCount = 99 Then
                                ' There is only one placeholder company, so beyond 99 unlinked
                                ' people each further person is reported and left out.
                                aMsg.Message("Superato num. max (99) operatori per ditta - " & CStr(EcBase.NullDef(aRecordSet("cognome"), "")), "!", "")
                            Else
                                aRecord.Clear()

                                TmpCount += 1
                                totOperatori += 1

                                aRecord.Add(0, TmpUltKeyRif * 100 + TmpCount)
                                aRecord.Add(1, TmpUltKeyRif)
                                aRecord.Add(2, EcBase.NullDef(aRecordSet("cognome"), ""))
                                ' Unqualified names work here because tabDitte, the other table
                                ' with these columns, is not in this join.
                                aRecord.Add(3, EcBase.NullDef(aRecordSet("nome"), ""))
                                aRecord.Add(4, EcBase.NullDef(aRecordSet("tabTitolo.titolo"), ""))
                                aRecord.Add(5, EcBase.NullDef(aRecordSet("tabAlbo.albo"), ""))
                                aRecord.Add(6, EcBase.NullDef(aRecordSet("città"), ""))
                                aRecord.Add(7, EcBase.NullDef(aRecordSet("nIscrizione"), ""))
                                aRecord.Add(8, EcBase.NullDef(aRecordSet("via"), ""))
                                aRecord.Add(9, EcBase.NullDef(aRecordSet("numero"), ""))
                                aRecord.Add(10, EcBase.NullDef(aRecordSet("cap"), ""))
                                aRecord.Add(11, EcBase.NullDef(aRecordSet("comune"), ""))
                                aRecord.Add(12, EcBase.NullDef(aRecordSet("provincia"), ""))
                                ' This has the same join rule as the first pass, so two null
                                ' values give a single space.
                                aRecord.Add(13, CStr(EcBase.NullDef(aRecordSet("telefono"), "")) & " " & CStr(EcBase.NullDef(aRecordSet("cellulare"), "")))
                                aRecord.Add(14, EcBase.NullDef(aRecordSet("fax"), ""))
                                aRecord.Add(15, EcBase.NullDef(aRecordSet("email"), ""))
                                aRecord.Add(16, "")
                                ' Field 17 is empty here, because this join has no tabQualifica.
                                ' In the first pass it holds the qualification.
                                aRecord.Add(17, "")
                                aRecord.Add(19, EcBase.NullDef(aRecordSet("nIscrizioneMinInt"), ""))
                                aRecord.Add(18, 15)
                                aRecord.Add(20, "")

                                'inserimento record
                                If Not modArchivi.InsertDato(EcDitte.eArcDB.ArcMain, EcDitte.eArcTable.Main1, aRecord) Then
                                    aMsg.Message("Errore inserimento operatore - " & CStr(EcBase.NullDef(aRecordSet("cognome"), "")), "!", "")
                                End If
                            End If
                        End While
                    Case EcDataObj.eDataErr.NoDato

                End Select
            Catch ex As System.Exception
                ' This has the same cleanup as the first pass: reader, connection and UI, then
                ' rethrow.
                EcDataObj.EcObjClose(aRecordSet)
                EcDataObj.EcObjClose(aConnDB)
                Me.Cursor = Cursors.Default
                cmdOK.Enabled = True
                Throw ex
            End Try
            EcDataObj.EcObjClose(aRecordSet)

            '------------------
            'DITTE SENZA ANAG
            '------------------
            aSQL = "SELECT * FROM tabDitte LEFT JOIN tabPersonaleDitte ON tabPersonaleDitte.IDDitta = tabDitte.IDDitta WHERE tabPersonaleDitte.IDDitta IS NULL"
            ' This pass selects companies with no tabPersonaleDitte row. Each becomes a company
            ' with no operators, so TmpCount is neither reset nor used.
            Try
                Dim aErrSQL As String = ""
                Dim aResult As EcDataObj.eDataErr = EcDataObj.EcForwardOnly(aRecordSet, aSQL, aConnDB, aErrSQL)
                aRecord = New Collections.Hashtable
                Select Case aResult
                    Case EcDataObj.eDataErr.Err
                        Throw New System.Exception(aErrSQL)
                    Case EcDataObj.eDataErr.NoErr
                        While aRecordSet.Read
                            'inserisco ditta
                            TmpUltKeyRif += 1
                            ' Each company takes the next key after the placeholder or after the
                            ' companies of the first pass.
                            totDitte = totDitte + 1

                            aRecord.Clear()
                            aRecord.Add(0, TmpUltKeyRif)
                            aRecord.Add(1, EcBase.NullDef(aRecordSet("nome"), ""))
                            aRecord.Add(2, 3)
                            aRecord.Add(3, EcBase.NullDef(aRecordSet("via"), ""))
                            aRecord.Add(4, EcBase.NullDef(aRecordSet("numero"), ""))
                            aRecord.Add(5, EcBase.NullDef(aRecordSet("cap"), ""))
                            aRecord.Add(6, EcBase.NullDef(aRecordSet("comune"), ""))
                            aRecord.Add(7, EcBase.NullDef(aRecordSet("provincia"), ""))
                            aRecord.Add(8, EcBase.NullDef(aRecordSet("telefono"), ""))
                            aRecord.Add(9, EcBase.NullDef(aRecordSet("fax"), ""))
                            aRecord.Add(10, EcBase.NullDef(aRecordSet("email"), ""))
                            aRecord.Add(11, "")
                            aRecord.Add(12, EcBase.NullDef(aRecordSet("sitoWeb"), ""))
                            aRecord.Add(13, EcBase.NullDef(aRecordSet("partitaIVA"), ""))

                            ' This uses the same registry choice as the first pass: the CCIAA pair
                            ' unless an Albo Artigiani locality is present.
                            If CStr(EcBase.NullDef(aRecordSet("localitàAlboArtigiani"), "")) = "" Then
                                aRecord.Add(14, EcBase.NullDef(aRecordSet("localitàCCIAA"), ""))
                                aRecord.Add(15, EcBase.NullDef(aRecordSet("numeroCCIAA"), ""))
                            Else
                                aRecord.Add(14, EcBase.NullDef(aRecordSet("localitàAlboArtigiani"), ""))
                                aRecord.Add(15, EcBase.NullDef(aRecordSet("numeroAlboArtigiani"), ""))
                            End If
                            aRecord.Add(16, 15)
                            aRecord.Add(17, "")
                            aRecord.Add(18, "")
                            aRecord.Add(19, "")

                            'inserimento record
                            If Not modArchivi.InsertDato(EcDitte.eArcDB.ArcMain, EcDitte.eArcTable.Main, aRecord) Then
                                ' As in the first pass, the key and the count stay used even when
                                ' the insert fails.
                                aMsg.Message("Errore inserimento ditta - " & CStr(EcBase.NullDef(aRecordSet("nome"), "")), "!", "")
                            End If
                        End While

                    Case EcDataObj.eDataErr.NoDato
                End Select
            Catch ex As System.Exception
                EcDataObj.EcObjClose(aRecordSet)
                EcDataObj.EcObjClose(aConnDB)
                Me.Cursor = Cursors.Default
                cmdOK.Enabled = True
                Throw ex
            End Try
            EcDataObj.EcObjClose(aRecordSet)
        End If

        ' Reached on every path that throws no exception, including the missing-file and
        ' failed-connection branches.
        EcDataObj.EcObjClose(aConnDB)

        Me.Cursor = Cursors.Default
        cmdOK.Enabled = True

        ' The totals count attempts, not confirmed inserts, and they add up all three passes,
        ' including the placeholder company.
        aMsg.Message("Importazione terminata, inseriti:" & vbCr & totDitte & " Ditte" & vbCr & totOperatori & " Operatori", "i", "")

        ' The form closes once the summary is dismissed, even when nothing was imported.
        Me.Close()
    End Sub
End Class
