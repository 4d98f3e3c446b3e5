Option Strict Off
Option Explicit On

Imports System.Data.Common
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__CLI
Imports SytaVan.CLE__APP

Partial Public Class CLDDBEMRP
	Inherits CLDDBTRDB
	
	''' <summary>
	''' Inserts type 'Y' order lines that still have a remaining quantity. nchkPrenotDisp = 1 keeps
	''' reserved quantities in the remainder and drops the mo_flevapre filter. nchkOrdslpf(0)/(1)
	''' select confirmed only (1,0) or unconfirmed only (0,1), and any other pair leaves
	''' confirmation unfiltered. bFiltroCommessaSuFabSec limits lines to the inclusive range
	''' lCommecain..lCommecafi. strSQLWHEREIP is added only when bOPSel is True. Both array elements
	''' are read, so nchkOrdslpf needs at least two items, or the exception is rethrown as
	''' NTSException.
	''' </summary>
	Public Overridable Function CreaDomind8_9(ByVal strDitta As String, ByVal bTcp As Boolean, ByVal lCommecain As Integer, ByVal lCommecafi As Integer, ByVal nchkPrenotDisp As Integer, ByVal bOPSel As Boolean, ByVal strSQLWHEREIP As String, ByVal nchkOrdslpf() As Integer, ByVal bFiltroCommessaSuFabSec As Boolean, ByRef lRow As Integer) As Boolean

        'ATTENZIONE Questa funzione viene utilizzata anche nell'RMRPMRP0
        'Se si modifica il risultato di tale funzione deve andare bene anche per l'RMRPMRP0 
        'In quale caso la creazione è spostata in ut_mrp_create

        Dim strSQL As String = ""
        ' Loop index 1..24. Format(lCont, "00") turns it into the two-digit suffix of the per-size
        ' column names, e.g. 7 gives mo_quant07 and tb_dest07.
        Dim lCont As Integer = 0

        ' Values are matched to the column list by position: tti_progrlp, tti_progrpv, tti_lotto,
        ' tti_progrol and tti_fase1 get 0, tti_coddb repeats the article code, tti_datord takes
        ' the delivery date ko_datcons, tti_fase2 takes the source line number mo_rigaor and
        ' tti_faseterz takes mo_fase. Adding a column means adding its value at the same position.
        Try
            'OPO quelli di reso
            'SEMILAVORATI
            strSQL = "INSERT INTO zzdomind " _
                        & "(codditt, tti_codart, tti_codmaga, tti_datcons, tti_tipork, tti_anno, tti_serie, tti_numord, " _
                        & "tti_riga, tti_progrlp, tti_progrpv, tti_coddb, tti_tipoopz, tti_unmis, tti_ump, tti_colli, " _
                        & "tti_quant, tti_commeca, tti_subcommeca, tti_lotto, tti_codclie, tti_datord, tti_descr1, " _
                        & "tti_misura1, tti_misura2, tti_misura3, tti_progrol, tti_fase1, tti_fase2, tti_faseterz) " _
                        & "SELECT " _
                        & CStrSQL(strDitta) & ", " _
                        & "ko_codart, " _
                        & "ko_magaz, " _
                        & "ko_datcons, " _
                        & "ko_tipork, " _
                        & "ko_anno, " _
                        & "ko_serie, " _
                        & "ko_numord, " _
                        & "ko_riga, " _
                        & "0, " _
                        & "0, " _
                        & "ko_codart, " _
                        & "ar_tipoopz, " _
                        & "movord.mo_unmis, " _
                        & "movord.mo_ump, "

            ' The remainder is ordered minus delivered, and reserved is also subtracted when
            ' nchkPrenotDisp is not 1. Example: mo_quant 100, mo_quaeva 30, mo_quapre 20 gives 70
            ' with nchkPrenotDisp = 1 and 50 otherwise. Any value other than 1 takes the
            ' subtracting branch.
            If nchkPrenotDisp = 1 Then
                strSQL = strSQL + "movord.mo_colli - movord.mo_coleva, " _
                                + "movord.mo_quant - movord.mo_quaeva, "
            Else
                strSQL = strSQL + "movord.mo_colli - movord.mo_coleva - movord.mo_colpre, " _
                                + "movord.mo_quant - movord.mo_quaeva - movord.mo_quapre, "
            End If
            strSQL = strSQL + " movord.mo_commeca, " _
                            & "movord.mo_subcommeca, " _
                            & "0, " _
                            & "movord.mo_codclie, " _
                            & "ko_datcons, " _
                            & "anagra.an_descr1, " _
                            & "movord.mo_misura1, " _
                            & "movord.mo_misura2, " _
                            & "movord.mo_misura3, " _
                            & "0, " _
                            & "0, " _
                            & "movord.mo_rigaor, " _
                            & "movord.mo_fase "

            ' movord is inner-joined to its alias T1 through the mo_*or fields, so only lines
            ' whose source line exists are taken. T1 adds no columns. keyord supplies the ko_*
            ' values, and testord is needed only to reach anagra through td_conto for the
            ' description.
            strSQL = strSQL + " FROM (" & _
                "anagra INNER JOIN testord" & _
                " ON anagra.codditt = testord.codditt" & _
                " AND anagra.an_conto = testord.td_conto) INNER JOIN (artico INNER JOIN " & _
                "((movord AS T1 INNER JOIN movord" & _
                " ON (T1.codditt = movord.codditt)" & _
                " AND (T1.mo_tipork = movord.mo_tiporkor) AND (T1.mo_anno = movord.mo_annoor) AND (T1.mo_serie = movord.mo_serieor) AND (T1.mo_numord = movord.mo_numordor) AND (T1.mo_riga = movord.mo_rigaor))  INNER JOIN keyord ON (movord.codditt = keyord.codditt) AND (movord.mo_riga = keyord.ko_riga) AND (movord.mo_tipork = keyord.ko_tipork) AND (movord.mo_serie = keyord.ko_serie) AND (movord.mo_anno = keyord.ko_anno) AND (movord.mo_numord = keyord.ko_numord)) ON artico.codditt = movord.codditt AND artico.ar_codart = movord.mo_codart) ON (testord.codditt = movord.codditt) AND (testord.td_tipork = movord.mo_tipork) AND (testord.td_serie = movord.mo_serie) AND (testord.td_anno = movord.mo_anno) AND (testord.td_numord = movord.mo_numord) " & _
                " WHERE movord.codditt = " & CStrSQL(strDitta) _
                            & " AND ar_consmrp = 'S' " _
                            & "AND movord.mo_tipork = 'Y' " _
                            & "AND movord.mo_flevas <> 'S' " _
                            & "AND movord.mo_quant <> 0 "


            ' Lines flagged mo_flevapre are dropped only when reserved quantities are subtracted.
            ' This matches the else branch above, and the two must be changed together.
            If nchkPrenotDisp = 0 Then
                strSQL = strSQL & "AND movord.mo_flevapre <> 'S' "
            End If
            ' With both flags equal, neither filter applies, so (1,1) and (0,0) both take
            ' confirmed and unconfirmed lines.
            If nchkOrdslpf(0) = 1 And nchkOrdslpf(1) = 0 Then
                strSQL = strSQL & "AND movord.mo_confermato = 'S' "
            End If
            If nchkOrdslpf(0) = 0 And nchkOrdslpf(1) = 1 Then
                strSQL = strSQL & "AND movord.mo_confermato <> 'S' "
            End If
            ' lCommecain and lCommecafi are Integers written straight into the text, and BETWEEN
            ' includes both ends. Example: 100 and 200 take commesse 100 through 200.
            If bFiltroCommessaSuFabSec Then
                strSQL = strSQL & " AND (movord.mo_commeca BETWEEN " & lCommecain & " AND " & lCommecafi & ") "
            End If
            ' The fragment is added as it is after "AND ", so it must be a complete predicate over
            ' the tables in this join.
            If bOPSel = True And strSQLWHEREIP <> "" Then
                strSQL = strSQL & "AND " & strSQLWHEREIP & " "
            End If
            ' Limits this statement to articles without a size table. Sized articles are inserted
            ' only by the per-size loop, so none is counted twice.
            strSQL = strSQL & "AND ar_codtagl = 0 "

            ' lRow is not reset here. The value Execute returns is added to whatever the caller
            ' passed in.
            lRow = lRow + Execute(strSQL)

            ' Same selection repeated for each of the 24 size slots. Each pass runs its own
            ' INSERT, so up to 24 rows can come from one order line.
            If bTcp Then
                For lCont = 1 To 24
                    strSQL = "INSERT INTO zzdomind " _
                      & "(codditt, tti_codart, tti_codmaga, tti_datcons, tti_tipork, tti_anno, tti_serie, tti_numord, " _
                      & "tti_riga, tti_progrlp, tti_progrpv, tti_coddb, tti_tipoopz, tti_unmis, tti_ump, tti_colli, " _
                      & "tti_quant, tti_commeca, tti_subcommeca, tti_lotto, tti_codclie, tti_datord, tti_descr1, " _
                      & "tti_misura1, tti_misura2, tti_misura3, tti_progrol, tti_fase1, tti_fase2, tti_faseterz, " _
                      & "tti_tctaglia, tti_tcindtagl)" _
                      & " SELECT " _
                      & CStrSQL(strDitta) & ", " _
                      & "ko_codart, " _
                      & "ko_magaz, " _
                      & "ko_datcons, " _
                      & "ko_tipork, " _
                      & "ko_anno, " _
                      & "ko_serie, " _
                      & "ko_numord, " _
                      & "ko_riga, " _
                      & "0, " _
                      & "0, " _
                      & "ko_codart, " _
                      & "ar_tipoopz, " _
                      & "movord.mo_unmis, " _
                      & "movord.mo_ump, "

                    ' tti_colli is 0 for per-size rows, because only per-size quantities are read
                    ' from movordtc. The reserved quantity mo_quapreNN is subtracted under the
                    ' same rule as the plain statement.
                    If nchkPrenotDisp = 1 Then
                        strSQL = strSQL & "0, "
                        strSQL = strSQL & "movordtc.mo_quant" & Format(lCont, "00") & "  - movordtc.mo_quaeva" & Format(lCont, "00") & ", "
                    Else
                        strSQL = strSQL & "0, "
                        strSQL = strSQL & "movordtc.mo_quant" & Format(lCont, "00") & _
                                                " - movordtc.mo_quaeva" & Format(lCont, "00") & _
                                                " - movordtc.mo_quapre" & Format(lCont, "00") & ", "
                    End If

                    ' Two extra values feed tti_tctaglia and tti_tcindtagl: the tabtagl
                    ' destination column for this slot and the slot number itself. Example: lCont
                    ' = 3 writes tb_dest03 and 3.
                    strSQL = strSQL & " movord.mo_commeca, " _
                                    & "movord.mo_subcommeca, " _
                                    & "0, " _
                                    & "movord.mo_codclie, " _
                                    & "ko_datcons, " _
                                    & "anagra.an_descr1, " _
                                    & "movord.mo_misura1, " _
                                    & "movord.mo_misura2, " _
                                    & "movord.mo_misura3, " _
                                    & "0, " _
                                    & "0, " _
                                    & "movord.mo_rigaor, " _
                                    & "movord.mo_fase" & _
                                    ", tb_dest" & Format(lCont, "00") & " ," & lCont & " "

                    ' This join is the one above plus movordtc on the full line key and tabtagl on
                    ' the article's size code. Lines with no movordtc row or no matching tabtagl
                    ' row are therefore skipped.
                    strSQL = strSQL & "FROM (((anagra INNER JOIN testord" & _
                                            " ON anagra.codditt = testord.codditt" & _
                                            " AND anagra.an_conto = testord.td_conto) INNER JOIN (artico INNER JOIN " & _
                                            "((movord AS T1 INNER JOIN movord " & _
                                            "ON (T1.codditt = movord.codditt) AND (T1.mo_tipork = movord.mo_tiporkor) AND (T1.mo_anno = movord.mo_annoor) AND (T1.mo_serie = movord.mo_serieor) AND (T1.mo_numord = movord.mo_numordor) AND (T1.mo_riga = movord.mo_rigaor)) INNER JOIN keyord ON (movord.codditt = keyord.codditt) AND (movord.mo_riga = keyord.ko_riga) AND (movord.mo_tipork = keyord.ko_tipork) AND (movord.mo_serie = keyord.ko_serie) AND (movord.mo_anno = keyord.ko_anno) AND (movord.mo_numord = keyord.ko_numord)) ON artico.codditt = movord.codditt AND artico.ar_codart = movord.mo_codart) ON (testord.codditt = movord.codditt) AND (testord.td_tipork = movord.mo_tipork) AND (testord.td_serie = movord.mo_serie) AND (testord.td_anno = movord.mo_anno) AND (testord.td_numord = movord.mo_numord)) " _
                                            & " inner join movordtc " _
                                            & "ON movord.codditt = movordtc.codditt " _
                                            & "AND movord.mo_tipork = movordtc.mo_tipork " _
                                            & "AND movord.mo_anno = movordtc.mo_anno " _
                                            & "AND movord.mo_serie = movordtc.mo_serie " _
                                            & "AND movord.mo_numord = movordtc.mo_numord " _
                                            & "AND movord.mo_riga = movordtc.mo_riga ) " _
                                            & " inner join tabtagl ON artico.codditt = tabtagl.codditt and artico.ar_codtagl = tabtagl.tb_codtagl " _
                                            & " WHERE movord.codditt = " & CStrSQL(strDitta) _
                                            & " AND ar_consmrp = 'S' " _
                                            & "AND movord.mo_tipork = 'Y' " _
                                            & "AND movord.mo_flevas <> 'S' " _
                                            & "AND movord.mo_quant <> 0 "

                    If nchkPrenotDisp = 0 Then
                        strSQL = strSQL & "AND movord.mo_flevapre <> 'S' "
                    End If
                    If nchkOrdslpf(0) = 1 And nchkOrdslpf(1) = 0 Then
                        strSQL = strSQL & "AND movord.mo_confermato = 'S' "
                    End If
                    If nchkOrdslpf(0) = 0 And nchkOrdslpf(1) = 1 Then
                        strSQL = strSQL & "AND movord.mo_confermato <> 'S' "
                    End If
                    If bFiltroCommessaSuFabSec Then
                        strSQL = strSQL & " AND (movord.mo_commeca BETWEEN " & lCommecain & " AND " & lCommecafi & ") "
                    End If
                    If bOPSel = True And strSQLWHEREIP <> "" Then
                        strSQL = strSQL & "AND " & strSQLWHEREIP & " "
                    End If
                    ' The complement of the plain statement's ar_codtagl = 0 filter.
                    strSQL = strSQL & "AND ar_codtagl <> 0 "
                    ' Slots with nothing left are not inserted, and the formula must match the
                    ' selected quantity. Example: mo_quant05 10, mo_quaeva05 10 gives 0, so slot 5
                    ' adds no row for that line.
                    If nchkPrenotDisp = 1 Then
                        strSQL = strSQL & " and ( movordtc.mo_quant" & Format(lCont, "00") & _
                                                " - movordtc.mo_quaeva" & Format(lCont, "00") & " ) <> 0 "
                    Else
                        strSQL = strSQL & "and ( movordtc.mo_quant" & Format(lCont, "00") & _
                                                " - movordtc.mo_quaeva" & Format(lCont, "00") & _
                                                " - movordtc.mo_quapre" & Format(lCont, "00") & " ) <>  0 "
                    End If
                    ' Each of the 24 passes adds its own result to lRow.
                    lRow = lRow + Execute(strSQL)
                Next
            End If
            ' Success is reported only after every statement has run. Errors do not return False;
            ' they are thrown as NTSException.
            CreaDomind8_9 = True

        Catch ex As Exception
            ' strSQL holds the statement being built or run when the error happened, so GestError
            ' receives the failing text.
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, , False))

        End Try

    End Function
	
	''' <summary>
	''' Sets tti_fase1 on each type 'Y' row of the company to the lowest at_fase among attivit rows
	''' of type 'H' with the same year, series and number and with at_riga equal to tti_fase2. If
	''' there is no such row, ISNULL writes 0. Rows from CreaDomind8_9 carry mo_rigaor in tti_fase2,
	''' which is what the match relies on.
	''' </summary>
	Public Overridable Function CreaDomind8_10(ByVal strDitta As String) As Boolean
        'ATTENZIONE Questa funzione viene utilizzata anche nell'RMRPMRP0
        'Se si modifica il risultato di tale funzione deve andare bene anche per l'RMRPMRP0 
        'In quale caso la creazione è spostata in ut_mrp_create
        Dim strSQL As String = ""

        ' The subquery is correlated per row. Example: attivit rows with at_fase 30 and 10 for the
        ' matching key set tti_fase1 to 10.
        Try

            'OPO quelli di reso
            'SEMILAVORATI riprendo le fasi dagli pendenti
            strSQL = " UPDATE zzdomind" _
              & " SET zzdomind.tti_fase1 = ISNULL((SELECT Min(attivit.at_fase)" _
              & " FROM attivit" _
              & " WHERE codditt = " & CStrSQL(strDitta) _
              & " AND attivit.at_tipork = 'H'" _
              & " AND attivit.at_anno = zzdomind.tti_anno" _
              & " AND attivit.at_serie = zzdomind.tti_serie" _
              & " AND attivit.at_numord = zzdomind.tti_numord" _
              & " AND attivit.at_riga = zzdomind.tti_fase2), 0) " _
              & " WHERE codditt = " & CStrSQL(strDitta) _
              & " AND zzdomind.tti_tipork = 'Y' "

            ' The value Execute returns is discarded, so updated rows are not added to any counter
            ' and there is no lRow parameter.
            Execute(strSQL)

            CreaDomind8_10 = True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, , False))
        End Try
    End Function
	
	''' <summary>
	''' Inserts type 'X' lines that have a second warehouse (mo_magaz2 &lt;&gt; 0) and keyord rows
	''' marked ko_impeg = 1. The remainder and reservation rules are the same as CreaDomind8_9, with
	''' nchkImptra in place of nchkOrdslpf. There is no bOPSel/strSQLWHEREIP filter, and anagra is
	''' reached through keyord.ko_conto instead of testord.
	''' </summary>
	Public Overridable Function CreaDomind8_11(ByVal strDitta As String, ByVal bTcp As Boolean, ByVal lCommecain As Integer, ByVal lCommecafi As Integer, ByVal nchkPrenotDisp As Integer, ByVal bFiltroCommessaSuFabSec As Boolean, ByVal nchkImptra() As Integer, ByRef lRow As Integer) As Boolean
        'OPO kardex IMPegnato di Trasferimento
        'ATTENZIONE Questa funzione viene utilizzata anche nell'RMRPMRP0
        'Se si modifica il risultato di tale funzione deve andare bene anche per l'RMRPMRP0 
        'In quale caso la creazione è spostata in ut_mrp_create

        Dim strSQL As String = ""
        ' Same 1..24 slot index as in CreaDomind8_9, used for the two-digit column suffixes.
        Dim lCont As Integer = 0
        Try


            ' tti_fase1 and tti_fase2 are not in the column list, so they take whatever default
            ' zzdomind defines. The values end with tti_progrol = 0 and tti_faseterz = mo_fase.
            strSQL = " INSERT INTO zzdomind (codditt, tti_codart, tti_codmaga, tti_datcons, tti_tipork, " _
                        & "tti_anno, tti_serie, tti_numord, tti_riga, tti_progrlp, tti_progrpv, tti_coddb, " _
                        & "tti_tipoopz, tti_unmis, tti_ump, tti_colli, tti_quant, tti_commeca, tti_subcommeca, " _
                        & "tti_lotto, tti_codclie, tti_datord, tti_descr1, tti_misura1, tti_misura2, " _
                        & "tti_misura3, tti_progrol, tti_faseterz) " _
                        & "SELECT " & CStrSQL(strDitta) & ", ko_codart, ko_magaz, ko_datcons, ko_tipork , " _
                        & "ko_anno, ko_serie, ko_numord, ko_riga, 0, 0, ko_codart, ar_tipoopz, movord.mo_unmis, movord.mo_ump,"
            ' Example: mo_colli 12, mo_coleva 2, mo_colpre 4 gives 10 packages with nchkPrenotDisp
            ' = 1 and 6 otherwise.
            If nchkPrenotDisp = 1 Then
                strSQL = strSQL & " (movord.mo_colli - movord.mo_coleva), " _
                                & " (movord.mo_quant - movord.mo_quaeva),"
            Else
                strSQL = strSQL & " (movord.mo_colli - movord.mo_coleva - movord.mo_colpre)," _
                                & " (movord.mo_quant - movord.mo_quaeva - movord.mo_quapre),"
            End If

            ' The join has no T1 self-join, so transfer lines are taken whether or not they point
            ' to a source line. The ar_codtagl = 0 filter is already part of the base text here.
            strSQL = strSQL & " movord.mo_commeca, movord.mo_subcommeca, 0, movord.mo_codclie, " _
                            & "ko_datcons, anagra.an_descr1, movord.mo_misura1, movord.mo_misura2, " _
                            & "movord.mo_misura3, 0, movord.mo_fase FROM anagra " _
                            & "INNER JOIN (artico INNER JOIN (movord INNER JOIN keyord ON " _
                            & "(movord.codditt = keyord.codditt) AND (movord.mo_riga = keyord.ko_riga)" _
                            & " AND (movord.mo_numord = keyord.ko_numord) AND (movord.mo_serie = keyord.ko_serie)" _
                            & " AND (movord.mo_anno = keyord.ko_anno) AND (movord.mo_tipork = keyord.ko_tipork)) " _
                            & "ON artico.codditt = movord.codditt AND artico.ar_codart = movord.mo_codart) " _
                            & "ON anagra.codditt = keyord.codditt AND anagra.an_conto = keyord.ko_conto " _
                            & "WHERE movord.codditt = " & CStrSQL(strDitta) _
                            & " AND ar_consmrp = 'S'" _
                            & " AND mo_tipork = 'X' AND mo_flevas <> 'S' AND mo_quant <> 0" _
                            & " AND mo_magaz2 <> 0 AND ko_impeg = 1" _
                            & " AND ar_codtagl = 0"

            ' Applied only when reservations are subtracted, as in CreaDomind8_9.
            If nchkPrenotDisp = 0 Then
                strSQL = strSQL + " AND mo_flevapre <> 'S'"
            End If

            ' nchkImptra must have at least two elements. A (1,0) pair keeps confirmed lines only.
            If nchkImptra(0) = 1 And nchkImptra(1) = 0 Then
                strSQL = strSQL + " AND mo_confermato = 'S'"
            End If

            ' A (0,1) pair keeps unconfirmed lines only. Equal flags add no filter.
            If nchkImptra(0) = 0 And nchkImptra(1) = 1 Then
                strSQL = strSQL + " AND mo_confermato <> 'S'"
            End If

            ' Inclusive commessa range, applied only when the flag is set.
            If bFiltroCommessaSuFabSec Then
                strSQL = strSQL & " AND (movord.mo_commeca BETWEEN " & lCommecain & " AND " & lCommecafi & ") "
            End If

            ' Adds to the running total received from the caller.
            lRow = lRow + Execute(strSQL)

            ' Per-size pass for sized articles, one INSERT per slot.
            If bTcp Then
                For lCont = 1 To 24
                    ' Adds tti_tctaglia and tti_tcindtagl to the plain statement's column list.
                    strSQL = " INSERT INTO zzdomind (codditt, tti_codart, tti_codmaga, tti_datcons, tti_tipork, " _
                            & "tti_anno, tti_serie, tti_numord, tti_riga, tti_progrlp, tti_progrpv, tti_coddb, " _
                            & "tti_tipoopz, tti_unmis, tti_ump, tti_colli, tti_quant, tti_commeca, tti_subcommeca, " _
                            & "tti_lotto, tti_codclie, tti_datord, tti_descr1, tti_misura1, tti_misura2, " _
                            & "tti_misura3, tti_progrol, tti_faseterz, tti_tctaglia, tti_tcindtagl)" _
                            & " SELECT " & CStrSQL(strDitta) & ", ko_codart, ko_magaz, ko_datcons, ko_tipork , " _
                            & "ko_anno, ko_serie, ko_numord, ko_riga, 0, 0, ko_codart, ar_tipoopz, movord.mo_unmis, movord.mo_ump,"
                    ' Colli is forced to 0, and the slot's remainder follows the same reservation
                    ' rule as the plain statement.
                    If nchkPrenotDisp = 1 Then
                        strSQL = strSQL & " 0, " _
                                        & " (movordtc.mo_quant" & Format(lCont, "00") _
                                        & " - movordtc.mo_quaeva" & Format(lCont, "00") & "),"
                    Else
                        strSQL = strSQL & " 0," _
                                        & " (movordtc.mo_quant" & Format(lCont, "00") _
                                        & " - movordtc.mo_quaeva" & Format(lCont, "00") & " - movordtc.mo_quapre" & Format(lCont, "00") & "),"

                    End If

                    ' The joins are written as a flat chain but take the same tables plus movordtc
                    ' and tabtagl. Inner joins drop lines with no per-size row or no size table
                    ' entry.
                    strSQL = strSQL & " movord.mo_commeca, movord.mo_subcommeca, 0, movord.mo_codclie, " _
                                    & "ko_datcons, anagra.an_descr1, movord.mo_misura1, movord.mo_misura2, " _
                                    & "movord.mo_misura3, 0, movord.mo_fase, tb_dest" & Format(lCont, "00") & ", " & lCont & " FROM ((((anagra INNER JOIN keyord " _
                                    & "ON anagra.codditt = keyord.codditt AND anagra.an_conto = keyord.ko_conto) " _
                                    & "INNER JOIN movord ON movord.codditt = keyord.codditt AND movord.mo_tipork = keyord.ko_tipork " _
                                    & "AND movord.mo_anno = keyord.ko_anno AND movord.mo_serie = keyord.ko_serie " _
                                    & "AND movord.mo_numord = keyord.ko_numord AND movord.mo_riga = keyord.ko_riga) " _
                                    & "INNER JOIN movordtc ON movord.codditt = movordtc.codditt " _
                                    & "AND movord.mo_tipork = movordtc.mo_tipork " _
                                    & "AND movord.mo_anno = movordtc.mo_anno " _
                                    & "AND movord.mo_serie = movordtc.mo_serie " _
                                    & "AND movord.mo_numord = movordtc.mo_numord " _
                                    & "AND movord.mo_riga = movordtc.mo_riga) " _
                                    & "INNER JOIN artico ON artico.codditt = movord.codditt AND artico.ar_codart = movord.mo_codart) " _
                                    & "INNER JOIN tabtagl ON artico.codditt = tabtagl.codditt AND artico.ar_codtagl = tabtagl.tb_codtagl " _
                                    & "WHERE movord.codditt = " & CStrSQL(strDitta) _
                                    & " AND ar_consmrp = 'S' AND movord.mo_tipork = 'X' AND movord.mo_flevas <> 'S' AND movord.mo_quant <> 0" _
                                    & " AND movord.mo_magaz2 <> 0 AND ko_impeg = 1" _
                                    & " AND ar_codtagl <> 0"

                    ' Repeats the plain statement's filters so both statements select the same
                    ' lines.
                    If nchkPrenotDisp = 0 Then
                        strSQL = strSQL + " AND mo_flevapre <> 'S'"
                    End If

                    ' Keep these two confirmation checks in step with the plain statement above.
                    If nchkImptra(0) = 1 And nchkImptra(1) = 0 Then
                        strSQL = strSQL + " AND mo_confermato = 'S'"
                    End If

                    If nchkImptra(0) = 0 And nchkImptra(1) = 1 Then
                        strSQL = strSQL + " AND mo_confermato <> 'S'"
                    End If

                    ' Same inclusive commessa range as the plain statement.
                    If bFiltroCommessaSuFabSec Then
                        strSQL = strSQL & " AND (movord.mo_commeca BETWEEN " & lCommecain & " AND " & lCommecafi & ") "
                    End If

                    ' Skips slots whose remainder is zero, using the same formula as the selected
                    ' quantity.
                    If nchkPrenotDisp = 1 Then
                        strSQL = strSQL + " AND (movordtc.mo_quant" & Format(lCont, "00") _
                                        & " - movordtc.mo_quaeva" & Format(lCont, "00") & ") <> 0"
                    Else
                        strSQL = strSQL + " AND (movordtc.mo_quant" & Format(lCont, "00") _
                                        & " - movordtc.mo_quaeva" & Format(lCont, "00") & " - movordtc.mo_quapre" & Format(lCont, "00") & ") <>  0"
                    End If

                    ' Each slot's result is added to lRow separately.
                    lRow = lRow + Execute(strSQL)
                Next
            End If
            ' Reached only if all statements succeeded. Failures leave through the catch as
            ' exceptions.
            CreaDomind8_11 = True
        Catch ex As Exception
            ' Wraps the error together with the last SQL text for GestError.
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, , False))
        End Try

    End Function
	
	''' <summary>
	''' Inserts type 'Y' list proposals from ordlist that have a parent proposal (T1.ol_progr =
	''' ol_olprogr). Year, number and line are 0 and the series is a blank, so these rows carry no
	''' order key. tti_progrol keeps ol_progr and tti_fase2 keeps ol_olprogr. The whole ol_colli and
	''' ol_quant are used, with nothing subtracted. anagra is LEFT-joined, so proposals without a
	''' matching account are still inserted with a null description.
	''' </summary>
	Public Overridable Function CreaDomind8_12(ByVal strDitta As String, ByVal bTcp As Boolean, ByVal lCommecain As Integer, ByVal lCommecafi As Integer, ByVal nchkPropslpf() As Integer, ByVal bFiltroCommessaSuFabSec As Boolean, ByRef lRow As Integer) As Boolean
        'ATTENZIONE Questa funzione viene utilizzata anche nell'RMRPMRP0
        'Se si modofoca il risultato di tale funzione deve andare bene anche per l'RMRPMRP0 
        'In quale caso la creazione è spostata in ut_mrp_create
        Dim strSQL As String = ""
        ' Slot index 1..24 for the ordlisttc quantity columns.
        Dim lCont As Integer = 0

        ' Every value comes from ordlist, so there is no reservation switch here.
        Try


            ' Values are matched to the column list by position: the first 0 goes to tti_anno, ' '
            ' to tti_serie, and the next four zeros to numord, riga, progrlp and progrpv.
            strSQL = " INSERT INTO zzdomind (codditt, tti_codart, tti_codmaga, tti_datcons, tti_tipork, tti_anno, tti_serie, tti_numord, tti_riga, tti_progrlp, tti_progrpv, tti_coddb, tti_tipoopz, tti_unmis, tti_ump, tti_colli, tti_quant, tti_commeca, tti_subcommeca, tti_lotto, tti_codclie, tti_datord, tti_descr1, tti_misura1, tti_misura2, tti_misura3, tti_progrol, tti_fase1, tti_fase2, tti_faseterz)" _
                        & " SELECT " & CStrSQL(strDitta) & ", ordlist.ol_codart, ordlist.ol_magaz, ordlist.ol_datcons, ordlist.ol_tipork, 0, ' ', 0, 0, 0, 0, " _
                        & "ordlist.ol_codart, ar_tipoopz, ordlist.ol_unmis, ordlist.ol_ump, ordlist.ol_colli, ordlist.ol_quant, ordlist.ol_commeca, ordlist.ol_subcommeca, " _
                        & "0, ordlist.ol_codclie, ordlist.ol_datord, anagra.an_descr1, ordlist.ol_misura1, ordlist.ol_misura2, ordlist.ol_misura3, ordlist.ol_progr, 0, " _
                        & "ordlist.ol_olprogr, ordlist.ol_fase" _
                        & " FROM ((ordlist AS T1 INNER JOIN ordlist ON T1.codditt = ordlist.codditt AND T1.ol_progr = ordlist.ol_olprogr)" _
                        & " INNER JOIN artico ON ordlist.codditt = artico.codditt AND ordlist.ol_codart = artico.ar_codart)" _
                        & " LEFT JOIN anagra ON ordlist.codditt = anagra.codditt AND ordlist.ol_conto = anagra.an_conto" _
                        & " WHERE ordlist.codditt = " & CStrSQL(strDitta) _
                        & " AND ar_consmrp = 'S'" _
                        & " AND ordlist.ol_tipork = 'Y'" _
                        & " AND artico.ar_codtagl = 0"

            ' nchkPropslpf (1,0) keeps states S, P, Q and R, (0,1) keeps blank state only, and
            ' (1,1) keeps everything except T. With (0,0) no state filter is added, so state T
            ' rows are included too.
            If nchkPropslpf(0) = 1 And nchkPropslpf(1) = 0 Then
                strSQL = strSQL + " AND (ordlist.ol_stato = 'S' OR ordlist.ol_stato = 'P' " _
                                + "OR ordlist.ol_stato = 'Q' OR ordlist.ol_stato = 'R')"
            End If
            If nchkPropslpf(0) = 0 And nchkPropslpf(1) = 1 Then
                strSQL = strSQL + " AND ordlist.ol_stato = ' '"
            End If
            If nchkPropslpf(0) = 1 And nchkPropslpf(1) = 1 Then
                strSQL = strSQL + " AND ordlist.ol_stato <> 'T'"
            End If
            ' Inclusive commessa range on the proposal's own commessa field.
            If bFiltroCommessaSuFabSec Then
                strSQL = strSQL & " AND (ordlist.ol_commeca BETWEEN " & lCommecain & " AND " & lCommecafi & ") "
            End If

            ' The proposal count is added to the running lRow total.
            lRow = lRow + Execute(strSQL)

            ' Per-size proposals. The quantity is ordlisttc.ol_quantNN, colli is 0, and slots with
            ' zero quantity are excluded in the WHERE clause itself.
            If bTcp Then
                For lCont = 1 To 24
                    ' tb_dest for the slot goes to tti_tctaglia and the slot number to
                    ' tti_tcindtagl. Example: lCont = 12 writes tb_dest12 and 12.
                    strSQL = " INSERT INTO zzdomind (codditt, tti_codart, tti_codmaga, tti_datcons, tti_tipork, tti_anno, tti_serie, tti_numord, tti_riga, tti_progrlp, tti_progrpv, tti_coddb, tti_tipoopz, tti_unmis, tti_ump, tti_colli, tti_quant, tti_commeca, tti_subcommeca, tti_lotto, tti_codclie, tti_datord, tti_descr1, tti_misura1, tti_misura2, tti_misura3, tti_progrol, tti_fase1, tti_fase2, tti_faseterz, tti_tctaglia, tti_tcindtagl)" _
                                    & " SELECT " & CStrSQL(strDitta) & ", ordlist.ol_codart, ordlist.ol_magaz, ordlist.ol_datcons, ordlist.ol_tipork, 0, ' ', 0, 0, 0, 0, " _
                                    & "ordlist.ol_codart, ar_tipoopz, ordlist.ol_unmis, ordlist.ol_ump, 0, ordlisttc.ol_quant" & Format(lCont, "00") & ", ordlist.ol_commeca, ordlist.ol_subcommeca, " _
                                    & "0, ordlist.ol_codclie, ordlist.ol_datord, anagra.an_descr1, ordlist.ol_misura1, ordlist.ol_misura2, ordlist.ol_misura3, ordlist.ol_progr, 0, " _
                                    & "ordlist.ol_olprogr, ordlist.ol_fase, tb_dest" & Format(lCont, "00") & ", " & lCont & " FROM ((((ordlist AS T1 INNER JOIN ordlist ON T1.codditt = ordlist.codditt AND T1.ol_progr = ordlist.ol_olprogr)" _
                                    & " INNER JOIN ordlisttc ON ordlist.codditt = ordlisttc.codditt AND ordlist.ol_progr = ordlisttc.ol_progr)" _
                                    & " INNER JOIN artico ON ordlist.codditt = artico.codditt AND ordlist.ol_codart = artico.ar_codart)" _
                                    & " INNER JOIN tabtagl ON artico.codditt = tabtagl.codditt AND artico.ar_codtagl = tabtagl.tb_codtagl)" _
                                    & " LEFT JOIN anagra ON ordlist.codditt = anagra.codditt AND ordlist.ol_conto = anagra.an_conto" _
                                    & " WHERE ordlist.codditt = " & CStrSQL(strDitta) _
                                    & " AND ar_consmrp = 'S'" _
                                    & " AND ordlist.ol_tipork = 'Y'" _
                                    & " AND artico.ar_codtagl <> 0" _
                                    & " AND ordlisttc.ol_quant" & Format(lCont, "00") & " <> 0"

                    ' Same state rules as the plain statement, repeated for each slot.
                    If nchkPropslpf(0) = 1 And nchkPropslpf(1) = 0 Then
                        strSQL = strSQL + " AND (ordlist.ol_stato = 'S' OR ordlist.ol_stato = 'P' " _
                                        + "OR ordlist.ol_stato = 'Q' OR ordlist.ol_stato = 'R')"
                    End If
                    If nchkPropslpf(0) = 0 And nchkPropslpf(1) = 1 Then
                        strSQL = strSQL + " AND ordlist.ol_stato = ' '"
                    End If
                    If nchkPropslpf(0) = 1 And nchkPropslpf(1) = 1 Then
                        strSQL = strSQL + " AND ordlist.ol_stato <> 'T'"
                    End If
                    ' Commessa range, same as the plain statement.
                    If bFiltroCommessaSuFabSec Then
                        strSQL = strSQL & " AND (ordlist.ol_commeca BETWEEN " & lCommecain & " AND " & lCommecafi & ") "
                    End If

                    ' Each slot's result is added to lRow.
                    lRow = lRow + Execute(strSQL)
                Next
            End If
            ' Only reached when all statements ran. Errors are thrown, never returned as False.
            CreaDomind8_12 = True

        Catch ex As Exception
            ' Rethrows with the SQL text last built so the failing statement can be seen.
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError, , False))
        End Try
    End Function
End Class
