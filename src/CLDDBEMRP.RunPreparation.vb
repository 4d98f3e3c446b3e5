Option Strict Off
Option Explicit On

Imports System.Data.Common

Partial Public Class CLDDBEMRP
	Inherits CLDDBTRDB

    ''' <summary>
    ''' Prepares the database for an MRP run for one company code: it fills and adjusts the
    ''' low-level-code work table zzllcnew, copies its levels back to artico, artfasi or distbas,
    ''' purges ordlist proposals together with the rows tied to them, reads item, warehouse and
    ''' phase parameters into DataTables, and looks up a maximum lot size. AggiornaLLC reads the
    ''' zln_llcode values that CalcolaLLCPrimoGiroFine writes into zzllcnew, and it skips any row
    ''' left at 9999. Every method builds its SQL by concatenating CStrSQL-quoted text or bare
    ''' numbers and runs it through Execute or OpenRecordset. On failure, GestError gets the SQL
    ''' text last assigned and an NTSException is thrown, so True is the only value the Boolean
    ''' methods return. Only AggiornaLLC opens its own connection and transaction; elsewhere each
    ''' statement runs on its own, so a failure partway keeps the statements that already ran.
    ''' </summary>
    Public Overridable Function CalcolaLLCPrimoGiroFine(ByVal strDitta As String, ByVal bModLex As Boolean) As Boolean
        ' Declared outside the Try so the Catch can pass the statement that was being built or run
        ' to GestError.
        Dim strSQL As String = ""

        Try

            'inserisco i nuovi articoli
            strSQL = " INSERT INTO zzllcnew" & _
                    " (codditt, zln_codart, zln_llcode, zln_fase)" & _
                    " SELECT " & CStrSQL(strDitta) & ", ar_codart, 9999, ar_ultfase " & _
                    " FROM artico" & _
                    " WHERE codditt = " & CStrSQL(strDitta) & _
                    " AND (ar_gesvar <> 'K' Or (ar_gesvar = 'K' And ar_coddb is null))" & _
                    " AND NOT EXISTS (SELECT T1.zln_codart, T1.zln_fase FROM zzllcnew AS T1 WHERE T1.codditt = " & CStrSQL(strDitta) & " AND T1.zln_codart = ar_codart AND T1.zln_fase = ar_ultfase)"
            ' Adds each artico item of the company at level 9999 and phase ar_ultfase, unless
            ' zzllcnew already holds that code and phase. Items with ar_gesvar 'K' are added here
            ' only when ar_coddb is null. Because of the NOT EXISTS the insert can be repeated
            ' without duplicates: for an item with ar_ultfase 3 that already has a row at phase 3,
            ' nothing is added, but a row at phase 0 alone does not stop a new row at phase 3.
            Execute(strSQL)


            ' inserito per gli articoli con chiave variante lettera
            strSQL = " INSERT INTO zzllcnew" & _
                     " (codditt, zln_codart, zln_llcode, zln_fase)" & _
                     " SELECT " & CStrSQL(strDitta) & ", ar_codart, zln_llcode, 0" & _
                     " FROM artico" & _
                     " INNER JOIN zzllcnew ON artico.codditt = zzllcnew.codditt AND artico.ar_coddb = zzllcnew.zln_codart" & _
                     " WHERE artico.codditt = " & CStrSQL(strDitta) & _
                     " AND artico.ar_gesvar = 'K'" & _
                     " AND NOT EXISTS (SELECT T1.zln_codart FROM zzllcnew AS T1 WHERE T1.codditt = " & CStrSQL(strDitta) & " AND T1.zln_codart = ar_codart)"
            ' Items with ar_gesvar 'K' and an ar_coddb take the level of the zzllcnew row whose
            ' code equals their ar_coddb, at phase 0. For example, item V with ar_coddb B, where B
            ' sits at level 2, is added as (V, 2, 0). It runs after the first insert, so K items
            ' pointing to items added there can already find a row. Its NOT EXISTS checks the code
            ' only, not the phase.
            Execute(strSQL)

            strSQL = " DELETE FROM zzllcmake WHERE codditt = " & CStrSQL(strDitta)
            ' Clears zzllcmake for the company; no other method here reads or writes that table.
            Execute(strSQL)


            strSQL = " UPDATE zzllcnew " & _
                     " SET zln_llcode = 9999 " & _
                     " FROM zzllcnew INNER JOIN artico ON zzllcnew.codditt = artico.codditt AND zzllcnew.zln_codart = artico.ar_codart" & _
                     " WHERE artico.codditt = " & CStrSQL(strDitta) & _
                     " AND ar_makebuy = 'B' AND ar_gesfasi = 'N'"
            ' Items bought (ar_makebuy 'B') that have no phase management are put back to 9999, so
            ' AggiornaLLC will not overwrite their level.
            Execute(strSQL)

            strSQL = " UPDATE zzllcnew " & _
                     " SET zln_llcode = 9999 " & _
                     " FROM zzllcnew INNER JOIN artfasi ON zzllcnew.codditt = artfasi.codditt AND zzllcnew.zln_codart = artfasi.af_codart AND zzllcnew.zln_fase = artfasi.af_fase" & _
                     " WHERE artfasi.codditt = " & CStrSQL(strDitta) & _
                     " AND af_makebuy = 'B'"
            ' Same reset per phase: only the zzllcnew rows whose code and phase match an artfasi
            ' row with af_makebuy 'B' go back to 9999.
            Execute(strSQL)

            ' With bModLex False, each phase-managed item is reduced to a single zzllcnew row at
            ' phase 0.
            If bModLex = False Then
                strSQL = " DELETE zzllcnew FROM zzllcnew INNER JOIN artico ON zzllcnew.codditt = artico.codditt And zzllcnew.zln_codart = artico.ar_codart" & _
                          " WHERE  zzllcnew.codditt = " & CStrSQL(strDitta) & _
                          " AND ar_gesfasi = 'S'  AND zln_fase <> ar_ultfase "
                ' Drops the rows of phase-managed items whose phase is not ar_ultfase. This must
                ' come before the update that follows; run the other way round, several phases
                ' would collapse into duplicate rows at phase 0. Example: item P with rows at
                ' phases 1, 2 and 3 and ar_ultfase 3 keeps only the phase-3 row.
                Execute(strSQL)

                'mette a zero la fase per gli articoli a gestione fasi
                'non si parla di semilavorati e materiali che hanno diverse fasi quindi
                'il codice sopra messo è ininfluente
                'presuppone che l'utente non abbia diverse fasi sullo stesso codice
                strSQL = " UPDATE zzllcnew" & _
                         " SET zln_fase = 0 " & _
                         " FROM zzllcnew INNER JOIN artico ON zzllcnew.codditt = artico.codditt AND zzllcnew.zln_codart = artico.ar_codart " & _
                         " WHERE zzllcnew.codditt = " & CStrSQL(strDitta) & _
                         " AND ar_gesfasi = 'S'"
                ' The remaining row of each phase-managed item is renumbered to phase 0, so in the
                ' example P ends up as one row at phase 0.
                Execute(strSQL)
            End If

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Copies zzllcnew levels back to the master tables. When bArtico is True it writes artico and
    ''' artfasi, and when False it writes distbas.db_fascialiv. Rows at 9999 are never written, so
    ''' those targets keep their previous value. All statements share the connection from ApriDB,
    ''' passed as the third argument to Execute, so they commit or roll back together.
    ''' </summary>
    Public Overridable Function AggiornaLLC(ByVal strDitta As String, ByVal bArtico As Boolean) As Boolean
        Dim strSQL As String = "", conn As DbConnection = Nothing
        Try

            conn = ApriDB()
            ApriTrans(conn)

            If bArtico Then

                strSQL = " UPDATE artico" & _
                        " SET ar_livmindb = zln_llcode " & _
                        " FROM artico INNER JOIN zzllcnew ON artico.codditt = zzllcnew.codditt AND artico.ar_codart = zzllcnew.zln_codart" & _
                        " WHERE zzllcnew.codditt = " & CStrSQL(strDitta) & _
                        " AND zln_llcode < 9999" & _
                        " AND ar_gesfasi = 'N'"
                ' Items without phase management are matched on code only, not on phase.
                Execute(strSQL, , conn)

                strSQL = " UPDATE artfasi" & _
                        " SET af_livmindb = zln_llcode " & _
                        " FROM (artfasi INNER JOIN zzllcnew ON artfasi.codditt = zzllcnew.codditt AND artfasi.af_codart = zzllcnew.zln_codart AND artfasi.af_fase = zzllcnew.zln_fase) INNER JOIN artico ON artfasi.codditt = artico.codditt AND artfasi.af_codart = artico.ar_codart" & _
                        " WHERE zzllcnew.codditt = " & CStrSQL(strDitta) & _
                        " AND zln_llcode < 9999" & _
                        " AND ar_gesfasi = 'S'"
                ' Phase-managed items are matched on code and phase into artfasi. After
                ' CalcolaLLCPrimoGiroFine has run with bModLex False their zln_fase is 0, so only
                ' artfasi rows at phase 0 are reached.
                Execute(strSQL, , conn)

            Else

                'aggiorno DISTBAS
                strSQL = " UPDATE distbas" & _
                         " SET db_fascialiv = zln_llcode " & _
                         " FROM distbas INNER JOIN zzllcnew ON distbas.codditt = zzllcnew.codditt AND distbas.db_coddb = zzllcnew.zln_codart" & _
                         " WHERE zzllcnew.codditt = " & CStrSQL(strDitta) & _
                         " AND zln_llcode < 9999"
                ' Bills of materials are matched by db_coddb against the zzllcnew item code.
                Execute(strSQL, , conn)

            End If

            'TRANSAZIONE
            ChiudiTrans()
            conn.Close()

            Return True

        Catch ex As Exception
            ' Rolls back only when a transaction is open, since the failure may have come from
            ' ApriDB or ApriTrans before one was started.
            If IsInTrans Then AnnullaTrans()
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Deletes proposals in state 'X' along with the rows tied to them. The self-join finds parents
    ''' in state 'X' as ordlist_1, and child rows are the ordlist rows whose ol_olprogr points at
    ''' such a parent. Children and the tables keyed on the parent's ol_progr are cleared first, and
    ''' the parents last, because every earlier statement finds its rows by joining to them.
    ''' ordlisttc is touched only when bTcp is True.
    ''' </summary>
    Public Overridable Function CancellaOrdlistX(ByVal strDitta As String, ByVal bTcp As Boolean) As Boolean
        Dim strSQL As String = ""
        Try
            If bTcp Then
                ' Clears the ordlisttc rows of the children; this must run before the children
                ' themselves are deleted, because it reaches them through ordlist.
                strSQL = " DELETE ordlisttc FROM ordlisttc INNER JOIN (ordlist INNER JOIN ordlist AS ordlist_1 ON ordlist.codditt = ordlist_1.codditt AND ordlist.ol_olprogr = ordlist_1.ol_progr ) ON ordlisttc.ol_progr = ordlist.ol_progr AND ordlisttc.codditt = ordlist.codditt " & _
                         " WHERE ordlist_1.codditt = " & CStrSQL(strDitta) & _
                         " AND ordlist_1.ol_stato = 'X'"
                Execute(strSQL)

            End If


            strSQL = " DELETE ordlist FROM ordlist INNER JOIN ordlist AS ordlist_1 ON ordlist.codditt = ordlist_1.codditt AND ordlist.ol_olprogr = ordlist_1.ol_progr" & _
                     " WHERE ordlist_1.codditt = " & CStrSQL(strDitta) & _
                     " AND ordlist_1.ol_stato = 'X'"
            Execute(strSQL)


            ' zzattivit and, in the next statement, zzassris rows are linked through at_progr and
            ' as_progr to the 'X' rows themselves.
            strSQL = " DELETE zzattivit FROM zzattivit INNER JOIN ordlist AS ordlist_1 ON zzattivit.codditt = ordlist_1.codditt AND zzattivit.at_progr = ordlist_1.ol_progr" & _
                     " WHERE ordlist_1.codditt = " & CStrSQL(strDitta) & _
                     " AND ordlist_1.ol_stato = 'X'"
            Execute(strSQL)

            strSQL = " DELETE zzassris FROM zzassris INNER JOIN ordlist AS ordlist_1 ON zzassris.codditt = ordlist_1.codditt AND zzassris.as_progr = ordlist_1.ol_progr" & _
                     " WHERE ordlist_1.codditt = " & CStrSQL(strDitta) & _
                     " AND ordlist_1.ol_stato = 'X'"
            Execute(strSQL)


            If bTcp Then
                ' The parents' own ordlisttc rows go last among the dependent deletes, while the
                ' parents can still be joined.
                strSQL = " DELETE ordlisttc FROM ordlisttc INNER JOIN ordlist  ON ordlisttc.ol_progr = ordlist.ol_progr AND ordlisttc.codditt = ordlist.codditt " & _
                         " WHERE ordlist.codditt = " & CStrSQL(strDitta) & _
                         " AND ordlist.ol_stato = 'X'"
                Execute(strSQL)
            End If


            strSQL = " DELETE FROM ordlist WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND ol_stato = 'X'"
            Execute(strSQL)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try
    End Function


    ''' <summary>
    ''' Deletes unconfirmed proposals (ol_stato a single space) by type: 'H' when nckDelPropOP is 1,
    ''' 'O' when nckDelPropOF is 1 and 'X' when nckDelPropIT is 1. Any other flag value skips that
    ''' type. When nCodStabilimento is not 0, each statement gets an extra numeric ol_commen filter;
    ''' for example, 5 appends " AND ol_commen = 5". With 0 there is no filter.
    ''' </summary>
    Public Overridable Function CancellaOrdlist(ByVal strDitta As String, ByVal bTcp As Boolean, ByVal nckDelPropOP As Integer, ByVal nckDelPropOF As Integer, ByVal nckDelPropIT As Integer, ByVal nCodStabilimento As Integer) As Boolean
        Dim strSQL As String = ""
        Try

            If nckDelPropOP = 1 Then

                If bTcp Then
                    strSQL = " DELETE ordlisttc FROM ordlisttc INNER JOIN (ordlist INNER JOIN ordlist AS ordlist_1 ON ordlist.codditt = ordlist_1.codditt AND ordlist.ol_olprogr = ordlist_1.ol_progr ) ON ordlisttc.ol_progr = ordlist.ol_progr AND ordlisttc.codditt = ordlist.codditt " & _
                             " WHERE ordlist_1.codditt = " & CStrSQL(strDitta) & _
                             " AND ordlist_1.ol_tipork = 'H' AND ordlist_1.ol_stato = ' '"
                    ' For child rows the filter is applied to the parent alias ordlist_1, so
                    ' children are removed whatever their own ol_commen holds.
                    If nCodStabilimento <> 0 Then strSQL = strSQL & " AND ordlist_1.ol_commen = " & nCodStabilimento
                    Execute(strSQL)
                End If

                strSQL = " DELETE ordlist FROM ordlist INNER JOIN ordlist AS ordlist_1 ON ordlist.codditt = ordlist_1.codditt AND ordlist.ol_olprogr = ordlist_1.ol_progr" & _
                         " WHERE ordlist_1.codditt = " & CStrSQL(strDitta) & _
                         " AND ordlist_1.ol_tipork = 'H' AND ordlist_1.ol_stato = ' '"
                If nCodStabilimento <> 0 Then strSQL = strSQL & " AND ordlist_1.ol_commen = " & nCodStabilimento
                Execute(strSQL)

                strSQL = " DELETE zzattivit FROM zzattivit INNER JOIN ordlist AS ordlist_1 ON zzattivit.codditt = ordlist_1.codditt AND zzattivit.at_progr = ordlist_1.ol_progr" & _
                         " WHERE ordlist_1.codditt = " & CStrSQL(strDitta) & _
                         " AND ordlist_1.ol_tipork = 'H' AND ordlist_1.ol_stato=' '"
                If nCodStabilimento <> 0 Then strSQL = strSQL & " AND ordlist_1.ol_commen = " & nCodStabilimento
                Execute(strSQL)

                strSQL = " DELETE zzassris FROM zzassris INNER JOIN ordlist AS ordlist_1 ON zzassris.codditt = ordlist_1.codditt AND zzassris.as_progr = ordlist_1.ol_progr" & _
                         " WHERE ordlist_1.codditt = " & CStrSQL(strDitta) & _
                         " AND ordlist_1.ol_tipork = 'H' AND ordlist_1.ol_stato=' '"
                If nCodStabilimento <> 0 Then strSQL = strSQL & " AND ordlist_1.ol_commen = " & nCodStabilimento
                Execute(strSQL)

                'Azzero i riferimenti agli ordini di prod in attivit
                strSQL = " UPDATE attivit " & _
                         " SET attivit.at_suolprogr = 0, attivit.at_sufase = 0" & _
                         " FROM ordlist INNER JOIN attivit ON ordlist.codditt = attivit.codditt AND ordlist.ol_progr = attivit.at_suolprogr" & _
                         " WHERE ordlist.codditt = " & CStrSQL(strDitta) & _
                         " AND ordlist.ol_tipork = 'H'" & _
                         " AND ordlist.ol_stato = ' '"
                If nCodStabilimento <> 0 Then strSQL = strSQL & " AND ordlist.ol_commen = " & nCodStabilimento
                Execute(strSQL)

                If bTcp Then
                    strSQL = " DELETE ordlisttc FROM ordlisttc INNER JOIN ordlist  ON ordlisttc.ol_progr = ordlist.ol_progr AND ordlisttc.codditt = ordlist.codditt " & _
                             " WHERE ordlist.codditt = " & CStrSQL(strDitta) & _
                             " AND ol_tipork = 'H' AND ordlist.ol_stato = ' '"
                    If nCodStabilimento <> 0 Then strSQL = strSQL & " AND ordlist.ol_commen = " & nCodStabilimento
                    Execute(strSQL)
                End If

                strSQL = " DELETE FROM ordlist WHERE codditt = " & CStrSQL(strDitta) & _
                         " AND ol_tipork = 'H' AND ol_stato = ' '"
                If nCodStabilimento <> 0 Then strSQL = strSQL & " AND ol_commen = " & nCodStabilimento
                Execute(strSQL)

            End If

            If nckDelPropOF = 1 Then

                If bTcp Then
                    ' For 'O' proposals, and for 'X' proposals further on, only their own
                    ' ordlisttc rows and the ordlist rows are removed. Unlike 'H', there is no
                    ' child, zzattivit, zzassris or attivit handling for them.
                    strSQL = " DELETE ordlisttc FROM ordlisttc INNER JOIN ordlist  ON ordlisttc.ol_progr = ordlist.ol_progr AND ordlisttc.codditt = ordlist.codditt " & _
                             " WHERE ordlist.codditt = " & CStrSQL(strDitta) & _
                             " AND ol_tipork = 'O' AND ordlist.ol_stato = ' '"
                    If nCodStabilimento <> 0 Then strSQL = strSQL & " AND ordlist.ol_commen = " & nCodStabilimento
                    Execute(strSQL)
                End If

                strSQL = " DELETE FROM ordlist WHERE codditt = " & CStrSQL(strDitta) & _
                         " AND ol_tipork = 'O' AND ol_stato = ' '"
                If nCodStabilimento <> 0 Then strSQL = strSQL & " AND ol_commen = " & nCodStabilimento
                Execute(strSQL)

            End If

            If nckDelPropIT = 1 Then

                If bTcp Then
                    strSQL = " DELETE ordlisttc FROM ordlisttc INNER JOIN ordlist  ON ordlisttc.ol_progr = ordlist.ol_progr AND ordlisttc.codditt = ordlist.codditt " & _
                             " WHERE ordlist.codditt = " & CStrSQL(strDitta) & _
                             " AND ol_tipork = 'X' AND ordlist.ol_stato = ' '"
                    If nCodStabilimento <> 0 Then strSQL = strSQL & " AND ordlist.ol_commen = " & nCodStabilimento
                    Execute(strSQL)
                End If

                strSQL = " DELETE FROM ordlist WHERE codditt = " & CStrSQL(strDitta) & _
                         " AND ol_tipork = 'X' AND ol_stato = ' '"
                If nCodStabilimento <> 0 Then strSQL = strSQL & " AND ol_commen = " & nCodStabilimento
                Execute(strSQL)

            End If

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Loads into dttTmp, which replaces the caller's table, every artmaga row of the company with
    ''' the commessa, phase and cutting fields of its item. The inner join leaves out artmaga rows
    ''' that have no artico item.
    ''' </summary>
    Public Overridable Function Leggi_ARTMAGA_ARTICO(ByVal strDitta As String, ByRef dttTmp As DataTable) As Boolean
        Dim strSQL As String = ""
        Try


            strSQL = " SELECT am_codart, am_fase, am_codmaga, am_perragg, am_ggragg, am_scomin, am_scomax, am_minord, am_polriord, am_sublotto, am_maxlotto, ar_gescomm, ar_gesfasi, ar_ultfase, ar_codtagl " & _
                     " FROM artmaga INNER JOIN artico ON artmaga.codditt = artico.codditt AND artmaga.am_codart = artico.ar_codart " & _
                     " WHERE artmaga.codditt = " & CStrSQL(strDitta)
            dttTmp = OpenRecordset(strSQL)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Like Leggi_ARTMAGA_ARTICO but without am_perragg and am_ggragg. It adds all artmatc columns
    ''' matched on code, phase and warehouse, and because of the left join those columns are null
    ''' where no artmatc row exists.
    ''' </summary>
    Public Overridable Function Leggi_ARTMAGA_ARTICO_ARTMATC(ByVal strDitta As String, ByRef dttTmp As DataTable) As Boolean
        Dim strSQL As String = ""
        Try


            strSQL = " SELECT am_codart, am_fase, am_codmaga, am_scomin, am_scomax, am_minord, am_polriord, am_sublotto, am_maxlotto, ar_gescomm, ar_gesfasi, ar_ultfase, ar_codtagl, artmatc.* " & _
                     " FROM (artmaga INNER JOIN artico ON artmaga.codditt = artico.codditt AND artmaga.am_codart = artico.ar_codart) " & _
                     " LEFT JOIN artmatc " & _
                     " ON artmaga.codditt = artmatc.codditt AND artmaga.am_codart = artmatc.amt_codart AND artmaga.am_fase = artmatc.amt_fase AND artmaga.am_codmaga = artmatc.amt_codmaga " & _
                     " WHERE artmaga.codditt = " & CStrSQL(strDitta)
            dttTmp = OpenRecordset(strSQL)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Reads every artico item of the company with the planning, unit, supplier, variant and
    ''' warehouse fields into dttTmp.
    ''' </summary>
    Public Overridable Function Leggi_ARTICO(ByVal strDitta As String, ByRef dttTmp As DataTable) As Boolean
        Dim strSQL As String = ""
        Try


            strSQL = " SELECT ar_codart, ar_perragg, ar_ggragg, ar_scomin, ar_scomax, ar_minord, ar_polriord, ar_sublotto, ar_maxlotto, ar_gescomm, " & _
                     " ar_gesfasi, ar_ultfase, ar_codtagl, ar_tipoopz, ar_unmis, ar_forn, ar_forn2, ar_gesvar, ar_rrfence, ar_fcorrlt, ar_magprod, " & _
                     " ar_coddb, ar_magstock, ar_umpdapra, ar_confez2, ar_unmis2, ar_stainv, ar_codvar1, ar_consmrp " & _
                     " FROM artico WHERE codditt = " & CStrSQL(strDitta)
            dttTmp = OpenRecordset(strSQL)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Reads every artico item with its articotc columns through a left join; items without an
    ''' articotc row come back with nulls in those columns.
    ''' </summary>
    Public Overridable Function Leggi_ARTICO_ARTICOTC(ByVal strDitta As String, ByRef dttTmp As DataTable) As Boolean
        Dim strSQL As String = ""
        Try


            strSQL = " SELECT ar_codart, ar_scomin, ar_scomax, ar_minord, ar_polriord, ar_sublotto, ar_maxlotto, ar_gescomm, ar_gesfasi, ar_ultfase, ar_codtagl, articotc.* " & _
                     " FROM artico LEFT JOIN articotc " & _
                     " ON artico.codditt = articotc.codditt AND artico.ar_codart = articotc.art_codart  " & _
                     " WHERE artico.codditt = " & CStrSQL(strDitta)
            dttTmp = OpenRecordset(strSQL)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Reads the warehouse table of the company with the flags and the account field for each
    ''' warehouse code.
    ''' </summary>
    Public Overridable Function Leggi_TABMAGA(ByVal strDitta As String, ByRef dttTmp As DataTable) As Boolean
        Dim strSQL As String = ""
        Try


            strSQL = " SELECT tb_codmaga, tb_flclavo, tb_magconto, tb_appscmin, tb_applotti" & _
                     " FROM tabmaga WHERE codditt = " & CStrSQL(strDitta)
            dttTmp = OpenRecordset(strSQL)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Returns the maximum lot. It looks first at the artmaga row for the item, phase and
    ''' warehouse, unless bEscludiArtmaga is True, then at artico.ar_maxlotto, and returns 0 when
    ''' neither row exists. nFase and nCodmaga are concatenated as bare numbers.
    ''' </summary>
    Public Overridable Function LottoMassimo(ByVal bEscludiArtmaga As Boolean, ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer, ByVal nCodmaga As Integer) As Decimal
        Dim dtTmp As New DataTable
        Dim strSQL As String = ""

        Try
            'Prima guardo se sullo stesso codice articolo e fase era già stato specificato un lotto massimo
            If bEscludiArtmaga = False Then
                strSQL = " SELECT am_maxlotto " & _
                         " FROM artmaga " & _
                         " WHERE codditt = " & CStrSQL(strDitta) & _
                         " AND am_codart = " & CStrSQL(strCodart) & _
                         " AND am_fase = " & nFase & _
                         " AND am_codmaga = " & nCodmaga
                dtTmp = OpenRecordset(strSQL)
                ' Any artmaga row that is found decides the result, even when its am_maxlotto is
                ' 0. For example, artmaga 0 with artico 100 returns 0 and never reads artico.
                If dtTmp.Rows.Count > 0 Then
                    Return NTSCDec(dtTmp.Rows(0)("am_maxlotto"))
                End If
            End If


            'Se non avevo trovato niente guardo se era stato specificato un lotto massimo come parametro dell'articolo
            strSQL = " SELECT ar_maxlotto " & _
                     " FROM artico " & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND ar_codart = " & CStrSQL(strCodart)
            dtTmp = OpenRecordset(strSQL)
            If dtTmp.Rows.Count > 0 Then
                Return NTSCDec(dtTmp.Rows(0)("ar_maxlotto"))
            End If

            ' Reached only when the item code has no artico row (or no artmaga row either, when
            ' that lookup ran).
            Return 0

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try
    End Function


    ''' <summary>
    ''' Only empties zzdispsca for the company and inserts nothing.
    ''' </summary>
    Public Overridable Function CreaDispSca8_1(ByVal strDitta As String) As Boolean
        Dim strSQL As String = ""
        Try

            strSQL = " DELETE FROM zzdispsca WHERE codditt = " & CStrSQL(strDitta)
            Execute(strSQL)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try
    End Function

End Class
