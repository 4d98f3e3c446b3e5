' Moves MRP proposals from the staging tables (ttorlist, ttorlisttc, ttzzatt, ttzzass, each
' filtered by an instid) into the permanent tables (ordlist, ordlisttc, zzattivit, zzassris), then
' trims and sums the availability table zzdispsca. The calls run in a fixed order.
' CreaOrdListLLC8_4 adjusts staging rows. CreaOrdListLLC8_5 picks the first free progressive
' lPrimoRk. CreaOrdListLLC8_6 copies everything in one transaction. CreaOrdListLLC8_7 fixes
' references in zzdispsca and zzassdisp. Each staging progressive n becomes n + lPrimoRk - 1
' everywhere, so the same lPrimoRk must reach 8_6 and 8_7, and 8_7 must run only once per run.
Imports SytaVan.CLN__STD
Imports System.Data.Common

Partial Public Class CLDDBEMRP
	Inherits CLDDBTRDB

	''' <summary>
	''' Prepares one staging instance before the copy. 'Y' rows inherit family, analytic centre and
	''' account from their parent 'H' row, and lose their currency when the parent has none.
	''' Optionally, the phase quantities are copied into ttzzatt. All statements run without an
	''' explicit transaction.
	''' </summary>
	Public Overridable Function CreaOrdListLLC8_4(ByVal strDitta As String, ByVal lIIOrlist As Integer, ByVal bRiportaFasiFantasmi As Boolean, ByVal lIIzzatt As Integer) As Boolean

		' *************************************************************************
		' Procedura di aggiornamento del file TTORLIST prima di iniziare i controlli
		' *************************************************************************

		Dim strSQL As String = ""
		Dim myerror As Exception

		Try
			' The self-join links each 'Y' row to the 'H' row whose ol_progr equals its
			' ol_olprogr, with both sides limited to the same company and instid. 'Y' rows with no
			' such parent are not touched, because of the inner join.
			strSQL = " UPDATE ttorlist " _
						& " SET ttorlist.ol_codcfam = T1.ol_codcfam, ttorlist.ol_codcena = T1.ol_codcena, " _
						& "ttorlist.ol_conto = T1.ol_conto " _
						& " FROM ttorlist INNER JOIN ttorlist AS T1 ON ttorlist.codditt = T1.codditt AND ttorlist.ol_olprogr = T1.ol_progr " _
						& " WHERE ttorlist.codditt = " & CStrSQL(strDitta) _
						& " AND ttorlist.instid = " & lIIOrlist _
						& " AND T1.instid = " & lIIOrlist _
						& " AND ttorlist.ol_tipork = 'Y' AND T1.ol_tipork = 'H'"

			Execute(strSQL)

			' Example: parent ol_codvalu 0 and child ol_codvalu 3 give a child with currency 0,
			' currency price 0 and currency value 0. Children whose parent has a currency keep
			' their own values.
			strSQL = " UPDATE ttorlist " _
						& " SET ttorlist.ol_codvalu = 0, ttorlist.ol_prezvalc = 0, ttorlist.ol_valorev = 0 " _
						& "  FROM ttorlist INNER JOIN ttorlist AS T1 ON ttorlist.codditt = T1.codditt AND ttorlist.ol_olprogr = T1.ol_progr " _
						& " WHERE ttorlist.codditt = " & CStrSQL(strDitta) _
						& " AND ttorlist.instid = " & lIIOrlist & " AND T1.instid = " & lIIOrlist _
						& " AND ttorlist.ol_tipork = 'Y' AND T1.ol_tipork = 'H' " _
						& "AND T1.ol_codvalu = 0 AND ttorlist.ol_codvalu <> 0"

			Execute(strSQL)

			' Each ttzzatt row of instance lIIzzatt takes as planned quantity the ol_quant of the
			' ttorlist row with the same progressive in instance lIIOrlist.
			If bRiportaFasiFantasmi = True Then
				strSQL = " UPDATE ttzzatt " _
						  & " SET ttzzatt.at_qtapr = ttorlist.ol_quant" _
						  & " FROM ttzzatt INNER JOIN ttorlist ON ttzzatt.codditt = ttorlist.codditt and ttzzatt.at_progr = ttorlist.ol_progr " _
						  & " WHERE ttorlist.codditt = " & CStrSQL(strDitta) _
						  & " AND ttorlist.instid = " & lIIOrlist _
						  & " AND ttzzatt.instid = " & lIIzzatt
				Execute(strSQL)
			End If

			' Every method here either returns True or throws an NTSException built from the error
			' and the last SQL text. None of them returns False.
			Return True
		Catch myerror
			Throw New NTSException(GestError(myerror, Me, strSQL, oApp.InfoError))
		End Try
	End Function

	''' <summary>
	''' Reserves lContaOrList consecutive order progressives and returns the first one in lPrimoRk
	''' (ByRef). The stored counter is not written here. CreaOrdListLLC8_6 stores the last used
	''' number with AggNuma.
	''' </summary>
	Public Overridable Function CreaOrdListLLC8_5(ByVal strDitta As String, ByVal lContaOrList As Integer, ByRef lPrimoRk As Integer) As Boolean

		Dim strSQL As String = ""
		Dim dttTmp As New DataTable
		Dim lNRecord As Integer
		Dim myerror As Exception

		Try
			' aggiornamento del contatore e assegnazione del numero di rk
			lPrimoRk = LegNuma(strDitta, "OL", " ", 0, True)
			' verifico eventuale presenza di righe con progressivo maggiore
			lNRecord = 0
			' Example: LegNuma gives 500 and lContaOrList is 20, so the range checked is 500..519.
			' With lContaOrList 0 the range is 500..499, the count is 0 and 500 is kept.
			strSQL = " SELECT Count(*) As Totale " _
						 & " FROM ordlist " _
						 & " WHERE codditt = " & CStrSQL(strDitta) _
					 & " AND ol_progr >= " & lPrimoRk _
					 & " AND ol_progr <= " & (lPrimoRk + (lContaOrList - 1))

			dttTmp = OpenRecordset(strSQL)
			If dttTmp.Rows.Count <> 0 Then
				lNRecord = NTSCInt(dttTmp.Rows(0).Item("Totale"))
			End If

			' The table is released before the variable is reused for the Max query.
			dttTmp.Clear()
			dttTmp.Dispose()

			' A new start is taken as soon as one existing order falls in the reserved
			' range. It then restarts after the highest ol_progr of the whole company, not just
			' the highest in the range.
			If lNRecord > 0 Then
				' Prendo il massimo valore di riga e lo incremento di 1
				strSQL = " SELECT Max(ol_progr) As Massimo " & " FROM ordlist " _
						 & " WHERE codditt = " & CStrSQL(strDitta)

				dttTmp = OpenRecordset(strSQL)
				If dttTmp.Rows.Count <> 0 Then
					' Example: the highest ol_progr of the company is 742, so lPrimoRk becomes
					' 743. No row of the company lies above the maximum, so the new range needs no
					' second check.
					lPrimoRk = NTSCInt(dttTmp.Rows(0).Item("Massimo")) + 1
				End If


				dttTmp.Clear()
				dttTmp.Dispose()
			End If

			Return True
		Catch myerror
			Throw New NTSException(GestError(myerror, Me, strSQL, oApp.InfoError))
		End Try
	End Function

	''' <summary>
	''' Copies a whole staging run into the permanent tables in a single transaction. Every
	''' progressive, and every reference to one, is offset by lPrimoRk - 1. The order counter and,
	''' for strStato " ", the company MRP dates are also updated. Any failure rolls back every
	''' statement, including the shift of staging ol_olprogr.
	''' </summary>
	Public Overridable Function CreaOrdListLLC8_6(ByVal strDitta As String, ByVal lIIOrlist As Integer, ByVal nCodStabilimento As Integer, _
																ByVal lPrimoRk As Integer, ByVal bTcp As Boolean, ByVal lIIOrlisttc As Integer, _
																ByVal lIIzzatt As Integer, ByVal lIIzzass As Integer, _
																ByVal lContaOrList As Integer, ByVal strStato As String) As Boolean
		'====================================================================
		' inserimento effettivo dei dati
		'====================================================================
		Dim conn As DbConnection = Nothing
		Dim strSQL As String = ""
		Dim myerror As Exception

		Try

			' Every Execute below passes conn, so all of them belong to this transaction.
			conn = ApriDB()
			ApriTrans(conn)

			' The parent references of 'Y' rows are shifted in the staging table before the copy.
			' The INSERT then carries ol_olprogr already pointing at the parent's final
			' progressive. Rows of other types keep ol_olprogr unchanged.
			strSQL = " UPDATE ttorlist SET ol_olprogr = ol_olprogr + " & (lPrimoRk - 1) _
					 & " WHERE codditt = " & CStrSQL(strDitta) _
					 & " AND instid = " & lIIOrlist _
					 & " AND ol_tipork = 'Y'"

			Execute(strSQL, , conn)

			' Inserisce i dati dalla ttorlist alla ordlist
			strSQL = " INSERT INTO ordlist (codditt, ol_progr, ol_tipork, ol_datord, ol_conto, ol_codart, ol_datcons,"
			strSQL = strSQL & " ol_magaz, ol_magaz2, ol_unmis, ol_descr, ol_colli, ol_quant, "
			strSQL = strSQL & " ol_prezzo, ol_scont1, ol_scont2, ol_scont3, ol_codiva, ol_prezvalc, ol_commen,"
			strSQL = strSQL & " ol_note, ol_controp, ol_stasino, ol_olprogr, ol_magimp, "
			strSQL = strSQL & " ol_prelist, ol_codcfam, ol_commeca, ol_subcommeca, ol_valore, ol_contocontr, ol_codcena,"
			strSQL = strSQL & " ol_desint, ol_codvuo, ol_ump, ol_codvalu, "
			strSQL = strSQL & " ol_stato, ol_ricimp, ol_codclie, ol_lotto, ol_misura1, ol_misura2, ol_misura3, ol_perqta, ol_valorev, ol_scont4, ol_scont5, ol_scont6, ol_codlavo, ol_fase, ol_pmtaskid, ol_umprz, ol_cambio, ol_tctaglia, ol_tcindtagl) "
			strSQL = strSQL & " SELECT " & CStrSQL(strDitta) & ", ol_progr + " & (lPrimoRk - 1) & ", ol_tipork, ol_datord, ol_conto, ol_codart, ol_datcons,"
			strSQL = strSQL & " ol_magaz, ol_magaz2, ol_unmis, ol_descr, ol_colli, ol_quant, "
			strSQL = strSQL & " ol_prezzo, ol_scont1, ol_scont2, ol_scont3, ol_codiva, ol_prezvalc, " & nCodStabilimento & ","
			strSQL = strSQL & " ol_note, ol_controp, ol_stasino, ol_olprogr, ol_magimp, "
			strSQL = strSQL & " ol_prelist, ol_codcfam, ol_commeca, ol_subcommeca, ol_valore, ol_contocontr, ol_codcena,"
			strSQL = strSQL & " ol_desint, ol_codvuo, ol_ump, ol_codvalu, "
			strSQL = strSQL & " ol_stato, ol_ricimp, ol_codclie, ol_lotto, ol_misura1, ol_misura2, ol_misura3, ol_perqta, ol_valorev, ol_scont4, ol_scont5, ol_scont6, ol_codlavo, ol_fase, ol_pmtaskid, ol_umprz, ol_cambio, ol_tctaglia, ol_tcindtagl "
			strSQL = strSQL & " FROM ttorlist " _
					  & " WHERE codditt = " & CStrSQL(strDitta) _
					  & " AND instid = " & lIIOrlist

			Execute(strSQL, , conn)

			' Size quantities (24 columns) come from their own staging instance lIIOrlisttc. They
			' get the same offset, so each row lines up with its ordlist row.
			If bTcp Then
				strSQL = " INSERT INTO ordlisttc (codditt, ol_progr, ol_quant01, ol_quant02, ol_quant03, ol_quant04, ol_quant05, "
				strSQL = strSQL & " ol_quant06, ol_quant07, ol_quant08, ol_quant09, ol_quant10, ol_quant11, ol_quant12, ol_quant13, "
				strSQL = strSQL & " ol_quant14, ol_quant15, ol_quant16, ol_quant17, ol_quant18, ol_quant19, ol_quant20, ol_quant21, "
				strSQL = strSQL & " ol_quant22, ol_quant23, ol_quant24) " _
					  & " SELECT " & CStrSQL(strDitta) & ", ol_progr + " & (lPrimoRk - 1) & ", ol_quant01, ol_quant02, ol_quant03, ol_quant04, ol_quant05, "
				strSQL = strSQL & " ol_quant06, ol_quant07, ol_quant08, ol_quant09, ol_quant10, ol_quant11, ol_quant12, ol_quant13, "
				strSQL = strSQL & " ol_quant14, ol_quant15, ol_quant16, ol_quant17, ol_quant18, ol_quant19, ol_quant20, ol_quant21, "
				strSQL = strSQL & " ol_quant22, ol_quant23, ol_quant24 "
				strSQL = strSQL & " FROM ttorlisttc " _
					 & " WHERE codditt = " & CStrSQL(strDitta) _
					 & " AND instid = " & lIIOrlisttc

				Execute(strSQL, , conn)
			End If

			' attivita non ordine uscita > fase
			strSQL = " INSERT INTO zzattivit (codditt, at_progr, at_fase, at_coddb, at_codlavo, at_idproj, at_tempattpr, at_tempesepr, at_tempattees, at_tempesees, at_flevas, " _
						& " at_dtminima, at_suolprogr, at_sufase, at_relazsuc, at_qtapr, at_qtaes, at_datcons, at_terzista, at_sutipork, at_suanno, at_suserie, at_sunumord, at_suriga, at_note) " _
						& " SELECT " & CStrSQL(strDitta) & ", at_progr + " & (lPrimoRk - 1) _
						& ", at_fase, at_coddb, at_codlavo, at_idproj, at_tempattpr, at_tempesepr, at_tempattees, at_tempesees, at_flevas, " _
						& " at_dtminima, 0, 0, at_relazsuc, at_qtapr, at_qtaes, at_datcons, at_terzista, at_sutipork, at_suanno, at_suserie, at_sunumord, at_suriga, at_note " _
						& " FROM TTZZATT " _
						& " WHERE codditt = " & CStrSQL(strDitta) _
						& " AND instid = " & lIIzzatt _
						& " AND at_sufase = 0"

			' Activities with at_sufase = 0 are written with at_suolprogr and at_sufase both
			' forced to 0.
			Execute(strSQL, , conn)

			' attivita fase
			strSQL = " INSERT INTO zzattivit (codditt, at_progr, at_fase, at_coddb, at_codlavo, at_idproj, at_tempattpr, at_tempesepr, at_tempattees, at_tempesees, at_flevas, " _
					  & " at_dtminima, at_suolprogr, at_sufase, at_relazsuc, at_qtapr, at_qtaes, at_datcons, at_terzista, at_sutipork, at_suanno, at_suserie, at_sunumord, at_suriga, at_note) " _
					  & " SELECT " & CStrSQL(strDitta) & ", at_progr + " & (lPrimoRk - 1) _
					  & ", at_fase, at_coddb, at_codlavo, at_idproj, at_tempattpr, at_tempesepr, at_tempattees, at_tempesees, at_flevas, " _
					  & " at_dtminima, at_suolprogr + " & (lPrimoRk - 1) _
					  & ", at_sufase, at_relazsuc, at_qtapr, at_qtaes, at_datcons, at_terzista, at_sutipork, at_suanno, at_suserie, at_sunumord, at_suriga, at_note " _
					  & " FROM TTZZATT " _
					  & " WHERE codditt = " & CStrSQL(strDitta) _
					  & " AND instid = " & lIIzzatt _
					  & " AND at_sufase <> 0 AND at_suolprogr <> 0"

			' Phase activities that already reference a staging order have that reference offset,
			' like at_progr. Example: at_suolprogr 4 with lPrimoRk 743 gives 746.
			Execute(strSQL, , conn)

			' attivita fase con risorsa
			strSQL = " INSERT INTO zzattivit (codditt, at_progr, at_fase, at_coddb, at_codlavo, at_idproj, at_tempattpr, at_tempesepr, at_tempattees, at_tempesees, at_flevas, " _
					  & " at_dtminima, at_suolprogr, at_sufase, at_relazsuc, at_qtapr, at_qtaes, at_datcons, at_terzista, at_sutipork, at_suanno, at_suserie, at_sunumord, at_suriga, at_note) " _
					  & " SELECT " & CStrSQL(strDitta) & ", at_progr + " & (lPrimoRk - 1) _
					  & ", at_fase, at_coddb, at_codlavo, at_idproj, at_tempattpr, at_tempesepr, at_tempattees, at_tempesees, at_flevas, " _
					  & " at_dtminima, at_suprogrol, at_sufase, at_relazsuc, at_qtapr, at_qtaes, at_datcons, at_terzista, at_sutipork, at_suanno, at_suserie, at_sunumord, at_suriga, at_note " _
					  & " FROM TTZZATT " _
					  & " WHERE codditt = " & CStrSQL(strDitta) _
					  & " AND instid = " & lIIzzatt _
					  & " AND at_sufase <> 0 AND at_suolprogr = 0 and at_suprogrol = 0"

			' Phase activities with no order reference and at_suprogrol = 0 store at_suprogrol,
			' which is 0, in at_suolprogr.
			Execute(strSQL, , conn)

			' attivita fase fantasma
			strSQL = " INSERT INTO zzattivit (codditt, at_progr, at_fase, at_coddb, at_codlavo, at_idproj, at_tempattpr, at_tempesepr, at_tempattees, at_tempesees, at_flevas, " _
					  & " at_dtminima, at_suolprogr, at_sufase, at_relazsuc, at_qtapr, at_qtaes, at_datcons, at_terzista, at_sutipork, at_suanno, at_suserie, at_sunumord, at_suriga, at_note) " _
					  & " SELECT " & CStrSQL(strDitta) & ", at_progr + " & (lPrimoRk - 1) _
					  & ", at_fase, at_coddb, at_codlavo, at_idproj, at_tempattpr, at_tempesepr, at_tempattees, at_tempesees, at_flevas, " _
					  & " at_dtminima, at_suprogrol, at_sufase, at_relazsuc, at_qtapr, at_qtaes, at_datcons, at_terzista, at_sutipork, at_suanno, at_suserie, at_sunumord, at_suriga, at_note " _
					  & " FROM TTZZATT " _
					  & " WHERE codditt = " & CStrSQL(strDitta) _
					  & " AND instid = " & lIIzzatt _
					  & " AND at_sufase <> 0 AND at_suolprogr = 0 and at_suprogrol <> 0"

			' The rest of the phase activities (at_suolprogr = 0 and at_suprogrol <> 0) store
			' at_suprogrol in at_suolprogr without the offset. Together with the three inserts
			' above, this covers every combination of these filters.
			Execute(strSQL, , conn)

			' attivita risorse
			strSQL = "INSERT INTO zzassris (codditt, as_progr, as_fase, as_codcent, as_percent, as_valore, as_valmo, as_controp, as_contocontr, as_codcena, as_cmacora, as_pagaora, as_pagaoratt, as_cmacoratt) " _
					  & "SELECT " & CStrSQL(strDitta) & ", as_progr + " & (lPrimoRk - 1) _
					  & ", as_fase, as_codcent, as_percent, as_valore, as_valmo, as_controp, as_contocontr, as_codcena, as_cmacora, as_pagaora, as_pagaoratt, as_cmacoratt " _
					  & "FROM TTZZASS " _
					  & "WHERE codditt = " & CStrSQL(strDitta) _
					  & "AND instid = " & lIIzzass

			' Resource rows come from staging instance lIIzzass. They get the same offset, so
			' as_progr matches the at_progr of their activity.
			Execute(strSQL, , conn)

			' Stores the last reserved progressive on the same connection, so the counter moves
			' only if the inserts commit. Example: lPrimoRk 743 and 20 proposals store 762.
			AggNuma(strDitta, "OL", " ", 0, lPrimoRk + (lContaOrList - 1), True, False, , conn)

			'se MPS anno
			If strStato = " " Then
				' Both tabanaz dates take the current date and time, for this company only.
				strSQL = " UPDATE tabanaz SET tb_dtulmrp = " & CDataOraSQL(Now) & " , tb_azultagg = " & CDataOraSQL(Now) & " WHERE codditt = " & CStrSQL(strDitta)
				Execute(strSQL, , conn)
			End If

			' The commit comes before the connection is closed. On the error path below, the
			' rollback also runs before the close.
			ChiudiTrans()
			conn.Close()

			Return True
		Catch myerror
			' The rollback runs only if a transaction is still open. The close runs only if ApriDB
			' returned a connection.
			If IsInTrans Then AnnullaTrans()
			If conn IsNot Nothing Then conn.Close()
			Throw New NTSException(GestError(myerror, Me, strSQL, oApp.InfoError))
		End Try
	End Function

	''' <summary>
	''' Moves zzdispsca and zzassdisp references from staging progressives to final ones with the
	''' same lPrimoRk - 1 offset. The filter is by company only, not by instid, and there is no
	''' transaction. A second call shifts ttd_progrol again.
	''' </summary>
	Public Overridable Function CreaOrdListLLC8_7(ByVal strDitta As String, ByVal lPrimoRk As Integer, ByVal bTrattaZZAssDisp As Boolean) As Boolean
		'===============================================
		' aggiorna i riferimenti ad OL nella zzdispsca
		'===============================================
		Dim strSQL As String = ""
		Dim myerror As Exception

		Try

			' Only rows of the seven listed ttd_tipo values carry an order reference to shift.
			' Rows of other types keep ttd_progrol unchanged.
			strSQL = " UPDATE zzdispsca" _
					  & " SET ttd_progrol = ttd_progrol + " & (lPrimoRk - 1) _
					  & " WHERE codditt = " & CStrSQL(strDitta) _
					  & " AND ttd_tipo IN ('I','K','H','J','U','L','T')"

			Execute(strSQL)

			If bTrattaZZAssDisp Then
				' The temporary reference moves into the final column with the offset. For
				' example, 3 with lPrimoRk 100 gives 102. The zeroing that follows must come
				' second. After it, the > 0 filter skips these rows if these updates run again.
				strSQL = " UPDATE zzassdisp " _
							& " SET tta_dsprogrol = tta_dstprogrol + " & (lPrimoRk - 1) _
							& "  WHERE codditt = " & CStrSQL(strDitta) _
							& " AND tta_dstprogrol > 0"
				Execute(strSQL)
				strSQL = " UPDATE zzassdisp " _
						& " SET tta_dstprogrol = 0 " _
						& " WHERE codditt = " & CStrSQL(strDitta) _
						& " AND tta_dstprogrol > 0"
				Execute(strSQL)

				' Same move-then-zero pattern for the tta_fatprogrol/tta_faprogrol pair. The copy
				' must run before the zeroing statement that follows.
				strSQL = " UPDATE zzassdisp " _
							& " SET tta_faprogrol = tta_fatprogrol + " & (lPrimoRk - 1) _
							& "  WHERE codditt = " & CStrSQL(strDitta) _
							& " AND tta_fatprogrol > 0"
				Execute(strSQL)
				strSQL = " UPDATE zzassdisp " _
						& " SET tta_fatprogrol = 0 " _
						& " WHERE codditt = " & CStrSQL(strDitta) _
						& " AND tta_fatprogrol > 0"
				Execute(strSQL)
			End If

			Return True
		Catch myerror
			Throw New NTSException(GestError(myerror, Me, strSQL, oApp.InfoError))
		End Try
	End Function

	''' <summary>
	''' Deletes zzdispsca rows that are outside the MRP scope. The article filter wins first.
	''' Otherwise only the first true option applies, in the order TuttiCoinvolti, MagazCoinv,
	''' SoloCritici, SoloCriticiCoinvolti, SoloMagCoinv. With no option set, nothing is deleted and
	''' True is returned.
	''' </summary>
	Public Overridable Function EliminaRecordLLC(ByVal strDitta As String, ByVal bFiltroArticoli As Boolean, ByVal nckSoloArtFilt As Integer, _
																ByVal lIITTstlocs As Integer, ByVal lIIOrlist As Integer, _
																ByVal boptTuttiCoinvolti As Boolean, ByVal boptMagazCoinv As Boolean, ByVal boptSoloCritici As Boolean, _
																ByVal boptSoloCriticiCoinvolti As Boolean, ByVal boptSoloMagCoinv As Boolean) As Boolean
		'====================================================================
		' Elimina tutti quei record sul file Disponibilita che non sono
		' coinvolte all'interno della MRP
		'====================================================================
		Dim strSQL As String = ""
		Dim myerror As Exception

		Try
			' With the article filter active, only rows matching an article and phase in ttstlocs
			' are kept. The method then returns at once, and the option flags below are ignored.
			If bFiltroArticoli And (nckSoloArtFilt = 1) Then
				strSQL = " DELETE FROM zzdispsca" _
						  & " WHERE codditt = " & CStrSQL(strDitta) _
						  & " AND NOT EXISTS" _
						  & " (SELECT tt_codart FROM ttstlocs" _
						  & " WHERE codditt = " & CStrSQL(strDitta) _
						  & " AND zzdispsca.ttd_codart = ttstlocs.tt_codart AND zzdispsca.ttd_faseterz = ttstlocs.tt_lotto " _
						  & " AND instid = " & lIITTstlocs & ")"
				Execute(strSQL)
				Return True
			End If

			' Keeps only availability rows whose article and phase (ttd_faseterz against ol_fase)
			' appear in staging instance lIIOrlist. Every other row of the company is deleted.
			If boptTuttiCoinvolti Then
				strSQL = " DELETE FROM zzdispsca" _
						  & " WHERE codditt = " & CStrSQL(strDitta) _
						  & " AND NOT EXISTS" _
						  & " (SELECT ol_codart FROM ttorlist" _
						  & " WHERE codditt = " & CStrSQL(strDitta) _
						  & " AND instid = " & lIIOrlist _
						  & " AND zzdispsca.ttd_codart = ttorlist.ol_codart AND zzdispsca.ttd_faseterz = ttorlist.ol_fase) "
				Execute(strSQL)
			ElseIf boptMagazCoinv Then
				' Same as above, but the warehouse must also match the proposal's primary,
				' secondary or commitment warehouse. Example: a row in warehouse 2 for an article
				' proposed only on warehouses 1 and 3 is deleted.
				strSQL = " DELETE FROM zzdispsca" _
						  & " WHERE codditt = " & CStrSQL(strDitta) _
						  & " AND NOT EXISTS" _
						  & " (SELECT ol_codart FROM ttorlist" _
						  & " WHERE codditt = " & CStrSQL(strDitta) _
						  & " AND instid = " & lIIOrlist _
						  & " AND ol_codart = ttd_codart AND ol_fase = ttd_faseterz" _
						  & " AND (ol_magaz = ttd_codmaga OR ol_magaz2 = ttd_codmaga OR ol_magimp = ttd_codmaga)) "
				Execute(strSQL)
			ElseIf boptSoloCritici Then
				' Deletes rows of articles flagged ar_critico = 'N'. Rows whose article is missing
				' from artico survive, because of the inner join.
				strSQL = " DELETE FROM zzdispsca " _
						  & " FROM zzdispsca INNER JOIN artico ON zzdispsca.codditt = artico.codditt AND zzdispsca.ttd_codart = artico.ar_codart" _
						  & " WHERE artico.codditt = " & CStrSQL(strDitta) _
						  & " AND ar_critico = 'N'"
				Execute(strSQL)
			ElseIf boptSoloCriticiCoinvolti Then
				' Applies the involvement filter first, then removes non-critical articles, so
				' only critical involved rows remain.
				strSQL = "DELETE FROM zzdispsca WHERE codditt = " & CStrSQL(strDitta) _
				& " AND NOT EXISTS" _
				& " (SELECT ol_codart FROM ttorlist WHERE codditt = " & CStrSQL(strDitta) _
				& " AND instid = " & lIIOrlist _
				& " AND zzdispsca.ttd_codart = ttorlist.ol_codart AND zzdispsca.ttd_faseterz = ttorlist.ol_fase) "
				Execute(strSQL)

				strSQL = " DELETE FROM zzdispsca " _
						  & " FROM zzdispsca INNER JOIN artico ON zzdispsca.codditt = artico.codditt AND zzdispsca.ttd_codart = artico.ar_codart" _
						  & " WHERE artico.codditt = " & CStrSQL(strDitta) _
						  & " AND ar_critico = 'N'"
				Execute(strSQL)
			ElseIf boptSoloMagCoinv Then
				' Warehouse-level involvement filter followed by the same non-critical deletion.
				' Only critical rows involved on a matching warehouse remain.
				strSQL = " DELETE FROM zzdispsca" _
						  & " WHERE codditt = " & CStrSQL(strDitta) _
						  & " AND NOT EXISTS" _
						  & " (SELECT ol_codart FROM ttorlist" _
						  & " WHERE codditt = " & CStrSQL(strDitta) _
						  & " AND instid = " & lIIOrlist _
						  & " AND ol_codart = ttd_codart AND ol_fase = ttd_faseterz" _
						  & " AND (ol_magaz = ttd_codmaga OR ol_magaz2 = ttd_codmaga OR ol_magimp = ttd_codmaga)) "
				Execute(strSQL)

				strSQL = " DELETE FROM zzdispsca" _
						  & " FROM zzdispsca INNER JOIN artico ON zzdispsca.codditt = artico.codditt AND zzdispsca.ttd_codart = artico.ar_codart" _
						  & " WHERE artico.codditt = " & CStrSQL(strDitta) _
						  & " AND ar_critico = 'N'"
				Execute(strSQL)
			End If
			Return True
		Catch myerror
			Throw New NTSException(GestError(myerror, Me, strSQL, oApp.InfoError))
		End Try
	End Function

	''' <summary>
	''' Returns through dttTmp one row per article, phase, size index, warehouse and job, with the
	''' summed ttd_quant as Somma. ttd_tctaglia is not grouped, so the highest value is returned as
	''' Taglia. Any table passed in is replaced, not filled.
	''' </summary>
	Public Overridable Function AssegnaDisponibilitaTestFinale_1(ByVal strDitta As String, ByRef dttTmp As DataTable) As Boolean
		' analisi della disponibilita
		Dim strSQL As String = ""
		Dim myerror As Exception

		Try

			strSQL = " SELECT ttd_codart, ttd_faseterz, max(ttd_tctaglia) As Taglia, ttd_tcindtagl, ttd_codmaga, ttd_commeca, " _
						& " Sum(ttd_quant) AS Somma FROM zzdispsca" _
						& " WHERE codditt = " & CStrSQL(strDitta) _
						& " GROUP BY ttd_codart, ttd_faseterz, ttd_tcindtagl, ttd_codmaga, ttd_commeca"

			dttTmp = OpenRecordset(strSQL)

			Return True
		Catch myerror
			Throw New NTSException(GestError(myerror, Me, strSQL, oApp.InfoError))
		End Try
	End Function
End Class
