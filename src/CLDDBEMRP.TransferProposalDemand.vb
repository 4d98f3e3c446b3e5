' Fills the zzdomind work table for the company in strDitta by running SQL on the company database
' (DBAZI). CreaDomind8_14 copies transfer proposals from ordlist into zzdomind for MRP articles
' without sizes. CreaDomind8_13 updates zzdomind rows of type 'Y' that have tti_progrol above
' zero. Both return True on success; any error is rethrown as SOLNONEXException built by GestError
' with the SQL text.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD
Imports SytaVan.CLE__LOGFILE
Imports SytaVan.CLE__PATH
Imports SytaVan.CLE__STDPATH
Imports SytaVan.CLE__APP
Imports SytaVan.CLE__ONLINEENGINE

Partial Public Class CLDDBEMRP
	Inherits CLDDBTRDB
	
	Public Overridable Function CreaDomind8_13(ByVal strDitta As String) As Boolean
		Dim strSQL As String = ""
		
		Try
			'PER OGNI RIGA DI ZZDOMIND CON TTI_TIPORK = 'Y' E TTI_PROGROL > 0,
			'LEGGO LA FASE MINIMA DELLE RIGHE DI ZZATTIVIT CON AT_PROGR = ZZDOMIND.TTI_FASE2,
			'E LA SALVO IN TTI_FASE1 DI ZZDOMIND.
			strSQL = " UPDATE zzdomind SET zzdomind.tti_fase1 = " & _
					 "ISNULL((SELECT Min(zzattivit.at_fase) FROM zzattivit " & _
					 "WHERE codditt = " & CStrSQL(strDitta) & " AND zzattivit.at_progr = zzdomind.tti_fase2) ,0)" & _
					 " WHERE codditt = " & CStrSQL(strDitta) & _
					 " AND zzdomind.tti_tipork = 'Y'" & _
					 " AND zzdomind.tti_progrol > 0"
			' ISNULL turns a missing match into 0, so a row whose tti_fase2 has no zzattivit row
			' gets tti_fase1 = 0 instead of NULL.
			Execute(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
			
			Return True
		Catch ex As Exception
			' The function never returns False; callers see failure only as this exception.
			Throw New SOLNONEXException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
		End Try
	End Function
	
	
	''' <summary>
	''' nchkProptra needs at least two elements; lRow is a running total kept across calls.
	''' </summary>
	Public Overridable Function CreaDomind8_14(ByVal strDitta As String, ByVal bTcp As Boolean, ByVal lCommecain As Integer, ByVal lCommecafi As Integer, ByVal bFiltroCommessaSuFabSec As Boolean, ByVal nchkProptra() As Integer, ByRef lRow As Integer) As Boolean
		' Crea righe tti per PT
		Dim strSQL As String = ""
		
		Try
			
			'Proposte di trasferimento (ordlist, ol_tipork 'X') su articoli senza taglie
			strSQL = " INSERT INTO zzdomind" & _
					 " (codditt, tti_codart, tti_codmaga, tti_datcons, tti_tipork," & _
					 " tti_anno, tti_serie, tti_numord, tti_riga," & _
					 " tti_progrlp, tti_progrpv," & _
					 " tti_coddb, tti_tipoopz, tti_unmis, tti_ump, tti_colli, tti_quant," & _
					 " tti_commeca, tti_subcommeca, tti_lotto, tti_codclie, tti_datord," & _
					 " tti_descr1, tti_misura1, tti_misura2, tti_misura3, tti_progrol, tti_faseterz)" & _
					 " SELECT " & CStrSQL(strDitta) & _
					 ", ordlist.ol_codart, ordlist.ol_magaz, ordlist.ol_datcons," & _
					 " ordlist.ol_tipork, 0, ' ', 0, 0," & _
					 " 0, 0, ordlist.ol_codart, ar_tipoopz," & _
					 " ordlist.ol_unmis, ordlist.ol_ump, ordlist.ol_colli, ordlist.ol_quant," & _
					 " ordlist.ol_commeca, ordlist.ol_subcommeca, 0, ordlist.ol_codclie, ordlist.ol_datord," & _
					 " anagra.an_descr1, ordlist.ol_misura1, ordlist.ol_misura2, ordlist.ol_misura3, ordlist.ol_progr, ordlist.ol_fase" & _
					 " FROM (ordlist INNER JOIN artico ON ordlist.codditt = artico.codditt" & _
					 " AND ordlist.ol_codart = artico.ar_codart)" & _
					 " LEFT JOIN anagra ON ordlist.codditt = anagra.codditt" & _
					 " AND ordlist.ol_conto = anagra.an_conto" & _
					 " WHERE ordlist.codditt = " & CStrSQL(strDitta) & _
					 " AND ar_consmrp = 'S'" & _
					 " AND ol_tipork = 'X'" & _
					 " AND ar_codtagl = 0"
			
			'Filtro su Proposte/Impegni
			If nchkProptra(0) = 1 And nchkProptra(1) = 0 Then strSQL = strSQL & " AND (ordlist.ol_stato = 'S' OR ordlist.ol_stato = 'P' OR ordlist.ol_stato = 'Q' OR ordlist.ol_stato = 'R')"
			' The two checkboxes combine as follows: 1/0 keeps only states S, P, Q and R; 0/1
			' keeps only blank state; 1/1 excludes state 'T'; 0/0 adds no status filter, so every
			' state, including 'T', is copied.
			If nchkProptra(0) = 0 And nchkProptra(1) = 1 Then strSQL = strSQL & " AND ordlist.ol_stato = ' '"
			If nchkProptra(0) = 1 And nchkProptra(1) = 1 Then strSQL = strSQL & " AND ordlist.ol_stato <> 'T'"
			
			If bFiltroCommessaSuFabSec Then
				' The bounds are inclusive; for example, 100 and 200 keep the jobs numbered 100
				' through 200.
				strSQL = strSQL & " AND (ordlist.ol_commeca BETWEEN " & lCommecain & " AND " & lCommecafi & ") "
			End If
			
			' Adds Execute's return value to the caller's lRow instead of replacing it.
			lRow = lRow + Execute(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
			
			Return True
		Catch ex As Exception
			Throw New SOLNONEXException(GestError(ex, Me, strSQL, oApp.InfoError, "", False))
		End Try
	End Function
End Class
