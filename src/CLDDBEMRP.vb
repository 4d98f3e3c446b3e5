' Stores and checks saved settings in REGDIR, looks up variant-value descriptions, and works out
' bill-of-material levels using the work tables zzllcmake and zzllcnew on the MEMDB connection.
' CalcolaLLCPrimoGiroInizio rebuilds zzllcmake as parent/child links, each side an article plus a
' phase. CalcolaLLC then removes one top level of links per call until the table is empty. The
' CreazioneFiltroArticoli methods read the same zzllcmake links to spread a selection in ttstlocs
' down through the components, one level per call. Every failure is re-thrown as an NTSException
' built by GestError with the SQL that was being run.
Partial Public Class CLDDBEMRP
    Inherits CLDDBTRDB

    Public Const ESPF As Integer = 8
    Public Const ESSL As Integer = 0
    Public Const ESMP As Integer = 1
    Public Const OLSLPF As Integer = 2
    Public Const OFMP As Integer = 3
    Public Const POLSLPF As Integer = 4
    Public Const POFMP As Integer = 5
    Public Const OTRASF As Integer = 6
    Public Const PTRASF As Integer = 7
    Public Const OFMPAP As Integer = 9
    ''' <summary>
    ''' These constants are plain integer codes. ESPF is 8 although it is listed before codes 0 to
    ''' 7, and CONFERMATI, PIANIFICATI and GENERATI reuse 0 and 1, so PIANIFICATI and GENERATI are
    ''' equal and cannot be told apart by value.
    ''' </summary>
    Public Const CONFERMATI As Integer = 0
    Public Const PIANIFICATI As Integer = 1
    Public Const GENERATI As Integer = 1
    ''' <summary>
    ''' Fills the ByRef table with the saved setting names from the TDB connection. When there are
    ''' no rows, the table is cleared and disposed before False is returned, so the caller should
    ''' read dttImpostazioni only after a True result.
    ''' </summary>
    Public Overridable Function CaricaImpostazioni(ByRef dttImpostazioni As DataTable) As Boolean
        Dim strSQL As String = ""

        Try
            ' In SQL LIKE the underscore matches any single character, so the pattern takes every
            ' rd_liv2 that starts with SAVE and has at least one more character. Because rd_liv1
            ' is fixed, the rows come back sorted by rd_liv2 and then rd_liv3.
            strSQL = "SELECT rd_liv2 FROM REGDIR WHERE rd_liv1 = 'BSDBEMRP' AND rd_liv2 LIKE 'SAVE_%' ORDER BY rd_liv1, rd_liv2, rd_liv3"
            dttImpostazioni = OpenRecordset(strSQL, CLE__APP.DBTIPO.TDB)
            If dttImpostazioni.Rows.Count = 0 Then
                dttImpostazioni.Clear()
                dttImpostazioni.Dispose()
                Return False
            End If
            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, Me.oApp.InfoError, "", False))
        End Try
    End Function
    ''' <summary>
    ''' Returns True and sets strDesvar from the first matching row for the company, variant code
    ''' and value. When nothing matches it returns False and leaves strDesvar as it was.
    ''' </summary>
    Public Overridable Function CheckValvari(ByVal strDitta As String, ByVal strCodvari As String, ByVal strValvari As String, ByRef strDesvar As String) As Boolean
        Dim strSQL As String = ""
        Dim dttValvari As New DataTable

        Try
            strSQL = "SELECT vv_desvvar FROM valvari " & _
                     "WHERE codditt = " & CStrSQL(strDitta) & " AND " & _
                      "vv_codvari = " & CStrSQL(strCodvari) & " AND " & _
                      "vv_valvari = " & CStrSQL(strValvari)
            dttValvari = OpenRecordset(strSQL, CLE__APP.DBTIPO.MEMDB)
            If dttValvari.Rows.Count = 0 Then Return False
            strDesvar = dttValvari.Rows(0)("vv_desvvar").ToString
            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, Me.oApp.InfoError, "", False))
        Finally
            ' The Finally block also runs on the early Return False, so the table is released on
            ' every path.
            dttValvari.Clear()
            dttValvari.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Uses the same filter as CaricaImpostazioni, but TOP 1 fetches at most one row, because only
    ''' whether any row exists matters here.
    ''' </summary>
    Public Overridable Function EsistonoImpostazioni() As Boolean
        Dim strSQL As String = ""
        Dim dttImpostazioni As New DataTable

        Try
            strSQL = "SELECT TOP 1 rd_liv2 FROM REGDIR WHERE rd_liv1 = 'BSDBEMRP' AND rd_liv2 LIKE 'SAVE_%' ORDER BY rd_liv1, rd_liv2, rd_liv3"
            dttImpostazioni = OpenRecordset(strSQL, CLE__APP.DBTIPO.TDB)
            If dttImpostazioni.Rows.Count = 0 Then Return False
            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, Me.oApp.InfoError, "", False))
        Finally
            dttImpostazioni.Clear()
            dttImpostazioni.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Matches rd_liv2 exactly and does not require the SAVE prefix, so any REGDIR entry under
    ''' BSDBEMRP with that name counts as existing.
    ''' </summary>
    Public Overridable Function ImpostazioneGiaEsistente(ByVal strLiv2 As String) As Boolean
        Dim strSQL As String = ""
        Dim dttImpostazioni As New DataTable

        Try
            strSQL = "SELECT rd_liv1 FROM REGDIR WHERE rd_liv1 = 'BSDBEMRP' AND rd_liv2 = " & CStrSQL(strLiv2) & " ORDER BY rd_liv1, rd_liv2, rd_liv3"
            dttImpostazioni = OpenRecordset(strSQL, CLE__APP.DBTIPO.TDB)
            If dttImpostazioni.Rows.Count > 0 Then Return True
            Return False

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, Me.oApp.InfoError, "", False))
        Finally
            dttImpostazioni.Clear()
            dttImpostazioni.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Sets tt_valore to 1 on every ttstlocs row of this company and instance, so all of them
    ''' become the starting level that CreazioneFiltroArticoli1 expands.
    ''' </summary>
    Public Overridable Function CreazioneFiltroArticoli0(ByVal strDitta As String, ByVal lIITTstlocs As Integer) As Boolean
        Dim strSQL As String = ""

        Try
            strSQL = " UPDATE ttstlocs SET tt_valore = 1" & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND instid = " & lIITTstlocs
            Execute(strSQL, CLE__APP.DBTIPO.MEMDB)
            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, Me.oApp.InfoError, "", False))
        End Try
    End Function
    ''' <summary>
    ''' Moves the selection in ttstlocs down one level. Rows with tt_valore 1 are the current level
    ''' and 2 marks children just found. For example, if A is 1 and zzllcmake links A to B and C,
    ''' one call leaves A at 0 and B and C at 1; the next call looks for the children of B and C.
    ''' bEsci is only ever set to True here and is never cleared.
    ''' </summary>
    Public Overridable Function CreazioneFiltroArticoli1(ByVal strDitta As String, ByVal lIITTstlocs As Integer, ByRef bEsci As Boolean) As Boolean
        Dim strSQL As String = ""
        Dim rsObj As New DataTable
        Dim lNRigheInTabella As Integer = 0

        Try
            strSQL = " INSERT INTO ttstlocs (codditt, instid, tt_codart, tt_lotto, tt_magaz, tt_valore)" & _
                     " SELECT DISTINCT " & CStrSQL(strDitta) & ", " & lIITTstlocs & ", zlm_figlio, zlm_figliofas, 9999, 2" & _
                     " FROM zzllcmake INNER JOIN ttstlocs AS T1 ON zzllcmake.codditt = T1.codditt AND zzllcmake.zlm_padre = T1.tt_codart AND zzllcmake.zlm_padrefas = T1.tt_lotto " & _
                     " WHERE T1.codditt = " & CStrSQL(strDitta) & _
                     " AND T1.instid = " & lIITTstlocs & _
                     " AND T1.tt_valore = 1" & _
                     " AND NOT EXISTS (SELECT T2.tt_codart" & _
                     " FROM ttstlocs AS T2" & _
                     " WHERE T2.codditt = " & CStrSQL(strDitta) & _
                     " AND T2.instid = " & lIITTstlocs & _
                     " AND T2.tt_codart = zzllcmake.zlm_figlio" & _
                     " AND T2.tt_lotto = zzllcmake.zlm_figliofas)"
            ' A child, stored as article plus phase in tt_codart and tt_lotto, is added only if
            ' that pair is not already present for this instance with any tt_valore. Each pass can
            ' therefore only add new pairs, so repeated calls end when no new pair is left.
            Execute(strSQL, CLE__APP.DBTIPO.MEMDB)

            'Aggiornamento a Selezionato dell'articolo padre
            '-----------------------------------------------
            lNRigheInTabella = 0
            ' The number of rows with tt_valore 2 is the number of children added by the insert
            ' above.
            strSQL = " SELECT Count(*) As Totale" & _
                     " FROM ttstlocs" & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND tt_valore = 2" & _
                     " AND instid = " & lIITTstlocs
            rsObj = OpenRecordset(strSQL, CLE__APP.DBTIPO.MEMDB)
            If Not rsObj.Rows.Count = 0 Then lNRigheInTabella = NTSCInt(rsObj.Rows(0)("Totale").ToString)
            rsObj.Clear()
            rsObj.Dispose()
            ' No new children means the walk is finished. The current rows stay at tt_valore 1 and
            ' the caller is told to stop through bEsci.
            If lNRigheInTabella = 0 Then
                bEsci = True
                Return True
            End If

            ' This must run before the 2-to-1 update; in the other order, the children just
            ' promoted to 1 would be reset to 0 as well.
            strSQL = " UPDATE ttstlocs SET tt_valore = 0" & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND tt_valore = 1" & _
                     " AND instid = " & lIITTstlocs
            Execute(strSQL, CLE__APP.DBTIPO.MEMDB)

            strSQL = " UPDATE ttstlocs SET tt_valore = 1" & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND tt_valore = 2" & _
                     " AND instid = " & lIITTstlocs
            Execute(strSQL, CLE__APP.DBTIPO.MEMDB)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, Me.oApp.InfoError, "", False))
        End Try
    End Function
    ''' <summary>
    ''' Sets every row still at tt_valore 1 to 0, such as the last level that
    ''' CreazioneFiltroArticoli1 leaves marked when it sets bEsci.
    ''' </summary>
    Public Overridable Function CreazioneFiltroArticoli2(ByVal strDitta As String, ByVal lIITTstlocs As Integer) As Boolean
        Dim strSQL As String = ""

        Try

            strSQL = " UPDATE ttstlocs SET tt_valore = 0" & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND tt_valore = 1" & _
                     " AND instid = " & lIITTstlocs
            Execute(strSQL, CLE__APP.DBTIPO.MEMDB)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, Me.oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds zzllcmake for the company as links from parent (zlm_padre, zlm_padrefas) to child
    ''' (zlm_figlio, zlm_figliofas), where phase 0 means the article is not managed by phases. Every
    ''' row starts with zlm_select 0, which CalcolaLLC depends on.
    ''' </summary>
    Public Overridable Function CalcolaLLCPrimoGiroInizio(ByVal strDitta As String) As Boolean
        Dim strSQL As String = ""
        Dim rsObj As New DataTable
        Dim i As Integer

        Try
            'Questo primo giro e' relativo alla gestione dell'LLC nella BOM vista normale.
            'Viene qui inserita una riga tutte le volte che esiste un padre del movimento di scarico (padre = destinazione finale) 
            '   e relativo figlio uguale all'articolo sottoscorta.
            'L'articolo padre non deve essere variante kit, mentre sia padre che figlio 
            '   non devono essere gestiti a fasi.

            'Cancello quello che trovo
            '-------------------------
            strSQL = "DELETE FROM zzllcmake WHERE codditt = " & CStrSQL(strDitta)
            ' zzllcnew is emptied together with zzllcmake, so the levels that CalcolaLLC writes
            ' afterwards come only from the links rebuilt here.
            Execute(strSQL, CLE__APP.DBTIPO.MEMDB)
            strSQL = "DELETE FROM zzllcnew WHERE codditt = " & CStrSQL(strDitta)
            Execute(strSQL, CLE__APP.DBTIPO.MEMDB)


            'Nella bom vista normale
            '-----------------------
            strSQL = " INSERT INTO zzllcmake (codditt, zlm_padre, zlm_figlio, zlm_select, zlm_padrefas, zlm_figliofas)" & _
                     " SELECT DISTINCT " & CStrSQL(strDitta) & ", articoP.ar_codart, md_codfigli, 0, 0, 0" & _
                     " FROM (movdis INNER JOIN artico AS articoP ON movdis.codditt = articoP.codditt AND movdis.md_coddb = articoP.ar_coddb) " & _
                     " INNER JOIN artico AS articoF ON movdis.codditt = articoF.codditt AND movdis.md_codfigli = articoF.ar_codart" & _
                     " WHERE articoP.codditt = " & CStrSQL(strDitta) & _
                     " AND articoP.ar_gesvar <> 'K' AND articoP.ar_gesfasi = 'N' AND articoF.ar_gesfasi = 'N'"
            ' movdis lines belong to the parent through md_coddb = ar_coddb, and the child is
            ' found by article code. Kit-variant children are not excluded here; they are handled
            ' by the loop below.
            Execute(strSQL, CLE__APP.DBTIPO.MEMDB)

            'Nella bom a varianti kit
            '------------------------
            strSQL = " INSERT INTO zzllcmake (codditt, zlm_padre, zlm_figlio, zlm_select, zlm_padrefas, zlm_figliofas)" & _
                     " SELECT DISTINCT " & CStrSQL(strDitta) & ", articoP.ar_codart, articoF.ar_codart, 0, 0, 0" & _
                     " FROM (movdis INNER JOIN artico AS articoP ON movdis.codditt = articoP.codditt AND movdis.md_coddb = articoP.ar_coddb) " & _
                     " INNER JOIN artico AS articoF ON movdis.codditt = articoF.codditt AND movdis.md_codfigli = articoF.ar_coddb" & _
                     " WHERE articoP.codditt = " & CStrSQL(strDitta) & _
                     " AND articoP.ar_gesvar <> 'K' AND articoF.ar_gesvar <> 'K' AND articoP.ar_gesfasi = 'N' " & _
                     " AND articoF.ar_gesfasi = 'N' " & _
                     " AND NOT EXISTS (SELECT zlm_padre FROM zzllcmake" & _
                     " WHERE zzllcmake.codditt = " & CStrSQL(strDitta) & _
                     " AND zlm_padre = articoP.ar_codart" & _
                     " AND zlm_figlio = articoF.ar_codart) "
            ' Here the child is found through its ar_coddb instead of its article code. NOT EXISTS
            ' skips pairs the first insert already added, and ignoring phases is enough because
            ' every row so far has phase 0.
            Execute(strSQL, CLE__APP.DBTIPO.MEMDB)

            strSQL = " SELECT zlm_padre, zlm_figlio, ar_coddb " & _
                     " FROM zzllcmake INNER JOIN artico ON zzllcmake.codditt = artico.codditt AND zzllcmake.zlm_figlio = artico.ar_codart" & _
                     " WHERE zzllcmake.codditt = " & CStrSQL(strDitta) & _
                     " AND artico.ar_gesvar = 'K'" & _
                     " AND ar_coddb is not null"
            ' These rows are links whose child is a kit-variant article with its own ar_coddb, all
            ' coming from the first insert.
            rsObj = OpenRecordset(strSQL, CLE__APP.DBTIPO.MEMDB)

            If Not (rsObj.Rows.Count = 0) Then
                For i = 0 To rsObj.Rows.Count - 1
                    ' Renames the child to its ar_coddb unless that link already exists for the
                    ' same parent. Example: if P links to K1 and K2, and both have ar_coddb D1,
                    ' the first row becomes P to D1. The second row then finds P to D1 already
                    ' present and keeps K2.
                    strSQL = " UPDATE zzllcmake SET zlm_figlio = " & CStrSQL(rsObj.Rows(i)("ar_coddb")) & _
                             " WHERE codditt = " & CStrSQL(strDitta) & _
                             " AND zlm_padre = " & CStrSQL(rsObj.Rows(i)("zlm_padre")) & _
                             " AND zlm_figlio = " & CStrSQL(rsObj.Rows(i)("zlm_figlio")) & _
                             " AND NOT EXISTS ( SELECT zlm_padre, zlm_figlio FROM zzllcmake" & _
                             " WHERE codditt = " & CStrSQL(strDitta) & _
                             " AND zlm_padre = " & CStrSQL(rsObj.Rows(i)("zlm_padre")) & _
                             " AND zlm_figlio = " & CStrSQL(rsObj.Rows(i)("ar_coddb")) & ")"
                    Execute(strSQL, CLE__APP.DBTIPO.MEMDB)
                Next
            End If
            rsObj.Clear()
            rsObj.Dispose()


            'Aggiorno le fasi alle radici
            '----------------------------
            strSQL = " INSERT INTO zzllcmake (codditt, zlm_padre, zlm_figlio, zlm_select, zlm_padrefas, zlm_figliofas) " & _
                     " SELECT DISTINCT " & CStrSQL(strDitta) & ", articoP.ar_codart, articoF.ar_codart, 0, 0, md_fasefigli " & _
                     " FROM (movdis INNER JOIN artico AS articoP ON movdis.codditt = articoP.codditt AND movdis.md_coddb = articoP.ar_coddb) " & _
                     " INNER JOIN artico AS articoF ON movdis.codditt = articoF.codditt AND movdis.md_codfigli = articoF.ar_coddb" & _
                     " WHERE articoP.codditt = " & CStrSQL(strDitta) & _
                     " AND articoP.ar_gesfasi = 'N' " & _
                     " AND articoF.ar_gesfasi = 'S' " & _
                     " AND NOT EXISTS (SELECT Z1.zlm_padre FROM zzllcmake AS Z1 WHERE Z1.codditt = " & CStrSQL(strDitta) & _
                     " AND Z1.zlm_padre = articoP.ar_codart AND Z1.zlm_figlio = articoF.ar_codart AND Z1.zlm_padrefas = 0 AND Z1.zlm_figliofas = md_fasefigli)"
            ' Covers a parent without phases and a child with phases; the child phase comes from
            ' md_fasefigli. Unlike the earlier inserts, no ar_gesvar condition applies. The NOT
            ' EXISTS compares phases too, so the next statement does not repeat a link this one
            ' added.
            Execute(strSQL, CLE__APP.DBTIPO.MEMDB)

            strSQL = " INSERT INTO zzllcmake (codditt, zlm_padre, zlm_figlio, zlm_select, zlm_padrefas, zlm_figliofas) " & _
                     " SELECT DISTINCT " & CStrSQL(strDitta) & ", articoP.ar_codart, articoF.ar_codart, 0, 0, md_fasefigli " & _
                     " FROM (movdis INNER JOIN artico AS articoP ON movdis.codditt = articoP.codditt AND movdis.md_coddb = articoP.ar_coddb) " & _
                     " INNER JOIN artico AS articoF ON movdis.codditt = articoF.codditt AND movdis.md_codfigli = articoF.ar_codart" & _
                     " WHERE articoP.codditt = " & CStrSQL(strDitta) & _
                     " AND articoP.ar_gesfasi = 'N' " & _
                     " AND articoF.ar_gesfasi = 'S' " & _
                     " AND NOT EXISTS (SELECT Z1.zlm_padre FROM zzllcmake AS Z1 WHERE Z1.codditt = " & CStrSQL(strDitta) & _
                     " AND Z1.zlm_padre = articoP.ar_codart AND Z1.zlm_figlio = articoF.ar_codart AND Z1.zlm_padrefas = 0 AND Z1.zlm_figliofas = md_fasefigli)"
            ' Same as the previous insert, but it matches the child by article code instead of
            ' ar_coddb.
            Execute(strSQL, CLE__APP.DBTIPO.MEMDB)

            strSQL = " INSERT INTO zzllcmake (codditt, zlm_padre, zlm_figlio, zlm_select, zlm_padrefas, zlm_figliofas) " & _
                     " SELECT DISTINCT " & CStrSQL(strDitta) & ", articoP.ar_codart, articoF.ar_codart, 0, dd_fase, 0 " & _
                     " FROM ((movdis INNER JOIN artico AS articoP ON movdis.codditt = articoP.codditt AND movdis.md_coddb = articoP.ar_coddb) " & _
                     " INNER JOIN artico AS articoF ON movdis.codditt = articoF.codditt AND movdis.md_codfigli = articoF.ar_coddb) " & _
                     " INNER JOIN cicli ON cicli.codditt = movdis.codditt AND cicli.dd_coddb = movdis.md_coddb AND cicli.dd_fase = movdis.md_faseiniz" & _
                     " WHERE articoP.codditt = " & CStrSQL(strDitta) & _
                     " AND articoP.ar_gesfasi = 'S' " & _
                     " AND articoF.ar_gesfasi = 'N' " & _
                     " AND NOT EXISTS (SELECT Z1.zlm_padre FROM zzllcmake AS Z1 WHERE Z1.codditt = " & CStrSQL(strDitta) & _
                     " AND Z1.zlm_padre = articoP.ar_codart AND Z1.zlm_figlio = articoF.ar_codart AND Z1.zlm_padrefas = dd_fase AND Z1.zlm_figliofas = 0)"
            ' The parent phase comes from cicli, and only movdis lines whose md_faseiniz is a
            ' phase listed in cicli for that bill are used, because of the inner join.
            Execute(strSQL, CLE__APP.DBTIPO.MEMDB)

            strSQL = " INSERT INTO zzllcmake (codditt, zlm_padre, zlm_figlio, zlm_select, zlm_padrefas, zlm_figliofas) " & _
                     " SELECT DISTINCT " & CStrSQL(strDitta) & ", articoP.ar_codart, articoF.ar_codart, 0, dd_fase, 0 " & _
                     " FROM ((movdis INNER JOIN artico AS articoP ON movdis.codditt = articoP.codditt AND movdis.md_coddb = articoP.ar_coddb) " & _
                     " INNER JOIN artico AS articoF ON movdis.codditt = articoF.codditt AND movdis.md_codfigli = articoF.ar_codart) " & _
                     " INNER JOIN cicli ON cicli.codditt = movdis.codditt AND cicli.dd_coddb = movdis.md_coddb AND cicli.dd_fase = movdis.md_faseiniz" & _
                     " WHERE articoP.codditt = " & CStrSQL(strDitta) & _
                     " AND articoP.ar_gesfasi = 'S' " & _
                     " AND articoF.ar_gesfasi = 'N' " & _
                     " AND NOT EXISTS (SELECT Z1.zlm_padre FROM zzllcmake AS Z1 WHERE Z1.codditt = " & CStrSQL(strDitta) & _
                     " AND Z1.zlm_padre = articoP.ar_codart AND Z1.zlm_figlio = articoF.ar_codart AND Z1.zlm_padrefas = dd_fase AND Z1.zlm_figliofas = 0)"
            ' Same as the previous insert, but it matches the child by article code.
            Execute(strSQL, CLE__APP.DBTIPO.MEMDB)

            strSQL = "INSERT INTO zzllcmake (codditt, zlm_padre, zlm_figlio, zlm_select, zlm_padrefas, zlm_figliofas) " & _
                     " SELECT DISTINCT " & CStrSQL(strDitta) & ", articoP.ar_codart, articoF.ar_codart, 0, dd_fase, md_fasefigli " & _
                     " FROM ((movdis INNER JOIN artico AS articoP ON movdis.codditt = articoP.codditt AND movdis.md_coddb = articoP.ar_coddb) " & _
                     " INNER JOIN artico AS articoF ON movdis.codditt = articoF.codditt AND movdis.md_codfigli = articoF.ar_coddb) " & _
                     " INNER JOIN cicli ON cicli.codditt = movdis.codditt AND cicli.dd_coddb = movdis.md_coddb AND cicli.dd_fase = movdis.md_faseiniz" & _
                     " WHERE articoP.codditt = " & CStrSQL(strDitta) & _
                     " AND articoP.ar_gesfasi = 'S' " & _
                     " AND articoF.ar_gesfasi = 'S' " & _
                     " AND NOT EXISTS (SELECT Z1.zlm_padre FROM zzllcmake AS Z1 WHERE Z1.codditt = " & CStrSQL(strDitta) & _
                     " AND Z1.zlm_padre = articoP.ar_codart AND Z1.zlm_figlio = articoF.ar_codart AND Z1.zlm_padrefas = dd_fase AND Z1.zlm_figliofas = md_fasefigli)"
            ' Covers the case where both parent and child are managed by phases, with the parent
            ' phase from cicli and the child phase from md_fasefigli.
            Execute(strSQL, CLE__APP.DBTIPO.MEMDB)

            strSQL = " INSERT INTO zzllcmake (codditt, zlm_padre, zlm_figlio, zlm_select, zlm_padrefas, zlm_figliofas) " & _
                     " SELECT DISTINCT " & CStrSQL(strDitta) & ", articoP.ar_codart, articoF.ar_codart, 0, dd_fase, md_fasefigli " & _
                     " FROM ((movdis INNER JOIN artico AS articoP ON movdis.codditt = articoP.codditt AND movdis.md_coddb = articoP.ar_coddb) " & _
                     " INNER JOIN artico AS articoF ON movdis.codditt = articoF.codditt AND movdis.md_codfigli = articoF.ar_codart) " & _
                     " INNER JOIN cicli ON cicli.codditt = movdis.codditt AND cicli.dd_coddb = movdis.md_coddb AND cicli.dd_fase = movdis.md_faseiniz" & _
                     " WHERE articoP.codditt = " & CStrSQL(strDitta) & _
                     " AND articoP.ar_gesfasi = 'S' " & _
                     " AND articoF.ar_gesfasi = 'S' " & _
                     " AND NOT EXISTS (SELECT Z1.zlm_padre FROM zzllcmake AS Z1 WHERE Z1.codditt = " & CStrSQL(strDitta) & _
                     " AND Z1.zlm_padre = articoP.ar_codart AND Z1.zlm_figlio = articoF.ar_codart AND Z1.zlm_padrefas = dd_fase AND Z1.zlm_figliofas = md_fasefigli)"
            ' Same as the previous insert, but it matches the child by article code.
            Execute(strSQL, CLE__APP.DBTIPO.MEMDB)


            'Carico i passaggi a fasi successive degli articoli gestiti a fasi
            '-----------------------------------------------------------------
            strSQL = " INSERT INTO zzllcmake (codditt, zlm_padre, zlm_figlio, zlm_select, zlm_padrefas, zlm_figliofas) " & _
                     " SELECT DISTINCT " & CStrSQL(strDitta) & ", artico.ar_codart, artico.ar_codart, 0, cicli.dd_fase, Max(cicliF.dd_fase) " & _
                     " FROM (cicli INNER JOIN artico ON cicli.codditt = artico.codditt AND cicli.dd_coddb = artico.ar_coddb) " & _
                     " INNER JOIN cicli AS cicliF ON cicliF.codditt = artico.codditt AND cicliF.dd_coddb = artico.ar_coddb AND cicliF.dd_fase < cicli.dd_fase " & _
                     " WHERE artico.codditt = " & CStrSQL(strDitta) & _
                     " AND artico.ar_gesfasi = 'S' " & _
                     " GROUP BY artico.ar_codart, cicli.dd_fase " & _
                     " ORDER BY artico.ar_codart, cicli.dd_fase DESC"
            ' Links each phase of a phased article to its nearest lower phase. Example: phases 10,
            ' 20 and 30 give (A,20) to (A,10) and (A,30) to (A,20). Phase 10 has no lower phase,
            ' so the inner join drops it.
            Execute(strSQL, CLE__APP.DBTIPO.MEMDB)

            'Elimino tutte le eventuali righe figlio=padre
            '---------------------------------------------
            strSQL = " DELETE FROM zzllcmake WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND zlm_padre = zlm_figlio" & _
                     " AND zlm_padrefas = zlm_figliofas"
            ' A link from an article and phase to itself would count as its own child in
            ' CalcolaLLC, so it would never be selected and zzllcmake would never empty. Self
            ' links between different phases of the same article are kept.
            Execute(strSQL, CLE__APP.DBTIPO.MEMDB)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, Me.oApp.InfoError, "", False))
        End Try
    End Function

    ''' <summary>
    ''' Removes one level from zzllcmake and records it in zzllcnew with level nLLC. Example: with A
    ''' to B and B to C, a call with 0 records A and leaves B to C, and a call with 1 records B,
    ''' empties the table and sets bEsci. C is never recorded, because only parents are written.
    ''' bEsci is never cleared here.
    ''' </summary>
    Public Overridable Function CalcolaLLC(ByVal strDitta As String, ByVal nLLC As Integer, ByRef bEsci As Boolean) As Boolean
        Dim strSQL As String = ""
        Dim rsObj As New DataTable
        Dim lNRigheInTabella As Integer = 0

        Try
            strSQL = " UPDATE zzllcmake SET zlm_select = 1" & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND NOT EXISTS (SELECT T2.zlm_padre" & _
                     " FROM zzllcmake AS T2" & _
                     " WHERE T2.codditt = " & CStrSQL(strDitta) & _
                     " AND T2.zlm_figlio = zzllcmake.zlm_padre" & _
                     " AND T2.zlm_figliofas = zzllcmake.zlm_padrefas)"
            ' A row is selected when no remaining link has its parent article and phase as a
            ' child. The test depends only on that parent, so all rows of one parent are selected
            ' in the same call, and each parent/phase pair reaches zzllcnew in one call only.
            Execute(strSQL, CLE__APP.DBTIPO.MEMDB)

            strSQL = " INSERT INTO zzllcnew (codditt, zln_codart, zln_llcode, zln_fase)" & _
                     " SELECT DISTINCT " & CStrSQL(strDitta) & ", zlm_padre, " & nLLC & ", zlm_padrefas" & _
                     " FROM zzllcmake" & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND zlm_select = 1"
            Execute(strSQL, CLE__APP.DBTIPO.MEMDB)

            strSQL = " DELETE FROM zzllcmake" & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND zlm_select = 1"
            ' The selected rows are deleted, so the next call judges the parents that remain
            ' against a smaller set of links. This is also why zlm_select is 0 on every row at the
            ' start of each call.
            Execute(strSQL, CLE__APP.DBTIPO.MEMDB)

            lNRigheInTabella = 0
            strSQL = " SELECT Count(*) As Totale " & _
                     " FROM zzllcmake" & _
                     " WHERE codditt = " & CStrSQL(strDitta)
            rsObj = OpenRecordset(strSQL, CLE__APP.DBTIPO.MEMDB)
            If Not rsObj.Rows.Count = 0 Then lNRigheInTabella = NTSCInt(rsObj.Rows(0)("Totale").ToString)
            rsObj.Clear()
            rsObj.Dispose()
            ' An empty zzllcmake means every link has been given a level. Both paths return True,
            ' so only bEsci tells the caller to stop.
            If lNRigheInTabella = 0 Then
                bEsci = True
                Return True
            End If

            Return True


        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, Me.oApp.InfoError, "", False))
        End Try
    End Function

End Class
