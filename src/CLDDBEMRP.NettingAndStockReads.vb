' Data-access routines of the MRP class that prune, count, read and update the work tables
' zzdomind, zzfabpri, zzfabsec, zzassdisp and zzdispsca for one company code. Each method builds
' one or more SQL statements by concatenation, quoting text with CStrSQL and dates with CDataSQL,
' and runs them on the DBAZI connection through Execute or OpenRecordset. Results come back as
' True, a Decimal, or through ByRef counts and DataTables. No state is kept between calls, so the
' caller sets the order. A typical order is to count and read zzfabsec rows, then read and assign
' zzdispsca availability, then zero rows that are covered. Any exception is rethrown as
' NTSException carrying the last SQL text built.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient

Partial Public Class CLDDBEMRP
	Inherits CLDDBTRDB
	
	''' <summary>
	''' Removes requirement rows whose article and phase are listed in zzllcnew at low-level code
	''' nLLC but have no ttstlocs row for instance lIITTstlocs. A ttstlocs row matches when
	''' tt_codart equals the article, tt_lotto equals the phase and tt_magaz equals nLLC.
	''' </summary>
	Public Overridable Function EliminaFabbDaEscludere2(ByVal strDitta As String, ByVal nLLC As Integer, ByVal lCurliv As Integer, ByVal lIITTstlocs As Integer, ByVal bTrattaZZAssDisp As Boolean) As Boolean
		Dim strSQL As String = ""
		Try
			' Uses the SQL Server DELETE ... FROM ... JOIN form, so only rows of the first table
			' are deleted and zzllcnew acts purely as a filter.
			strSQL = " DELETE FROM zzdomind FROM zzdomind INNER JOIN zzllcnew ON zzdomind.codditt = zzllcnew.codditt AND zzdomind.tti_codart = zzllcnew.zln_codart AND zzdomind.tti_faseterz = zzllcnew.zln_fase WHERE zzllcnew.codditt = " & CLN__STD.CStrSQL(strDitta) & " AND zzllcnew.zln_llcode = " & nLLC & " AND NOT EXISTS (SELECT tt_codart FROM ttstlocs WHERE ttstlocs.codditt = " & CLN__STD.CStrSQL(strDitta) & " AND instid = " & lIITTstlocs & " AND zzdomind.tti_codart = ttstlocs.tt_codart AND zzdomind.tti_faseterz = ttstlocs.tt_lotto AND ttstlocs.tt_magaz = " & nLLC & ")"
			Execute(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
			strSQL = " DELETE FROM zzfabpri FROM zzfabpri INNER JOIN zzllcnew ON zzfabpri.codditt = zzllcnew.codditt AND zzfabpri.ttl_codart = zzllcnew.zln_codart AND zzfabpri.ttl_faseterz = zzllcnew.zln_fase WHERE zzllcnew.codditt = " & CLN__STD.CStrSQL(strDitta) & " AND zzllcnew.zln_llcode = " & nLLC & " AND NOT EXISTS (SELECT tt_codart FROM ttstlocs WHERE ttstlocs.codditt = " & CLN__STD.CStrSQL(strDitta) & " AND instid = " & lIITTstlocs & " AND zzfabpri.ttl_codart = ttstlocs.tt_codart AND zzfabpri.ttl_faseterz = ttstlocs.tt_lotto AND ttstlocs.tt_magaz = " & nLLC & ")"
			Execute(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
			strSQL = " DELETE FROM zzfabsec FROM zzfabsec INNER JOIN zzllcnew ON zzfabsec.codditt = zzllcnew.codditt AND zzfabsec.ttn_codart = zzllcnew.zln_codart AND zzfabsec.ttn_faseterz = zzllcnew.zln_fase WHERE zzllcnew.codditt = " & CLN__STD.CStrSQL(strDitta) & " AND zzllcnew.zln_llcode = " & nLLC & " AND NOT EXISTS (SELECT tt_codart FROM ttstlocs WHERE ttstlocs.codditt = " & CLN__STD.CStrSQL(strDitta) & " AND instid = " & lIITTstlocs & " AND zzfabsec.ttn_codart = ttstlocs.tt_codart AND zzfabsec.ttn_faseterz = ttstlocs.tt_lotto AND ttstlocs.tt_magaz = " & nLLC & ")"
			Execute(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
			' zzassdisp is pruned only on request. Its phase column is tta_fase rather than the
			' *_faseterz used by the other three tables.
			If bTrattaZZAssDisp = True Then
				strSQL = " DELETE FROM zzassdisp FROM zzassdisp INNER JOIN zzllcnew ON zzassdisp.codditt = zzllcnew.codditt AND zzassdisp.tta_codart = zzllcnew.zln_codart AND zzassdisp.tta_fase = zzllcnew.zln_fase WHERE zzllcnew.codditt = " & CLN__STD.CStrSQL(strDitta) & " AND zzllcnew.zln_llcode = " & nLLC & " AND NOT EXISTS (SELECT tt_codart FROM ttstlocs WHERE ttstlocs.codditt = " & CLN__STD.CStrSQL(strDitta) & " AND instid = " & lIITTstlocs & " AND zzassdisp.tta_codart = ttstlocs.tt_codart AND zzassdisp.tta_fase = ttstlocs.tt_lotto AND ttstlocs.tt_magaz = " & nLLC & ")"
				Execute(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
			End If
			
			Return True
		Catch ex As Exception
			' strSQL is overwritten before each Execute, so the error report names the statement
			' that was running when the failure happened.
			Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))
		End Try
	End Function
	
	''' <summary>
	''' Does nothing and returns True unless bNuovaGestROP is True. The steps below must run in this
	''' order, because each one relies on the flags or zeros set by the previous step.
	''' </summary>
	Public Overridable Function EliminaFabbisogniImpliciti(ByVal strDitta As String, ByVal nFascialiv As Integer, ByVal bNuovaGestROP As Boolean) As Boolean
		Dim strSQL As String = ""
		Dim rsTemp As New DataTable
		Dim i As Integer
		Dim dr As DataRow
		Try
			If bNuovaGestROP = True Then
				' Picks rows with ttn_totgg = 1 that have no link: order number, lp, pv, ol and
				' task are all zero. Their key is used below to flag the linked rows of the same
				' requirement.
				strSQL = " SELECT ttn_codart, ttn_codmaga, ttn_faseterz, ttn_commeca " & _
						 " FROM zzfabsec" & _
						 " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
						 " AND ttn_numord = 0 AND ttn_progrlp = 0 AND ttn_progrpv = 0 AND ttn_progrol = 0 AND ttn_taskid = 0 AND ttn_totgg = 1"
				
				rsTemp = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
				If rsTemp.Rows.Count > 0 Then
					For i = 0 To rsTemp.Rows.Count - 1 Step 1
						dr = rsTemp.Rows(i)
						' Sets ttn_totgg = 1 on every row with the same article, warehouse, phase
						' and commessa that has at least one nonzero link. Duplicate keys in
						' rsTemp just repeat an identical update.
						strSQL = " UPDATE zzfabsec SET ttn_totgg = 1 " & _
								 " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
								 " AND ttn_codart = " & CLN__STD.CStrSQL(dr("ttn_codart")) & _
								 " AND ttn_codmaga = " & CLN__STD.NTSCInt(dr("ttn_codmaga")) & _
								 " AND ttn_faseterz = " & CLN__STD.NTSCInt(dr("ttn_faseterz")) & _
								 " AND ttn_commeca = " & CLN__STD.NTSCInt(dr("ttn_commeca")) & _
								 " AND Not( ttn_numord = 0 AND ttn_progrlp = 0 AND ttn_progrpv = 0 AND ttn_progrol = 0 AND ttn_taskid = 0)"
						Execute(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
						dr = Nothing
					Next
				End If
				rsTemp.Clear()
				rsTemp.Dispose()
				' Drops rows with zero quantity, for example those zeroed by
				' CreaNetFabSecOrdImp_2_1.
				strSQL = " DELETE FROM zzfabsec WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & " AND ttn_quant = 0"
				Execute(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
				' Clearing ttn_progrpv on unflagged rows lets the next delete test only the
				' remaining links for those rows.
				strSQL = " UPDATE zzfabsec SET ttn_progrpv = 0 WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & " AND ttn_totgg = 0"
				Execute(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
				' Deletes unlinked level-0 rows of band nFascialiv with ttn_totgg 0 when a linked
				' row T1 exists for the same article and phase. T1 counts as linked when any of
				' ttn_liv, numord, progrlp, progrol or taskid is nonzero. The parent warehouse is
				' compared with T1.ttn_codmagapadr when T1.ttn_ultmagapadr < 1, and with
				' T1.ttn_ultmagapadr otherwise. Example: T1 with ultmagapadr 0 and codmagapadr 2
				' matches rows whose codmagapadr is 2; T1 with ultmagapadr 5 matches rows whose
				' codmagapadr is 5.
				strSQL = " DELETE FROM zzfabsec WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & " AND ttn_liv = 0 AND ttn_numord = 0 AND ttn_progrlp = 0 AND ttn_progrpv = 0 AND ttn_progrol = 0 AND ttn_taskid = 0 AND ttn_fascialiv = " & nFascialiv & " AND ttn_totgg = 0 AND EXISTS (SELECT T1.ttn_progr FROM zzfabsec AS T1 WHERE T1.codditt = " & CLN__STD.CStrSQL(strDitta) & " AND T1.ttn_codart = zzfabsec.ttn_codart AND T1.ttn_faseterz = zzfabsec.ttn_faseterz AND ((zzfabsec.ttn_codmagapadr = T1.ttn_codmagapadr AND T1.ttn_ultmagapadr < 1) OR (zzfabsec.ttn_codmagapadr = T1.ttn_ultmagapadr AND T1.ttn_ultmagapadr >= 1)) AND NOT (T1.ttn_liv = 0 AND T1.ttn_numord = 0 AND T1.ttn_progrlp = 0 AND T1.ttn_progrol = 0 AND T1.ttn_taskid = 0)) "
				Execute(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
			End If
			
			Return True
		Catch ex As Exception
			Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))
		End Try
	End Function
	
	''' <summary>
	''' Counts positive level-0 requirements of band nFascialiv tied to an order commessa
	''' (ttn_commecaord &gt; 0) for articles with ar_gescomm = 'O'. The count is returned in
	''' lMaxFabAnte.
	''' </summary>
	Public Overridable Function CreaNetFabSecOrdImp_1(ByVal strDitta As String, ByVal nFascialiv As Integer, ByVal strX As String, ByRef lMaxFabAnte As Integer) As Boolean
		Dim strSQL As String = ""
		Dim rsTemp As New DataTable
		Try
			' strX is appended raw to the WHERE clause, so it must be empty or a SQL fragment
			' starting with a connective such as " AND ...".
			strSQL = " SELECT count(*) As Totale " & _
					 " FROM zzfabsec INNER JOIN artico ON zzfabsec.codditt = artico.codditt AND zzfabsec.ttn_codart = artico.ar_codart " & _
					 " WHERE zzfabsec.codditt = " & CLN__STD.CStrSQL(strDitta) & _
					 " AND ttn_quant > 0 AND ttn_fascialiv = " & nFascialiv & "  AND ttn_liv = 0 AND ttn_commecaord > 0 AND ar_gescomm = 'O'" & strX
			
			rsTemp = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
			If rsTemp.Rows.Count > 0 Then
				lMaxFabAnte = CLN__STD.NTSCInt(rsTemp.Rows(0)("totale"))
			Else
				lMaxFabAnte = 0
			End If
			rsTemp.Clear()
			rsTemp.Dispose()
			Return True
		Catch ex As Exception
			Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))
		End Try
	End Function
	
	''' <summary>
	''' Returns the same rows that CreaNetFabSecOrdImp_1 counts, with article and warehouse settings
	''' added. Articles with ar_gesfasi = 'N' join artmaga on article and warehouse. Articles with
	''' ar_gesfasi = 'S' need an artfasi row for the phase and join artmaga on the phase too. Rows
	''' with any other ar_gesfasi value are counted there but not returned here.
	''' </summary>
	Public Overridable Function CreaNetFabSecOrdImp_2(ByVal strDitta As String, ByVal nFascialiv As Integer, ByVal strX As String, ByRef dttTmp As DataTable) As Boolean
		Dim strSQL As String = ""
		Try
			' artmaga is LEFT JOINed, so a row with no warehouse record is still returned, with
			' null am_perragg and am_ggragg.
			strSQL = " SELECT zzfabsec.*, ar_rrfence, ar_fcorrlt, ar_gescomm, ar_gesfasi, ar_ggant, ar_codvar1, ar_codtagl, ar_perragg, ar_ggragg, am_perragg, am_ggragg " & _
					 " FROM (zzfabsec INNER JOIN artico ON zzfabsec.codditt = artico.codditt AND zzfabsec.ttn_codart = artico.ar_codart) LEFT JOIN artmaga ON zzfabsec.codditt = artmaga.codditt AND zzfabsec.ttn_codart = artmaga.am_codart AND zzfabsec.ttn_codmaga = artmaga.am_codmaga" & _
					 " WHERE zzfabsec.codditt = " & CLN__STD.CStrSQL(strDitta) & _
					 " AND ttn_quant > 0 AND ttn_fascialiv = " & nFascialiv & " AND ttn_liv = 0 AND ttn_commecaord > 0 AND ar_gescomm = 'O'" & strX & " AND ar_gesfasi = 'N' " & _
					 " UNION " & _
					 " SELECT zzfabsec.*, ar_rrfence, ar_fcorrlt, ar_gescomm, ar_gesfasi, ar_ggant, ar_codvar1, ar_codtagl, ar_perragg, ar_ggragg, am_perragg, am_ggragg " & _
					 " FROM ((zzfabsec INNER JOIN artico ON zzfabsec.codditt = artico.codditt AND zzfabsec.ttn_codart = artico.ar_codart) INNER JOIN artfasi ON zzfabsec.codditt = artfasi.codditt AND zzfabsec.ttn_codart = artfasi.af_codart AND zzfabsec.ttn_faseterz = artfasi.af_fase) LEFT JOIN artmaga ON zzfabsec.codditt = artmaga.codditt AND zzfabsec.ttn_codart = artmaga.am_codart AND zzfabsec.ttn_faseterz = artmaga.am_fase AND zzfabsec.ttn_codmaga = artmaga.am_codmaga" & _
					 " WHERE zzfabsec.codditt = " & CLN__STD.CStrSQL(strDitta) & _
					 " AND ttn_quant > 0 AND ttn_fascialiv = " & nFascialiv & " AND ttn_liv = 0 AND ttn_commecaord > 0 AND ar_gescomm = 'O'" & strX & " AND ar_gesfasi = 'S' " & _
					 " ORDER BY ttn_codart, ttn_faseterz, ttn_tcindtagl, ttn_datcons, ttn_magnorm, ttn_codmaga, ttn_ultmaga, ttn_commecaord, " & _
					 " ttn_unmis, ttn_ump, ttn_misura1, ttn_misura2, ttn_misura3, ttn_codpadref, ttn_magroot, ttn_taskid"
			
			dttTmp = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
			Return True
		Catch ex As Exception
			Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))
		End Try
	End Function
	
	''' <summary>
	''' Zeroes the quantity of the single zzfabsec row ttn_progr = nProgr. The row then drops out of
	''' every ttn_quant &gt; 0 count and read in this class.
	''' </summary>
	Public Overridable Function CreaNetFabSecOrdImp_2_1(ByVal strDitta As String, ByVal nProgr As Integer) As Boolean
		Dim strSQL As String = ""
		Try
			strSQL = " UPDATE zzfabsec " & _
					 " SET ttn_quant = 0 " & _
					 " WHERE zzfabsec.codditt = " & CLN__STD.CStrSQL(strDitta) & _
					 " AND ttn_progr = " & nProgr
			Execute(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
			
			Return True
		Catch ex As Exception
			Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))
		End Try
	End Function
	
	''' <summary>
	''' Gives back all assigned availability for articles with ar_gescomm = 'O'. For example,
	''' ttd_quant 4 and ttd_quantass 6 become 10 and 0. Both SET expressions read the values from
	''' before the update, so their order does not matter.
	''' </summary>
	Public Overridable Function CreaNetFabSecOrdImp2_1(ByVal strDitta As String) As Boolean
		Dim strSQL As String = ""
		Try
			strSQL = " UPDATE zzdispsca " & _
					 " SET ttd_quant = ttd_quant + ttd_quantass, ttd_quantass = 0 " & _
					 " FROM zzdispsca INNER JOIN artico ON zzdispsca.codditt = artico.codditt AND zzdispsca.ttd_codart = artico.ar_codart " & _
					 " WHERE zzdispsca.codditt = " & CLN__STD.CStrSQL(strDitta) & " AND ar_gescomm = 'O' AND ttd_quantass <> 0"
			Execute(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
			Return True
		Catch ex As Exception
			Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))
		End Try
	End Function
	
	''' <summary>
	''' Counts the positive-quantity zzfabsec rows of band nFascialiv with no article filter, and
	''' returns the count in lMaxFab. It returns 0 if the query yields no row.
	''' </summary>
	Public Overridable Function ContaZZFabSec(ByVal strDitta As String, ByVal nFascialiv As Integer, ByRef lMaxFab As Integer) As Boolean
		Dim strSQL As String = ""
		Dim rsTemp As New DataTable
		Try
			strSQL = " SELECT Count(*) As Totale FROM zzfabsec " & _
					 " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
					 " AND ttn_quant > 0 AND ttn_fascialiv = " & nFascialiv
			
			rsTemp = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
			If rsTemp.Rows.Count > 0 Then
				lMaxFab = CLN__STD.NTSCInt(rsTemp.Rows(0)("totale"))
			Else
				lMaxFab = 0
			End If
			rsTemp.Clear()
			rsTemp.Dispose()
			Return True
		Catch ex As Exception
			Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))
		End Try
	End Function
	
	Public Overridable Function LeggiEsistenza8OrdImp(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer, ByVal nIndiceTaglia As Integer, ByVal nCodmaga As Integer, ByVal dtDataCons As Date, ByVal lCommeca As Integer, ByRef dttTmp As DataTable) As Boolean
		Dim strSQL As String = ""
		Try
			' The procedure takes its arguments by position in this order: company, article,
			' warehouse, date, commessa, phase, size index. This differs from the method's
			' parameter order.
			strSQL = "bussp_bsdbemrp_LeggiEsistenzaOrdImp " & CLN__STD.CStrSQL(strDitta) & ", " & CLN__STD.CStrSQL(strCodart) & ", " & nCodmaga & ", " & CLN__STD.CDataSQL(dtDataCons) & ", " & lCommeca & ", " & nFase & ", " & nIndiceTaglia
			dttTmp = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
			Return True
		Catch ex As Exception
			Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))
		End Try
	End Function
	
	''' <summary>
	''' Reads the availability rows for one article, warehouse, order commessa, phase and size index
	''' with delivery date up to dtDataRicerca. They are sorted by ttd_datcons, earliest first, so
	''' the caller can assign the oldest stock first.
	''' </summary>
	Public Overridable Function LeggiEsistenza8OrdImpAssegna(ByVal strDitta As String, ByVal strCodart As String, ByVal nCodMaga As Integer, ByVal dtDataRicerca As Date, ByVal lCommeca As Integer, ByVal nFase As Integer, ByVal nIndiceTaglia As Integer, ByRef dttTmp As DataTable) As Boolean
		Dim strSQL As String = ""
		Try
			strSQL = " SELECT ttd_progr, ttd_tipo, ttd_quant, ttd_quantass " & _
					 " FROM zzdispsca" & _
					 " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
					 " AND ttd_codart = " & CLN__STD.CStrSQL(strCodart) & _
					 " AND ttd_codmaga = " & nCodMaga & _
					 " AND ttd_datcons <= " & CLN__STD.CDataSQL(dtDataRicerca) & _
					 " AND ttd_commecaord = " & lCommeca & _
					 " AND ttd_faseterz = " & nFase & _
					 " AND ttd_tcindtagl = " & nIndiceTaglia & _
					 " ORDER BY ttd_datcons"
			dttTmp = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
			Return True
		Catch ex As Exception
			Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))
		End Try
	End Function
	
	Public Overridable Function LeggiEsistenza8OrdImpAssegna_1(ByVal strDitta As String, ByVal dQuantAss As Decimal, ByVal dQuantParte As Decimal, ByVal dQuant As Decimal, ByVal nProgr As Integer) As Boolean
		Dim strSQL As String = ""
		Try
			' Both values are rounded to 3 decimals. dQuantAss and dQuant must be the row's
			' current values. Example: quantass 2, quant 10 and a part of 3 give quantass 5 and
			' quant 7.
			strSQL = " UPDATE zzdispsca " & _
					 " SET ttd_quantass = " & CLN__STD.CDblSQL(CLN__STD.ArrDbl(dQuantAss + dQuantParte, 3)) & " , ttd_quant = " & CLN__STD.CDblSQL(CLN__STD.ArrDbl(dQuant - dQuantParte, 3)) & " " & _
					 " WHERE ttd_progr =  " & nProgr
			Execute(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
			Return True
		Catch ex As Exception
			Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))
		End Try
	End Function
	
	Public Overridable Function LeggiEsistenza8(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer, ByVal nIndiceTaglia As Integer, ByVal nCodmaga As Integer, ByVal dtDataCons As Date, ByVal lCommeca As Integer, ByRef dttTmp As DataTable) As Boolean
		Dim strSQL As String = ""
		Try
			' Uses the same argument order as LeggiEsistenza8OrdImp but calls a different stored
			' procedure.
			strSQL = "bussp_bsdbemrp_LeggiEsistenza " & CLN__STD.CStrSQL(strDitta) & ", " & CLN__STD.CStrSQL(strCodart) & ", " & nCodmaga & ", " & CLN__STD.CDataSQL(dtDataCons) & ", " & lCommeca & ", " & nFase & ", " & nIndiceTaglia
			dttTmp = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
			Return True
		Catch ex As Exception
			Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))
		End Try
	End Function
	
	''' <summary>
	''' Returns the total ttd_quant for type codes A to G and '$', filtered on ttd_commeca rather
	''' than ttd_commecaord. Every GROUP BY column is fixed by the WHERE clause, so the query
	''' returns at most one row, and the result is 0 when there is none.
	''' </summary>
	Public Overridable Function LeggiEsistenza8ROP(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer, ByVal nCodmaga As Integer, ByVal lCommeca As Integer) As Decimal
		Dim strSQL As String = ""
		Dim rsTemp As New DataTable
		Try
			
			strSQL = " SELECT Sum(ttd_quant) AS Somma" & _
					 " FROM zzdispsca" & _
					 " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
					 " AND ttd_codart = " & CLN__STD.CStrSQL(strCodart) & _
					 " AND ttd_codmaga = " & nCodmaga & _
					 " AND ttd_commeca = " & lCommeca & _
					 " AND ttd_tipo IN ('A', 'B', 'C', 'D', 'E', 'F', 'G', '$')" & _
					 " AND ttd_faseterz = " & nFase & _
					 " GROUP BY ttd_codart, ttd_faseterz, ttd_codmaga, ttd_commeca"
			
			rsTemp = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
			If rsTemp.Rows.Count > 0 Then
				LeggiEsistenza8ROP = CLN__STD.NTSCDec(rsTemp.Rows(0)("Somma"))
			Else
				LeggiEsistenza8ROP = 0
			End If
		Catch ex As Exception
			Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))
		End Try
	End Function
End Class
