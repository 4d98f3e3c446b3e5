' Fills the work table zzdispsca with on-hand availability rows for one company (strDitta), using
' one INSERT ... SELECT per stock source, all executed on the DBAZI database. CreaDispSca8_2 reads
' articles without job or phase management from artpro, CreaDispSca8_3 reads job-managed articles
' without phases from lotcpro, and CreaDispSca8_4 reads phase-managed articles from lotcpro,
' splitting the last phase from the others. When bTcp is set, each method also runs inserts for
' size slots 1 to 24 from the size/colour stock tables joined to tabtagl. Every statement is built
' as a string, and SceglieArticoli or SceglieArticoli2 then appends an article-type filter ByRef
' after the WHERE and before any GROUP BY. Errors are rethrown as NTSException carrying the SQL
' being built.
Option Strict Off
Option Explicit On

Imports System.Data.Common
Imports BDDBTRDB
Imports BD__BASE
Partial Public Class CLDDBEMRP
	Inherits CLDDBTRDB

	'*-------------------------------------------------------------------------------------------
	'* Procedure di creazione della tabella ZZDISPSCA
	'*-------------------------------------------------------------------------------------------
	Public Overridable Function CreaDispSca8_2(ByVal strDitta As String, ByVal bTcp As Boolean, Optional ByVal strDatElab As String = "", Optional ByVal nchkPrenotDisp As Integer = 0, Optional ByVal nchkConsidera() As Integer = Nothing) As Boolean
		'--------------------------------------------
		'-- Per ogni Articolo di Acquisto/Produzione
		'-- prende il relativo disponibile
		'-- (comprensivo delle scorte se richiesto)
		'--------------------------------------------
		Dim strSQL As String = ""
		Dim i As Integer
		i = 0
		
		' Any failure is rethrown by the Catch with the statement that was being built or run, so
		' a caller never gets False back. The function either returns True or throws.
		Try
			'carica materiali di magazzino
			strSQL = " INSERT INTO zzdispsca (codditt, ttd_codart, ttd_codmaga, ttd_datcons, ttd_tipork, ttd_anno, ttd_serie, ttd_numord, ttd_riga, " & _
					" ttd_progrol, ttd_lotto, ttd_commeca, ttd_unmis, ttd_colli, ttd_quant, ttd_ump, ttd_subcommeca, ttd_codclie, ttd_progrfp, " & _
					"ttd_progrfs, ttd_tipo)  SELECT " & CLN__STD.CStrSQL(strDitta) & ", artpro.ap_codart, artpro.ap_magaz, " & _
					CLN__STD.CDataSQL(strDatElab) & ", ' ', 0, ' ', 0, 0, 0, 0, 0, artico.ar_unmis, "
			
			' The flag chooses between raw on-hand stock (1) and on-hand minus reserved stock (any
			' other value). For example, ap_esist 10 and ap_prenot 3 give 7. The same value fills
			' both ttd_colli and ttd_quant.
			If nchkPrenotDisp = 1 Then
				strSQL = strSQL & "artpro.ap_esist, artpro.ap_esist, "
			Else
				strSQL = strSQL & "artpro.ap_esist - artpro.ap_prenot, artpro.ap_esist - artpro.ap_prenot, "
			End If
			
			' The row is completed with the unit of measure and constant blanks and zeros for the
			' order-related columns, and ttd_tipo is set to 'A'.
			strSQL = strSQL & "artico.ar_unmis, ' ', 0, 0, 0, 'A' FROM artico INNER JOIN artpro ON artico.codditt = artpro.codditt AND artico.ar_codart = artpro.ap_codart "
			' This keeps only articles whose ar_gesfasi and ar_gescomm differ from 'S' and that
			' have no size table (ar_codtagl = 0). Unlike the size loop below, it has no zero
			' filter, so articles with no availability still get a row.
			strSQL = strSQL & " WHERE artico.codditt = " & CLN__STD.CStrSQL(strDitta) & " AND ar_gesfasi <> 'S' AND ar_gescomm <> 'S' AND ar_codtagl = 0 "
			'Da Considerare 
			SceglieArticoli(nchkConsidera, strSQL)
			' The filter from SceglieArticoli must already be appended at this point, because
			' Execute runs the string exactly as it stands.
			Me.Execute(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
			
			' Sized articles store their stock in 24 numbered columns. The loop turns i into a
			' two-digit suffix with Format(i, "00"), so i = 7 reads apt_esist07 and apt_prenot07.
			If bTcp Then
				'carica taglie // colori
				For i = 1 To 24
					' The statement is rebuilt from scratch on each pass, so nothing from the
					' previous size slot carries over.
					strSQL = " INSERT INTO zzdispsca (codditt, ttd_codart, ttd_codmaga, ttd_datcons, ttd_tipork, ttd_anno, ttd_serie, ttd_numord, ttd_riga, " & _
							" ttd_progrol, ttd_lotto, ttd_commeca, ttd_unmis, ttd_colli, ttd_quant, ttd_ump, ttd_subcommeca, ttd_codclie, ttd_progrfp, " & _
							"ttd_progrfs, ttd_tipo, ttd_tctaglia, ttd_tcindtagl)  SELECT " & CLN__STD.CStrSQL(strDitta) & ", artprotc.apt_codart, artprotc.apt_magaz, " & _
							CLN__STD.CDataSQL(strDatElab) & ", ' ', 0, ' ', 0, 0, 0, 0, 0, artico.ar_unmis, "
					
					' This uses the same reserved-stock choice as the plain-article insert, but
					' applies it to the column of the current size slot.
					If nchkPrenotDisp = 1 Then
						strSQL = strSQL & "artprotc.apt_esist" & Format(i, "00") & ", artprotc.apt_esist" & Format(i, "00") & ", "
					Else
						strSQL = strSQL & "artprotc.apt_esist" & Format(i, "00") & " - artprotc.apt_prenot" & Format(i, "00") & ", " & _
								"artprotc.apt_esist" & Format(i, "00") & " - artprotc.apt_prenot" & Format(i, "00") & ", "
					End If
					
					strSQL = strSQL & "artico.ar_unmis, ' ', 0, 0, 0, 'A', "
					
					' The size description for slot i goes into ttd_tctaglia, and the numeric slot
					' index goes into ttd_tcindtagl. For i = 7, these are tb_dest07 and 7.
					strSQL = strSQL & " tabtagl.tb_dest" & Format(i, "00") & " , " & i & " "
					
					' Because of the inner join on tabtagl, an article whose ar_codtagl has no
					' matching size table row is not loaded.
					strSQL = strSQL & " FROM (artico INNER JOIN artprotc ON artico.codditt = artprotc.codditt AND artico.ar_codart = artprotc.apt_codart ) inner join TABTAGL ON artico.codditt = tabtagl.codditt AND artico.ar_codtagl = tabtagl.tb_codtagl "
					strSQL = strSQL & " WHERE artico.codditt = " & CLN__STD.CStrSQL(strDitta) & " AND ar_gesfasi <> 'S' AND ar_gescomm <> 'S' AND ar_codtagl <> 0 "
					' Only nonzero slots are inserted, so each sized article gets a row only for
					' the sizes that actually have availability.
					If nchkPrenotDisp = 1 Then
						strSQL = strSQL & " AND artprotc.apt_esist" & Format(i, "00") & " <> 0 "
					Else
						strSQL = strSQL & " AND (artprotc.apt_esist" & Format(i, "00") & " - artprotc.apt_prenot" & Format(i, "00") & ") <> 0 "
					End If
					'Da Considerare 
					SceglieArticoli(nchkConsidera, strSQL)
					
					' This makes 24 separate executions per call when bTcp is True, one for each
					' size slot.
					Me.Execute(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
				Next i
			End If
			
			Return True
			
		Catch ex As Exception
			Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))
		End Try
	End Function
	
	''' <summary>
	''' The filter is chosen from elements 0, 8 and 1 of nchkConsidera, so the array must have at
	''' least 9 elements. A shorter array, or the default Nothing, throws and is wrapped as
	''' NTSException. The six conditions differ in at least one flag, so at most one clause is
	''' appended. When all three flags are 0, or all three are 1, nothing is appended and every
	''' article passes. Because VB And does not short-circuit, all three elements are always read.
	''' </summary>
	Public Overridable Sub SceglieArticoli(ByVal nchkConsidera() As Integer, ByRef strSQL As String)
		Try
			
			'Solo Materie Prime (A+B)
			If nchkConsidera(0) = 1 And nchkConsidera(8) = 0 And nchkConsidera(1) = 0 Then
				' With flags (1,0,0) the filter keeps articles that have ar_coddb but are not
				' option type 'O'.
				strSQL = strSQL & " AND ar_coddb IS NOT NULL AND ar_tipoopz <> 'O' "
			End If
			'Solo Prodotti
			If nchkConsidera(0) = 0 And nchkConsidera(8) = 0 And nchkConsidera(1) = 1 Then
				' With flags (0,0,1) the filter keeps only articles without ar_coddb.
				strSQL = strSQL & " AND ar_coddb is Null "
			End If
			'Solo componenti di rilevanza
			If nchkConsidera(0) = 0 And nchkConsidera(8) = 1 And nchkConsidera(1) = 0 Then
				' With flags (0,1,0) the filter keeps only articles that have ar_coddb and are
				' type 'O'.
				strSQL = strSQL & " AND ar_coddb is not  Null and ar_tipoopz = 'O' "
			End If
			'Materie Prime e componenti di rilevanza
			If nchkConsidera(0) = 1 And nchkConsidera(8) = 1 And nchkConsidera(1) = 0 Then
				' With flags (1,1,0) the two groups that have ar_coddb merge, so the ar_tipoopz
				' test is dropped.
				strSQL = strSQL & " AND ar_coddb is not  Null  "
			End If
			'Componenti di rilevanza e prodotti
			If nchkConsidera(0) = 0 And nchkConsidera(8) = 1 And nchkConsidera(1) = 1 Then
				' With flags (0,1,1) the filter keeps type 'O' articles with ar_coddb plus every
				' article without ar_coddb.
				strSQL = strSQL & " AND ((ar_coddb is not  Null and ar_tipoopz = 'O') OR (ar_coddb is Null) )  "
			End If
			'Materie Prime e Prodotti
			If nchkConsidera(0) = 1 And nchkConsidera(8) = 0 And nchkConsidera(1) = 1 Then
				' With flags (1,0,1) the filter keeps non-'O' articles with ar_coddb plus every
				' article without ar_coddb, which excludes only type 'O' articles that have
				' ar_coddb.
				strSQL = strSQL & " AND ((ar_coddb is not  Null and ar_tipoopz <> 'O') OR (ar_coddb is Null) )  "
			End If
			
		Catch ex As Exception
			Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))
		End Try
	End Sub
	
	''' <summary>
	''' This reads the same flags and has the same array-length requirement as SceglieArticoli. The
	''' difference is that the group tested with ar_tipoopz = 'O' is replaced by a condition that is
	''' always false, and the ar_tipoopz test is removed elsewhere. Queries using this filter
	''' therefore never load that group through it.
	''' </summary>
	Public Overridable Sub SceglieArticoli2(ByVal nchkConsidera() As Integer, ByRef strSQL As String)
		Try
			
			'Solo Materie Prime (A+B)
			If nchkConsidera(0) = 1 And nchkConsidera(8) = 0 And nchkConsidera(1) = 0 Then
				' Unlike SceglieArticoli, the (1,0,0) case does not exclude type 'O' articles, so
				' every article with ar_coddb passes.
				strSQL = strSQL & " AND ar_coddb IS NOT NULL "
			End If
			'Solo Prodotti
			If nchkConsidera(0) = 0 And nchkConsidera(8) = 0 And nchkConsidera(1) = 1 Then
				strSQL = strSQL & " AND ar_coddb is Null "
			End If
			'Solo componenti di rilevanza
			If nchkConsidera(0) = 0 And nchkConsidera(8) = 1 And nchkConsidera(1) = 0 Then
				' The condition 0 = 1 is always false. With flags (0,1,0), the statement inserts
				' no rows.
				strSQL = strSQL & " AND 0 = 1 "
			End If
			'Materie Prime e componenti di rilevanza
			If nchkConsidera(0) = 1 And nchkConsidera(8) = 1 And nchkConsidera(1) = 0 Then
				strSQL = strSQL & " AND ar_coddb is not  Null  "
			End If
			'Componenti di rilevanza e prodotti
			If nchkConsidera(0) = 0 And nchkConsidera(8) = 1 And nchkConsidera(1) = 1 Then
				' The false branch leaves only articles without ar_coddb. This is the same result
				' as the (0,0,1) case.
				strSQL = strSQL & " AND ((0 = 1) OR (ar_coddb is Null)) "
			End If
			'Materie Prime e Prodotti
			If nchkConsidera(0) = 1 And nchkConsidera(8) = 0 And nchkConsidera(1) = 1 Then
				' The condition 1 = 1 is always true, so with flags (1,0,1) every article passes
				' this filter.
				strSQL = strSQL & " AND 1 = 1 "
			End If
			
		Catch ex As Exception
			Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))
		End Try
	End Sub
	
	'*-------------------------------------------------------------------------------------------
	'* Procedure di creazione della tabella ZZDISPSCA
	'*-------------------------------------------------------------------------------------------
	Public Overridable Function CreaDispSca8_3(ByVal strDitta As String, ByVal bTcp As Boolean, Optional ByVal strDatElab As String = "", Optional ByVal nchkPrenotDisp As Integer = 0, Optional ByVal nchkConsidera() As Integer = Nothing) As Boolean
		'------------------------------------------------
		'-- Per ogni Articolo con gestione Commessa a fine fase
		'-- carica unicamente Fase Conto Terzi nella 
		'-- tabella ZZDISPSCA, in quanto il disponibile effettivo
		'-- è unicamente quello dei semilavorati sui fornitori
		'-- Quello realmente in azienda va considerato per
		'-- impedire chiusura dei lanci che MPS deve pianificare
		'------------------------------------------------
		Dim strSQL As String = ""
		Dim i As Integer
		i = 0
		
		Try
			'carica materiali di magazzino
			strSQL = " INSERT INTO zzdispsca (codditt, ttd_codart, ttd_codmaga, ttd_datcons, ttd_tipork, ttd_anno, ttd_serie, ttd_numord, ttd_riga, " & _
					" ttd_progrol, ttd_lotto, ttd_commeca, ttd_unmis, ttd_colli, ttd_quant, ttd_ump, ttd_subcommeca, ttd_codclie, ttd_progrfp, " & _
					"ttd_progrfs, ttd_tipo, ttd_faseterz)  SELECT " & CLN__STD.CStrSQL(strDitta) & ", lotcpro.lp_codart, lotcpro.lp_magaz, " & _
					CLN__STD.CDataSQL(strDatElab) & ", ' ', 0, ' ', 0, 0, 0, 0, lotcpro.lp_commeca, Min(artico.ar_unmis), "
			
			' This uses the same reserved-stock choice as CreaDispSca8_2, but the quantities are
			' summed because lotcpro rows are aggregated by the GROUP BY below.
			If nchkPrenotDisp = 1 Then
				strSQL = strSQL & "Sum(lotcpro.lp_esist), Sum(lotcpro.lp_esist), "
			Else
				strSQL = strSQL & "Sum(lotcpro.lp_esist - lotcpro.lp_prenot), Sum(lotcpro.lp_esist - lotcpro.lp_prenot), "
			End If
			
			' The unit of measure is wrapped in Min because ar_unmis is not a grouping column.
			' ttd_faseterz is always 0 for these articles.
			strSQL = strSQL & "Min(artico.ar_unmis), ' ', 0, 0, 0, 'A', 0 FROM artico INNER JOIN lotcpro ON artico.codditt = lotcpro.codditt AND artico.ar_codart = lotcpro.lp_codart  "
			' This selects job-managed articles (ar_gescomm = 'S') whose ar_gesfasi is exactly 'N'
			' and that have no size table.
			strSQL = strSQL & " WHERE artico.codditt = " & CLN__STD.CStrSQL(strDitta) & " AND ar_gesfasi = 'N' AND ar_gescomm = 'S' AND ar_codtagl = 0 "
			'Da Considerare 
			SceglieArticoli(nchkConsidera, strSQL)
			
			' The GROUP BY includes lp_fase even though it is not selected, so one row is produced
			' per article, warehouse, job and phase. There is no HAVING clause here, so groups
			' that sum to zero are still inserted. This text is appended last because
			' SceglieArticoli adds its conditions to the WHERE clause.
			strSQL = strSQL & "GROUP BY lp_codart, lp_magaz, lp_commeca, lp_fase"
			Me.Execute(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
			
			If bTcp Then
				'carica taglie // colori
				For i = 1 To 24
					' Each size slot gets its own grouped insert from lotcprotc. The job code is
					' taken from apt_commeca and ttd_faseterz is fixed at 0.
					strSQL = "INSERT INTO zzdispsca (codditt, ttd_codart, ttd_codmaga, ttd_datcons, ttd_tipork, ttd_anno, ttd_serie, ttd_numord, ttd_riga, " & _
							 "ttd_progrol, ttd_lotto, ttd_commeca, ttd_unmis, ttd_colli, ttd_quant, ttd_ump, ttd_subcommeca, ttd_codclie, ttd_progrfp, " & _
							 "ttd_progrfs, ttd_tipo, ttd_faseterz, ttd_tctaglia, ttd_tcindtagl) SELECT " & CLN__STD.CStrSQL(strDitta) & ", lotcprotc.apt_codart, lotcprotc.apt_magaz, " & _
							 CLN__STD.CDataSQL(strDatElab) & ", ' ', 0, ' ', 0, 0, 0, 0, lotcprotc.apt_commeca, Min(artico.ar_unmis), "
					
					If nchkPrenotDisp = 1 Then
						strSQL = strSQL & "Sum(lotcprotc.apt_esist" & Format(i, "00") & "), Sum(lotcprotc.apt_esist" & Format(i, "00") & "), "
					Else
						strSQL = strSQL & "Sum(lotcprotc.apt_esist" & Format(i, "00") & " - lotcprotc.apt_prenot" & Format(i, "00") & "), " & _
								"Sum(lotcprotc.apt_esist" & Format(i, "00") & " - lotcprotc.apt_prenot" & Format(i, "00") & "), "
					End If
					
					strSQL = strSQL & "Min(artico.ar_unmis), ' ', 0, 0, 0, 'A', 0 , "
					
					' The size description is wrapped in Min because it is not a grouping column,
					' while the slot index i is a constant.
					strSQL = strSQL & " min(tabtagl.tb_dest" & Format(i, "00") & ") , " & i & " "
					
					strSQL = strSQL & " FROM ( artico INNER JOIN" & _
							" lotcprotc ON artico.codditt = lotcprotc.codditt AND artico.ar_codart = lotcprotc.apt_codart" & _
							") inner join TABTAGL ON artico.codditt = tabtagl.codditt AND artico.ar_codtagl = tabtagl.tb_codtagl "
					
					strSQL = strSQL & " WHERE artico.codditt = " & CLN__STD.CStrSQL(strDitta) & " AND ar_gesfasi = 'N' AND ar_gescomm = 'S'  AND ar_codtagl <> 0 "
					'Da Considerare 
					SceglieArticoli(nchkConsidera, strSQL)
					
					' HAVING is appended after GROUP BY, so the zero test applies to the summed
					' quantity of the current slot rather than to individual stock rows.
					strSQL = strSQL & "GROUP BY apt_codart, apt_magaz, apt_commeca, apt_fase "
					
					If nchkPrenotDisp = 1 Then
						strSQL = strSQL & " HAVING Sum(lotcprotc.apt_esist" & Format(i, "00") & ") <> 0 "
					Else
						strSQL = strSQL & " HAVING Sum(lotcprotc.apt_esist" & Format(i, "00") & " - lotcprotc.apt_prenot" & Format(i, "00") & ") <> 0  "
					End If
					
					Me.Execute(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
				Next i
			End If
			
			Return True
			
		Catch ex As Exception
			Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))
		End Try
	End Function
	
	''' <summary>
	''' The work is split by phase: stock at the article's last phase (ar_ultfase = lp_fase) is
	''' filtered with SceglieArticoli, and stock at every other phase is filtered with
	''' SceglieArticoli2. The two inserts together cover all phases. The phase number is written to
	''' ttd_faseterz. Unlike CreaDispSca8_3, there is no test on ar_gescomm.
	''' </summary>
	Public Overridable Function CreaDispSca8_4(ByVal strDitta As String, ByVal bTcp As Boolean, Optional ByVal strDatElab As String = "", Optional ByVal nchkPrenotDisp As Integer = 0, Optional ByVal nchkConsidera() As Integer = Nothing) As Boolean
		'------------------------------------------------
		'-- Per ogni Articolo con gestione Commessa a fase
		'-- carica il Lotice che si trova all'ultima fase 
		'------------------------------------------------
		Dim strSQL As String = ""
		Dim i As Integer
		i = 0
		
		Try
			'carica componenti di magazzino
			strSQL = " INSERT INTO zzdispsca (codditt, ttd_codart, ttd_codmaga, ttd_datcons, ttd_tipork, ttd_anno, ttd_serie, ttd_numord, ttd_riga, " & _
					" ttd_progrol, ttd_lotto, ttd_commeca, ttd_unmis, ttd_colli, ttd_quant, ttd_ump, ttd_subcommeca, ttd_codclie, ttd_progrfp, " & _
					"ttd_progrfs, ttd_tipo, ttd_faseterz)  SELECT " & CLN__STD.CStrSQL(strDitta) & ", lotcpro.lp_codart, lotcpro.lp_magaz, " & _
					CLN__STD.CDataSQL(strDatElab) & ", ' ', 0, ' ', 0, 0, 0, 0, lotcpro.lp_commeca, Min(artico.ar_unmis), "
			
			If nchkPrenotDisp = 1 Then
				strSQL = strSQL & "Sum(lotcpro.lp_esist), Sum(lotcpro.lp_esist), "
			Else
				strSQL = strSQL & "Sum(lotcpro.lp_esist - lotcpro.lp_prenot), Sum(lotcpro.lp_esist - lotcpro.lp_prenot), "
			End If
			
			strSQL = strSQL & " Min(artico.ar_unmis), ' ', 0, 0, 0, 'A', lotcpro.lp_fase FROM artico INNER JOIN lotcpro ON artico.codditt = lotcpro.codditt AND artico.ar_codart = lotcpro.lp_codart "
			' This is the first of two complementary inserts and keeps only rows at the article's
			' last phase.
			strSQL = strSQL & " WHERE artico.codditt = " & CLN__STD.CStrSQL(strDitta) & " AND ar_gesfasi = 'S' AND ar_codtagl = 0  AND ar_ultfase = lp_fase "
			'Da Considerare 
			SceglieArticoli(nchkConsidera, strSQL)
			
			strSQL = strSQL & "GROUP BY lp_codart, lp_magaz, lp_commeca, lp_fase"
			Me.Execute(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
			
			'carica componenti di magazzino
			strSQL = " INSERT INTO zzdispsca (codditt, ttd_codart, ttd_codmaga, ttd_datcons, ttd_tipork, ttd_anno, ttd_serie, ttd_numord, ttd_riga, " & _
					" ttd_progrol, ttd_lotto, ttd_commeca, ttd_unmis, ttd_colli, ttd_quant, ttd_ump, ttd_subcommeca, ttd_codclie, ttd_progrfp, " & _
					"ttd_progrfs, ttd_tipo, ttd_faseterz)  SELECT " & CLN__STD.CStrSQL(strDitta) & ", lotcpro.lp_codart, lotcpro.lp_magaz, " & _
					CLN__STD.CDataSQL(strDatElab) & ", ' ', 0, ' ', 0, 0, 0, 0, lotcpro.lp_commeca, Min(artico.ar_unmis), "
			
			If nchkPrenotDisp = 1 Then
				strSQL = strSQL & "Sum(lotcpro.lp_esist), Sum(lotcpro.lp_esist), "
			Else
				strSQL = strSQL & "Sum(lotcpro.lp_esist - lotcpro.lp_prenot), Sum(lotcpro.lp_esist - lotcpro.lp_prenot), "
			End If
			
			strSQL = strSQL & " Min(artico.ar_unmis), ' ', 0, 0, 0, 'A', lotcpro.lp_fase FROM artico INNER JOIN lotcpro ON artico.codditt = lotcpro.codditt AND artico.ar_codart = lotcpro.lp_codart "
			' The condition ar_ultfase <> lp_fase takes every other phase. The SceglieArticoli2
			' filter then decides which article groups contribute those rows. For example, flags
			' (0,1,0) load nothing here.
			strSQL = strSQL & " WHERE artico.codditt = " & CLN__STD.CStrSQL(strDitta) & " AND ar_gesfasi = 'S' AND ar_codtagl = 0  AND ar_ultfase <> lp_fase "
			'Da Considerare 
			SceglieArticoli2(nchkConsidera, strSQL)
			
			strSQL = strSQL & "GROUP BY lp_codart, lp_magaz, lp_commeca, lp_fase"
			Me.Execute(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
			
			' Each size slot runs two inserts, one for the last phase and one for the other
			' phases, which makes 48 executions when bTcp is True.
			If bTcp Then
				'carica taglie // colori
				For i = 1 To 24
					strSQL = " INSERT INTO zzdispsca (codditt, ttd_codart, ttd_codmaga, ttd_datcons, ttd_tipork, ttd_anno, ttd_serie, ttd_numord, ttd_riga, " & _
							" ttd_progrol, ttd_lotto, ttd_commeca, ttd_unmis, ttd_colli, ttd_quant, ttd_ump, ttd_subcommeca, ttd_codclie, ttd_progrfp, " & _
							"ttd_progrfs, ttd_tipo, ttd_faseterz, ttd_tctaglia, ttd_tcindtagl)  SELECT " & CLN__STD.CStrSQL(strDitta) & ", lotcprotc.apt_codart, lotcprotc.apt_magaz, " & _
							CLN__STD.CDataSQL(strDatElab) & ", ' ', 0, ' ', 0, 0, 0, 0, lotcprotc.apt_commeca, Min(artico.ar_unmis), "
					
					If nchkPrenotDisp = 1 Then
						strSQL = strSQL & "Sum(lotcprotc.apt_esist" & Format(i, "00") & "), Sum(lotcprotc.apt_esist" & Format(i, "00") & "), "
					Else
						strSQL = strSQL & "Sum(lotcprotc.apt_esist" & Format(i, "00") & " - lotcprotc.apt_prenot" & Format(i, "00") & "), " & _
								"Sum(lotcprotc.apt_esist" & Format(i, "00") & " - lotcprotc.apt_prenot" & Format(i, "00") & "), "
					End If
					
					strSQL = strSQL & "Min(artico.ar_unmis), ' ', 0, 0, 0, 'A', lotcprotc.apt_fase , "
					
					strSQL = strSQL & " min(tabtagl.tb_dest" & Format(i, "00") & ") , " & i & " "
					
					strSQL = strSQL & " FROM (artico INNER JOIN" & _
							" lotcprotc ON artico.codditt = lotcprotc.codditt AND artico.ar_codart = lotcprotc.apt_codart "
					strSQL = strSQL & " ) inner join TABTAGL on artico.codditt = tabtagl.codditt AND artico.ar_codtagl = tabtagl.tb_codtagl "
					' For sized articles at their last phase, SceglieArticoli is applied, matching
					' the non-sized insert above.
					strSQL = strSQL & " WHERE artico.codditt = " & CLN__STD.CStrSQL(strDitta) & " AND ar_gesfasi = 'S' AND ar_codtagl <> 0  AND ar_ultfase = apt_fase "
					
					'Da Considerare 
					SceglieArticoli(nchkConsidera, strSQL)
					
					strSQL = strSQL & "GROUP BY apt_codart, apt_magaz, apt_commeca, apt_fase"
					' Slots whose summed quantity is zero are skipped for this phase group.
					If nchkPrenotDisp = 1 Then
						strSQL = strSQL & " HAVING Sum(lotcprotc.apt_esist" & Format(i, "00") & ") <> 0 "
					Else
						strSQL = strSQL & " HAVING Sum(lotcprotc.apt_esist" & Format(i, "00") & " - lotcprotc.apt_prenot" & Format(i, "00") & ") <> 0  "
					End If
					
					Me.Execute(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
					
					' The statement is rebuilt for the non-last phases of the same size slot. It
					' mirrors the insert above except for the phase test and the filter routine.
					strSQL = " INSERT INTO zzdispsca (codditt, ttd_codart, ttd_codmaga, ttd_datcons, ttd_tipork, ttd_anno, ttd_serie, ttd_numord, ttd_riga, " & _
							" ttd_progrol, ttd_lotto, ttd_commeca, ttd_unmis, ttd_colli, ttd_quant, ttd_ump, ttd_subcommeca, ttd_codclie, ttd_progrfp, " & _
							"ttd_progrfs, ttd_tipo, ttd_faseterz, ttd_tctaglia, ttd_tcindtagl)  SELECT " & CLN__STD.CStrSQL(strDitta) & ", lotcprotc.apt_codart, lotcprotc.apt_magaz, " & _
							CLN__STD.CDataSQL(strDatElab) & ", ' ', 0, ' ', 0, 0, 0, 0, lotcprotc.apt_commeca, Min(artico.ar_unmis), "
					
					If nchkPrenotDisp = 1 Then
						strSQL = strSQL & "Sum(lotcprotc.apt_esist" & Format(i, "00") & "), Sum(lotcprotc.apt_esist" & Format(i, "00") & "), "
					Else
						strSQL = strSQL & "Sum(lotcprotc.apt_esist" & Format(i, "00") & " - lotcprotc.apt_prenot" & Format(i, "00") & "), " & _
								"Sum(lotcprotc.apt_esist" & Format(i, "00") & " - lotcprotc.apt_prenot" & Format(i, "00") & "), "
					End If
					
					strSQL = strSQL & "Min(artico.ar_unmis), ' ', 0, 0, 0, 'A', lotcprotc.apt_fase , "
					
					strSQL = strSQL & " min(tabtagl.tb_dest" & Format(i, "00") & ") , " & i & " "
					
					strSQL = strSQL & " FROM (artico INNER JOIN" & _
							" lotcprotc ON artico.codditt = lotcprotc.codditt AND artico.ar_codart = lotcprotc.apt_codart "
					strSQL = strSQL & " ) inner join TABTAGL on artico.codditt = tabtagl.codditt AND artico.ar_codtagl = tabtagl.tb_codtagl "
					' This takes the complementary phase condition, so no group is loaded by both
					' sized inserts for the same slot.
					strSQL = strSQL & " WHERE artico.codditt = " & CLN__STD.CStrSQL(strDitta) & " AND ar_gesfasi = 'S' AND ar_codtagl <> 0  AND ar_ultfase <> apt_fase "
					
					'Da Considerare 
					SceglieArticoli2(nchkConsidera, strSQL)
					
					strSQL = strSQL & "GROUP BY apt_codart, apt_magaz, apt_commeca, apt_fase"
					If nchkPrenotDisp = 1 Then
						strSQL = strSQL & " HAVING Sum(lotcprotc.apt_esist" & Format(i, "00") & ") <> 0 "
					Else
						strSQL = strSQL & " HAVING Sum(lotcprotc.apt_esist" & Format(i, "00") & " - lotcprotc.apt_prenot" & Format(i, "00") & ") <> 0  "
					End If
					
					Me.Execute(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
				Next i
			End If
			
			' True is reached only after all two, or 2 + 48, statements have run without error.
			Return True
			
		Catch ex As Exception
			Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))
		End Try
	End Function
	
End Class
