' Fills the zzdomind work table with independent demand rows for MRP, one method per source: open
' order lines of type 'V' or '#', production list entries, and estimate tasks with or without a
' deadline. Each method builds one or more INSERT ... SELECT strings filtered by company,
' MRP-enabled articles (ar_consmrp = 'S') and a job range, runs them through Me.Execute and adds
' each result to the caller's ByRef lRow. Articles without a size table (ar_codtagl = 0) get one
' row per source line, while those with one get a row per size slot when bTcp is set.
' CreaDomind8_7 only changes task rows already inserted, so it must run after the task inserts.
' Any failure is rethrown as an NTSException built by GestError with the SQL text being run.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD
Imports SytaVan.CLE__CLN_CONST
Imports System.Data.Common

Partial Public Class CLDDBEMRP
        Inherits CLDDBTRDB

#Region " Metodi per Creazione Domanda Independente "

    ''' <summary>
    ''' Loads open sale order lines (mo_tipork = 'V') that are not fully evaded and have a nonzero
    ''' quantity. Lines of articles without a size table are inserted in one statement. When bTcp is
    ''' set, lines of sized articles are inserted in 24 further statements, one per size slot.
    ''' Optionally, all the company's 'V' rows can then have their order date replaced by the run
    ''' date.
    ''' </summary>
    Public Overridable Function CreaDomind8_3(ByVal strDitta As String, ByVal bTcp As Boolean, ByVal bIncludiArtNoInventario As Boolean, ByVal lCommecain As Integer, ByVal lCommecafi As Integer, ByVal nchkPrenotfabb As Integer, ByVal bICASel As Boolean, ByVal strSQLWHEREICA As String, ByVal nchkPrenotDisp As Integer, ByVal bDatOrdICAElab As Boolean, ByVal strDatelab As String, ByRef lRow As Integer) As Boolean

        Dim sSQL As String = ""
        Dim nCount As Integer

        nCount = 0

        Try

            ' Order rows carry their order key in tti_tipork..tti_riga, and tti_progrlp,
            ' tti_progrpv and tti_lotto are zero. The article code is copied into tti_coddb as
            ' well as tti_codart.
            sSQL = "INSERT INTO zzdomind " _
                    & "(codditt, tti_codart, tti_codmaga, tti_datcons, " _
                    & "tti_tipork, tti_anno, tti_serie, tti_numord, tti_riga, tti_progrlp, tti_progrpv, " _
                    & "tti_coddb, tti_tipoopz, tti_unmis, tti_ump, tti_colli, tti_quant, " _
                    & "tti_commeca, tti_subcommeca, tti_lotto, tti_codclie, tti_datord, tti_descr1, " _
                    & "tti_misura1, tti_misura2, tti_misura3, tti_faseterz) " _
                    & "SELECT " & CStrSQL(strDitta) & ", " _
                    & "mo_codart, mo_magaz, mo_datcons, " _
                    & "movord.mo_tipork, movord.mo_anno, movord.mo_serie, movord.mo_numord, movord.mo_riga, 0, 0, " _
                    & "mo_codart, ar_tipoopz, mo_unmis, mo_ump, "
            ' With nchkPrenotfabb = 1, booked quantity is still counted as demand; otherwise it is
            ' subtracted. Example: mo_quant 100, mo_quaeva 30, mo_quapre 20 gives 70 with the flag
            ' and 50 without, and packs follow the same rule.
            If nchkPrenotfabb = 1 Then
                sSQL = sSQL & "mo_colli - mo_coleva, mo_quant - mo_quaeva, "
            Else
                sSQL = sSQL & "mo_colli - mo_coleva - mo_colpre, mo_quant - mo_quaeva - mo_quapre, "
            End If

            ' Joining anagra through td_conto supplies the customer description. Requiring
            ' mo_magaz2 = 0 excludes lines that have a second warehouse set. The job filter is
            ' inclusive on both ends, so lCommecain = lCommecafi selects a single job.
            sSQL &= "mo_commeca, mo_subcommeca, 0, movord.mo_codclie, td_datord, anagra.an_descr1, mo_misura1, mo_misura2, mo_misura3, mo_fase  " _
                    & "FROM anagra INNER JOIN (artico INNER JOIN (testord INNER JOIN movord ON (testord.codditt = movord.codditt) " _
                    & "AND (testord.td_numord = movord.mo_numord) AND (testord.td_serie = movord.mo_serie) AND (testord.td_anno = movord.mo_anno) " _
                    & "AND (testord.td_tipork = movord.mo_tipork)) ON artico.codditt = movord.codditt AND " _
                    & "artico.ar_codart = movord.mo_codart) ON anagra.codditt = testord.codditt AND anagra.an_conto = testord.td_conto  " _
                    & "WHERE artico.codditt = " & CStrSQL(strDitta) _
                    & " AND ar_consmrp = 'S'" _
                    & " AND mo_tipork = 'V'" _
                    & " AND mo_flevas <> 'S'" _
                    & " AND mo_quant <> 0" _
                    & " AND mo_magaz2 = 0 " _
                    & " AND (mo_commeca BETWEEN " & lCommecain & " AND " & lCommecafi & ") "

            ' The extra predicate is appended verbatim. It must therefore be valid SQL over the
            ' tables and aliases of this query. It is ignored when bICASel is False or the text is
            ' blank.
            If bICASel = True And Trim$(strSQLWHEREICA) <> "" Then sSQL = sSQL & " AND " & strSQLWHEREICA & " "

            ' This limits the plain insert to articles without a size table, so sized articles are
            ' not counted both here and in the per-slot inserts below.
            sSQL &= " and artico.ar_codtagl = 0 "

            sSQL &= "ORDER BY movord.mo_tipork, movord.mo_anno, movord.mo_serie, " _
                    & "movord.mo_numord, movord.mo_riga"

            ' The value returned by Execute is added to the caller's lRow, which is never reset
            ' here, so the count keeps growing across the calls the caller makes.
            lRow += Me.Execute(sSQL)

            'SE LA DITTA GESTISCE LA TAGLIA/COLORE (array del cliente) ESEGUO LA INSERT DEI RELATIVI COMPONENTI:
            If bTcp Then
                ' Format(nCount, "00") builds the two-digit column suffix for each slot. For
                ' example, nCount = 7 reads mo_quant07, mo_quaeva07 and tb_dest07.
                For nCount = 1 To 24  'Ciclo sugli array delle taglie (max 24)

                    sSQL = "INSERT INTO zzdomind " _
                            & "(codditt, tti_codart, tti_codmaga, tti_datcons, " _
                            & "tti_tipork, tti_anno, tti_serie, tti_numord, tti_riga, tti_progrlp, tti_progrpv, " _
                            & "tti_coddb, tti_tipoopz, tti_unmis, tti_ump, tti_colli, tti_quant, " _
                            & "tti_commeca, tti_subcommeca, tti_lotto, tti_codclie, tti_datord, tti_descr1, " _
                            & "tti_misura1, tti_misura2, tti_misura3, tti_faseterz, tti_tctaglia, tti_tcindtagl) " _
                            & "SELECT " & CStrSQL(strDitta) & ", " _
                            & "mo_codart, mo_magaz, mo_datcons, " _
                            & "movord.mo_tipork, movord.mo_anno, movord.mo_serie, movord.mo_numord, movord.mo_riga, 0, 0, " _
                            & "mo_codart, ar_tipoopz, mo_unmis, mo_ump, "
                    If nchkPrenotfabb = 1 Then
                        ' Per-slot rows always get 0 packs, and their quantity comes from the
                        ' slot's columns. The booked-quantity rule is the same as for the plain
                        ' lines.
                        sSQL = sSQL & "0, mo_quant" & Format(nCount, "00") & " - mo_quaeva" & Format(nCount, "00") & ", "
                    Else
                        sSQL = sSQL & "0, mo_quant" & Format(nCount, "00") & " - mo_quaeva" & Format(nCount, "00") & " - mo_quapre" & Format(nCount, "00") & ", "
                    End If

                    ' The slot's tb_dest column from tabtagl goes into tti_tctaglia, and the slot
                    ' number itself goes into tti_tcindtagl, so each row records which size it
                    ' came from. The movordtc join repeats the full six-column order line key.
                    sSQL &= "mo_commeca, mo_subcommeca, 0, movord.mo_codclie, td_datord, anagra.an_descr1, mo_misura1, mo_misura2, mo_misura3, mo_fase,  tb_dest" & Format(nCount, "00") & ", " & nCount & " " _
                            & "FROM ((anagra INNER JOIN (artico INNER JOIN (testord INNER JOIN movord ON (testord.codditt = movord.codditt) " _
                            & "AND (testord.td_numord = movord.mo_numord) AND (testord.td_serie = movord.mo_serie) AND (testord.td_anno = movord.mo_anno) " _
                            & "AND (testord.td_tipork = movord.mo_tipork)) ON artico.codditt = movord.codditt AND " _
                            & "artico.ar_codart = movord.mo_codart) ON anagra.codditt = testord.codditt AND anagra.an_conto = testord.td_conto ) " _
                            & " inner join movordtc ON movord.codditt = movordtc.codditt" _
                            & " AND movord.mo_tipork = movordtc.mo_tipork" _
                            & " AND movord.mo_anno = movordtc.mo_anno" _
                            & " AND movord.mo_serie = movordtc.mo_serie" _
                            & " AND movord.mo_numord = movordtc.mo_numord" _
                            & " AND movord.mo_riga = movordtc.mo_riga )" _
                            & "  inner join tabtagl ON artico.codditt = tabtagl.codditt and artico.ar_codtagl = tabtagl.tb_codtagl " _
                            & " WHERE artico.codditt = " & CStrSQL(strDitta) _
                            & " AND ar_consmrp = 'S'" _
                            & " AND movord.mo_tipork = 'V'" _
                            & " AND mo_flevas <> 'S'" _
                            & " AND mo_quant <> 0" _
                            & " AND mo_magaz2 = 0 " _
                            & " AND (mo_commeca BETWEEN " & lCommecain & " AND " & lCommecafi & ") "

                    If bICASel = True And Trim$(strSQLWHEREICA) <> "" Then sSQL = sSQL & " AND " & strSQLWHEREICA & " "

                    'ho una taglia colore legata
                    sSQL &= " and artico.ar_codtagl <> 0 "

                    ' The zero filter uses nchkPrenotDisp, while the inserted quantity uses
                    ' nchkPrenotfabb. When the two flags differ, a slot can be kept or dropped
                    ' under one formula but valued under the other. Slots whose remaining amount
                    ' is zero under the filter formula produce no row.
                    If nchkPrenotDisp = 1 Then
                        sSQL = sSQL & " and ( movordtc.mo_quant" & Format(nCount, "00") & " - movordtc.mo_quaeva" & Format(nCount, "00") & " ) <> 0 "
                    Else
                        sSQL = sSQL & "and ( movordtc.mo_quant" & Format(nCount, "00") & " - movordtc.mo_quaeva" & Format(nCount, "00") & " - movordtc.mo_quapre" & Format(nCount, "00") & " ) <>  0 "
                    End If

                    sSQL &= "ORDER BY movord.mo_tipork, movord.mo_anno, movord.mo_serie, " _
                            & "movord.mo_numord, movord.mo_riga"

                    lRow += Me.Execute(sSQL)

                Next

            End If

            ' This update is not limited to the rows just inserted. Every 'V' row of the company
            ' already in zzdomind gets tti_datord set to strDatelab.
            If bDatOrdICAElab Then
                sSQL = " UPDATE zzdomind " _
                        & " SET tti_datord = " & CDataSQL(strDatelab) _
                        & " WHERE codditt = " & CStrSQL(strDitta) _
                        & " AND tti_tipork = 'V' "
                Me.Execute(sSQL)
            End If

            Return True

        Catch ex As Exception
            ' The SQL passed on is whichever statement was last built, which in the loop is the
            ' slot statement that failed.
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Loads production list entries whose lp_codlpro lies in the inclusive range
    ''' lDaCodlpro..lACodlpro. The order key fields are blank or zero, and tti_progrlp carries
    ''' lp_progr to identify the source entry. Quantities are taken whole, with no evaded or booked
    ''' part subtracted.
    ''' </summary>
    Public Overridable Function CreaDomind8_4(ByVal strDitta As String, ByVal bTcp As Boolean, ByVal bIncludiArtNoInventario As Boolean, ByVal lCommecain As Integer, ByVal lCommecafi As Integer, ByVal lDaCodlpro As Integer, ByVal lACodlpro As Integer, ByRef lRow As Integer) As Boolean

        Dim sSQL As String = ""
        Dim nCount As Integer

        nCount = 0

        Try

            sSQL = "INSERT INTO zzdomind " _
                    & "(codditt, tti_codart, tti_codmaga, tti_datcons, " _
                    & "tti_tipork, tti_anno, tti_serie, tti_numord, tti_riga, tti_progrlp, tti_progrpv, " _
                    & "tti_coddb, tti_tipoopz, tti_unmis, tti_ump, tti_colli, tti_quant, " _
                    & "tti_commeca, tti_subcommeca, tti_lotto, tti_codclie, tti_datord, tti_faseterz) " _
                    & "SELECT " & CStrSQL(strDitta) & ", " _
                    & "lp_codart, lp_codmaga, lp_datcons, " _
                    & "' ', 0, ' ', 0, 0, lp_progr, 0, " _
                    & "lp_codart, ar_tipoopz, lp_unmis, lp_ump, "

            ' Packs, quantity, job, customer, order date and phase all come straight from
            ' listprod.
            sSQL &= "lp_colli, lp_quant, lp_commeca, lp_subcommeca, 0, lp_codclie, lp_datord, lp_fase  " _
                    & "FROM listprod INNER JOIN artico ON listprod.codditt = artico.codditt AND listprod.lp_codart = artico.ar_codart  " _
                    & "WHERE artico.codditt = " & CStrSQL(strDitta) _
                    & " AND ar_consmrp = 'S' " _
                    & "AND (lp_commeca BETWEEN " & lCommecain & " AND " & lCommecafi & ") " _
                    & " AND (lp_codlpro BETWEEN " & lDaCodlpro & " AND " & lACodlpro & ") "

            sSQL &= " AND ar_codtagl = 0  "

            sSQL &= "ORDER BY lp_progr"

            lRow += Me.Execute(sSQL)

            'SE LA DITTA GESTISCE LA TAGLIA/COLORE (array del cliente) ESEGUO LA INSERT DEI RELATIVI COMPONENTI:
            If bTcp Then
                ' Each slot's quantity comes from listprodtc, matched on company and lpt_progr =
                ' lp_progr. No filter on zero quantity applies here, so every matching listprodtc
                ' row produces one row per slot, 24 in all, even for slots holding 0.
                For nCount = 1 To 24

                    sSQL = "INSERT INTO zzdomind " _
                            & "(codditt, tti_codart, tti_codmaga, tti_datcons, " _
                            & "tti_tipork, tti_anno, tti_serie, tti_numord, tti_riga, tti_progrlp, tti_progrpv, " _
                            & "tti_coddb, tti_tipoopz, tti_unmis, tti_ump, tti_colli, tti_quant, " _
                            & "tti_commeca, tti_subcommeca, tti_lotto, tti_codclie, tti_datord, tti_faseterz, tti_tctaglia, tti_tcindtagl) " _
                            & "SELECT " & CStrSQL(strDitta) & ", " _
                            & "lp_codart, lp_codmaga, lp_datcons, " _
                            & "' ', 0, ' ', 0, 0, lp_progr, 0, " _
                            & "lp_codart, ar_tipoopz, lp_unmis, lp_ump, "

                    ' As with orders, per-slot rows get 0 packs, plus the slot's tb_dest value and
                    ' slot number.
                    sSQL &= "0, lpt_quant" & Format(nCount, "00") & ", lp_commeca, lp_subcommeca, 0, lp_codclie, lp_datord, lp_fase, tb_dest" & Format(nCount, "00") & "," & nCount & "  " _
                            & "FROM ((listprod INNER JOIN artico ON listprod.codditt = artico.codditt AND listprod.lp_codart = artico.ar_codart " _
                            & ") " _
                            & " INNER JOIN listprodtc ON listprod.codditt = listprodtc.codditt" _
                            & " AND listprod.lp_progr = listprodtc.lpt_progr ) " _
                            & " INNER JOIN tabtagl ON artico.codditt = tabtagl.codditt AND artico.ar_codtagl = tabtagl.tb_codtagl " _
                            & " WHERE artico.codditt = " & CStrSQL(strDitta) _
                            & " AND ar_consmrp = 'S' " _
                            & "AND (lp_commeca BETWEEN " & lCommecain & " AND " & lCommecafi & ") " _
                            & " AND (lp_codlpro BETWEEN " & lDaCodlpro & " AND " & lACodlpro & ") "

                    sSQL &= " AND ar_codtagl <> 0  "

                    sSQL &= "ORDER BY lp_progr"

                    lRow += Me.Execute(sSQL)
                Next
            End If

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Loads estimate tasks that have a deadline and match these filters: tsk_flevas 'C',
    ''' tsk_gestcost '3', task type 5, B or C, tsk_darave 'D', and estimate state other than 4 or 5.
    ''' The job number fills both instid and tti_commeca. The warehouse is the article's
    ''' ar_magstock. The deadline serves as both delivery and order date, and the remaining quantity
    ''' fills both packs and quantity.
    ''' </summary>
    Public Overridable Function CreaDomind8_5(ByVal strDitta As String, ByVal bIncludiArtNoInventario As Boolean, ByVal lCommecain As Integer, ByVal lCommecafi As Integer, ByVal nckSoloTaskRilasciati As Integer, ByVal bSoloTaskDiPrevConfermati As Boolean,
                                              ByRef lRow As Integer) As Boolean
        Dim sSQL As String = ""

        Try

            sSQL = "INSERT INTO zzdomind " _
                    & "(codditt, instid, tti_codart, tti_codmaga, tti_datcons, " _
                    & "tti_tipork, tti_anno, tti_serie, tti_numord, tti_riga, tti_progrlp, tti_progrpv, " _
                    & "tti_coddb, tti_tipoopz, tti_unmis, tti_ump, tti_colli, tti_quant, " _
                    & "tti_commeca, tti_subcommeca, tti_lotto, tti_codclie, tti_datord, tti_taskid, tti_faseterz) " _
                    & "SELECT " & CStrSQL(strDitta) & ", " _
                    & "tsk_commeca As Instid, tsk_codart, ar_magstock, tsk_deadline, " _
                    & "' ', 0, ' ', 0, 0, 0, 0, " _
                    & "tsk_codart, ar_tipoopz, ar_unmis, ar_unmis, "

            ' Tasks are tied to their estimate header on company, variant, revision, estimate
            ' number and job, so a task without a matching prevent row is skipped. The phase is
            ' the article's ar_ultfase.
            sSQL &= "tsk_remqta, tsk_remqta, tsk_commeca, ' ', 0, 0, tsk_deadline, tsk_taskid, ar_ultfase  " _
                    & "FROM (prevent INNER JOIN tasks ON (prevent.codditt = tasks.codditt) " _
                    & "AND (prevent.pre_varid = tasks.tsk_varid) " _
                    & "AND (prevent.pre_prevrev = tasks.tsk_prevrev) AND " _
                    & "(prevent.pre_prevnum = tasks.tsk_prevnum) " _
                    & "AND (prevent.pre_commeca = tasks.tsk_commeca)) " _
                    & "INNER JOIN artico ON tasks.codditt = artico.codditt AND tasks.tsk_codart = artico.ar_codart  " _
                    & "WHERE artico.codditt = " & CStrSQL(strDitta) _
                    & " AND ar_consmrp = 'S' AND (tsk_commeca BETWEEN " & lCommecain & " AND " & lCommecafi & ") " _
                    & " AND tsk_flevas = 'C' AND tsk_gestcost = '3' " _
                    & "AND tsk_tipotask IN ('5','B','C') AND tsk_darave = 'D' AND (tsk_deadline IS NOT NULL)  " _
                    & "AND pre_stato <> '4' AND pre_stato <> '5' "

            ' With nckSoloTaskRilasciati = 1, only tasks flagged as released are taken.
            If nckSoloTaskRilasciati = 1 Then
                sSQL &= "AND tsk_rilasciato = 'S' "
            End If

            ' This narrows the allowed states to 3 or 6, on top of the earlier exclusion of 4 and
            ' 5.
            If bSoloTaskDiPrevConfermati Then 'Prevediamo in questo caso la condizione che la previsione sia confermata.
                sSQL &= "AND (pre_stato = '3' OR pre_stato = '6') "
            End If

            ' Only articles without a size table are loaded, and no per-slot rows exist for tasks.
            sSQL &= "AND ar_codtagl = 0 "

            sSQL &= "ORDER BY tsk_commeca, tsk_taskid"

            lRow += Me.Execute(sSQL)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Does the same as the task load above, but only for tasks whose deadline is NULL. The two
    ''' methods split tasks on that test, so calling both does not insert a task twice. Because no
    ''' deadline exists, strDatelab is used for both delivery and order date, and the warehouse is
    ''' fixed to nMagazInternoTransitoSL.
    ''' </summary>
    Public Overridable Function CreaDomind8_6(ByVal strDitta As String, ByVal nMagazInternoTransitoSL As Integer, ByVal bIncludiArtNoInventario As Boolean, ByVal strDatelab As String, ByVal lCommecain As Integer, ByVal lCommecafi As Integer, ByVal nckSoloTaskRilasciati As Integer, ByVal bSoloTaskDiPrevConfermati As Boolean,
                                              ByRef lRow As Integer) As Boolean
        Dim sSQL As String = ""

        Try

            '### GESTIONI TASK SENZA DEADLINE ###
            sSQL = "INSERT INTO zzdomind " _
                    & "(codditt, instid, tti_codart, tti_codmaga, tti_datcons, " _
                    & "tti_tipork, tti_anno, tti_serie, tti_numord, tti_riga, tti_progrlp, tti_progrpv, " _
                    & "tti_coddb, tti_tipoopz, tti_unmis, tti_ump, tti_colli, tti_quant, " _
                    & "tti_commeca, tti_subcommeca, tti_lotto, tti_codclie, tti_datord, tti_taskid, tti_faseterz) " _
                    & "SELECT " & CStrSQL(strDitta) & ", " _
                    & "tsk_commeca As Instid, tsk_codart, " & nMagazInternoTransitoSL & ", " & CDataSQL(strDatelab) & ", " _
                    & "' ', 0, ' ', 0, 0, 0, 0, " _
                    & "tsk_codart, ar_tipoopz, ar_unmis, ar_unmis, "
            'tsk_deadline è = CDataSQL(strDatElab) dove elab è il lancio MRP

            sSQL &= "tsk_remqta, tsk_remqta, tsk_commeca, ' ', 0, 0, " & CDataSQL(strDatelab) & ", tsk_taskid, ar_ultfase  " _
                    & "FROM (prevent INNER JOIN tasks ON (prevent.codditt = tasks.codditt) " _
                    & "AND (prevent.pre_varid = tasks.tsk_varid) " _
                    & "AND (prevent.pre_prevrev = tasks.tsk_prevrev) AND " _
                    & "(prevent.pre_prevnum = tasks.tsk_prevnum) " _
                    & "AND (prevent.pre_commeca = tasks.tsk_commeca)) " _
                    & "INNER JOIN artico ON tasks.codditt = artico.codditt AND tasks.tsk_codart = artico.ar_codart  " _
                    & "WHERE artico.codditt = " & CStrSQL(strDitta) _
                    & " AND ar_consmrp = 'S' AND (tsk_commeca BETWEEN " & lCommecain & " AND " & lCommecafi & ") " _
                    & " AND tsk_flevas = 'C' AND tsk_gestcost = '3' " _
                    & "AND tsk_tipotask IN ('5','B','C') AND tsk_darave = 'D' AND (tsk_deadline IS NULL)  " _
                    & "AND pre_stato <> '4' AND pre_stato <> '5' "

            ' The released-task and confirmed-estimate options behave exactly as in the deadline
            ' variant.
            If nckSoloTaskRilasciati = 1 Then
                sSQL &= "AND tsk_rilasciato = 'S' "
            End If

            If bSoloTaskDiPrevConfermati Then 'Prevediamo in questo caso la condizione che la previsione sia confermata.
                sSQL &= "AND (pre_stato = '3' OR pre_stato = '6') "
            End If

            sSQL &= "AND ar_codtagl = 0 "

            sSQL &= "ORDER BY tsk_commeca, tsk_taskid"

            lRow += Me.Execute(sSQL)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Sets the warehouse to nMagazInternoTransitoSL on task rows (tti_taskid &lt;&gt; 0) that
    ''' still have warehouse 0. Such rows can come from the deadline load when the article's
    ''' ar_magstock is 0. Order and production list rows have tti_taskid 0 and are left unchanged.
    ''' The affected row count is not reported.
    ''' </summary>
    Public Overridable Function CreaDomind8_7(ByVal strDitta As String, ByVal nMagazInternoTransitoSL As Integer) As Boolean
        Dim sSQL As String = ""

        Try

            'La creo solo se ho domande indipendenti per task senza deadline, che lo imposto a nMagazInternoTransitoSL
            sSQL = " UPDATE zzdomind" _
                    & " SET tti_codmaga = " & nMagazInternoTransitoSL _
                    & " WHERE codditt = " & CStrSQL(strDitta) _
                    & " AND tti_codmaga = 0" _
                    & " AND tti_taskid <> 0"

            Me.Execute(sSQL)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Does the same as the plain insert of order lines in CreaDomind8_3, but for lines of type
    ''' '#'. It has no custom predicate, no size-slot rows and no order-date override. The
    ''' booked-quantity rule on nchkPrenotfabb is the same: with the flag, quantity minus evaded;
    ''' without it, booked is subtracted too.
    ''' </summary>
    Public Overridable Function CreaDomind8_8(ByVal strDitta As String, ByVal nchkPrenotfabb As Integer, ByVal bIncludiArtNoInventario As Boolean, ByVal lCommecain As Integer, ByVal lCommecafi As Integer, ByRef lRow As Integer) As Boolean

        Dim sSQL As String = ""

        Try

            sSQL = "INSERT INTO zzdomind " _
                    & "(codditt, tti_codart, tti_codmaga, tti_datcons, " _
                    & "tti_tipork, tti_anno, tti_serie, tti_numord, tti_riga, tti_progrlp, tti_progrpv, " _
                    & "tti_coddb, tti_tipoopz, tti_unmis, tti_ump, tti_colli, tti_quant, " _
                    & "tti_commeca, tti_subcommeca, tti_lotto, tti_codclie, tti_datord, tti_descr1, " _
                    & "tti_misura1, tti_misura2, tti_misura3, tti_faseterz) " _
                    & "SELECT " & CStrSQL(strDitta) & ", " _
                    & "mo_codart, mo_magaz, mo_datcons, " _
                    & "mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga, 0, 0, " _
                    & "mo_codart, ar_tipoopz, mo_unmis, mo_ump, "

            If nchkPrenotfabb = 1 Then
                sSQL &= "mo_colli - mo_coleva, mo_quant - mo_quaeva, "
            Else
                sSQL &= "mo_colli - mo_coleva - mo_colpre, mo_quant - mo_quaeva - mo_quapre, "
            End If

            ' The filters match those used for 'V' lines apart from the line type. This includes
            ' excluding lines that have a second warehouse and requiring a nonzero quantity.
            sSQL &= "mo_commeca, mo_subcommeca, 0, movord.mo_codclie, td_datord, anagra.an_descr1, mo_misura1, mo_misura2, mo_misura3, mo_fase  " _
                    & "FROM anagra INNER JOIN (artico INNER JOIN (testord INNER JOIN movord ON (testord.codditt = movord.codditt) " _
                    & "AND (testord.td_numord = movord.mo_numord) AND (testord.td_serie = movord.mo_serie) AND (testord.td_anno = movord.mo_anno) " _
                    & "AND (testord.td_tipork = movord.mo_tipork)) ON artico.codditt = movord.codditt AND " _
                    & "artico.ar_codart = movord.mo_codart) ON anagra.codditt = testord.codditt AND anagra.an_conto = testord.td_conto  " _
                    & "WHERE artico.codditt = " & CStrSQL(strDitta) _
                    & " AND ar_consmrp = 'S'" _
                    & " AND mo_tipork = '#'" _
                    & " AND mo_flevas <> 'S'" _
                    & " AND mo_quant <> 0" _
                    & " AND mo_magaz2 = 0 " _
                    & " AND (mo_commeca BETWEEN " & lCommecain & " AND " & lCommecafi & ") "

            sSQL &= "AND ar_codtagl = 0 "

            sSQL &= "ORDER BY mo_tipork, mo_anno, mo_serie, " _
                    & "mo_numord, mo_riga"

            ' The affected row count is added to the caller's running lRow total.
            lRow += Me.Execute(sSQL)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError))
        End Try

    End Function

#End Region

End Class
