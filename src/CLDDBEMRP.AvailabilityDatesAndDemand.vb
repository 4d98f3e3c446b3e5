' Prepares the MRP work tables for one company code (strDitta) through a series of SQL steps. It
' moves availability dates in zzdispsca, reads availability rows together with their grouping
' settings, and rewrites single row dates. It also deletes rows of warehouses excluded from MRP,
' rebuilds the zzassdisp assignment table from zzdispsca, and clears and reloads the zzdomind
' demand table from open order lines. Every method builds its statement with CStrSQL and CDataSQL
' and runs it with Execute or OpenRecordset. Each one either returns True or throws an
' NTSException built by GestError with the SQL that was being run.
Option Strict Off
Option Explicit On

Imports BEMessages

Partial Public Class CLDDBEMRP
	Inherits CLDDBTRDB

	'#################  RIORDINO A PUNTO DI RIORDINO     #################
	
	' Moves availability dates to the commitment start date or to the processing date
	Public Overridable Function CreaDispSca8_14(ByVal strDitta As String, ByVal strDataDisp As String, ByVal strDatElab As String, ByVal bNonConsidDataOrdiniROP As Boolean, ByVal nchkNonconsdatord As Integer, ByVal nchkNonconsDatImp As Integer) As Boolean
        Dim sSQL As String
        
        ' sSQL starts empty so that GestError receives an empty statement if the failure happens
        ' before any SQL has been built.
        sSQL = ""
        
        Try

            ' Imposta la data di ogni disponibilità uguale alla data di inizio impegno MRP,
            ' ad eccezione delle disponibilità più recenti di quest'ultima data (per lo più
            ' disponibilità future), che rimangono invariate (NB: le disponibilità inserite
            ' dall'utente hanno data futura e sono salvate con un tipo riga uguale a 'D').
            ' In tal modo gli ordini a supporto (i cui ordini generati hanno data uguale a
            ' quella dell'inizio impegno) possono rispettare la disponibilita' iniziale.
            sSQL = " UPDATE zzdispsca " & _
                   " SET ttd_datcons = " & CDataSQL(strDataDisp) & _
                   " WHERE codditt = " & CStrSQL(strDitta) & _
                   " AND ttd_datcons < " & CDataSQL(strDataDisp) & _
                   " AND ttd_tipo <> 'A'"

            ' Runs before the strDatElab updates below, so any row they match ends up with
            ' strDatElab whatever this step set. Example: with strDataDisp 15 March, a row dated
            ' 10 March moves to 15 March and a row dated 20 March is untouched.
            Execute(sSQL)
            ' Altrimenti quando all'utente viene proposto un ordine con data successiva alla data di
            ' inizio impegno, il programma rileva sempre quell'ordine come necessario a completare
            ' una quantità richiesta da altri ROP successivi, e in effetti può essere così, ma questo
            ' non significa che sia anche un ordine che può essere confermato il giorno stesso
            ' (servirebbe più flessibilità, ma per ora vediamo di stabilizzare i calcoli MRP).

            If bNonConsidDataOrdiniROP = True Then
                ' Per gli articoli NON gestiti a PMP e solo per gli ordini, in aggiunta
                ' al primo UPDATE (vedi sopra) si imposta la data delle disponibilità uguale
                ' alla data dell'elaborazione.
                ' In tal modo gli ordini programmati non necessitano di una data di consegna
                ' minima limitata ai PRIMI CENTOTTANTA giorni e quindi il ROP a 365 gg può essere
                ' soddisfatto.
                ' Gli ordini più vicini potranno essere confermati nel giorno stesso, anticipando
                ' le date degli ordini creati.

                sSQL = " UPDATE zzdispsca " & _
                       " SET ttd_datcons = " & CDataSQL(strDatElab) & _
                       " FROM zzdispsca, artico " & _
                       " WHERE zzdispsca.codditt = artico.codditt " & _
                       " AND zzdispsca.ttd_codart = artico.ar_codart " & _
                       " AND zzdispsca.codditt = " & CStrSQL(strDitta) & _
                       " AND ttd_tipo IN ('B', '$', 'C', 'D', 'F', 'E', 'G') AND ar_polriord IN ('M', 'N')"
                ' Unlike the first update, there is no date condition here: every matching row
                ' gets strDatElab even if its date was later. The join with artico limits the
                ' change to articles whose ar_polriord is 'M' or 'N'.
                Execute(sSQL)

            End If

            ' Covers the same ttd_tipo set as the previous update but for every article, whatever
            ' its ar_polriord. Any flag value other than 1 skips it.
            If nchkNonconsdatord = 1 Then
                sSQL = " UPDATE zzdispsca " & _
                        " SET ttd_datcons = " & CDataSQL(strDatElab) & _
                        " WHERE codditt = " & CStrSQL(strDitta) & _
                        " AND ttd_tipo IN ('B', '$', 'C', 'D', 'F', 'E', 'G')"
                Execute(sSQL)
            End If

            ' Covers a separate ttd_tipo set ('O', 'P', 'Q', 'R'), so it can be combined with the
            ' previous flag without overlap.
            If nchkNonconsDatImp = 1 Then
                sSQL = " UPDATE zzdispsca " & _
                        " SET ttd_datcons = " & CDataSQL(strDatElab) & _
                        " WHERE codditt = " & CStrSQL(strDitta) & _
                        " AND ttd_tipo IN ('O', 'P', 'Q', 'R')"
                Execute(sSQL)
            End If

            ' The method never returns False: it either succeeds or throws.
            Return True
        Catch ex As Exception
            ' The SQL of the statement that failed is handed to GestError, so the error report
            ' shows which of the updates broke.
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError, "", False))
        End Try

    End Function

	' Reads the availability rows of articles without phases, with their grouping settings
	' #################  Inizio codice in databinding  #################
    Public Overridable Function CreaDispSca8_15(ByVal strDitta As String, ByRef dttTmp As DataTable) As Boolean
		
		Dim sSQL As String
		
    sSQL = ""

		Try

            ' Availability rows with no matching artico row are dropped by the INNER JOIN. Rows
            ' with no artmaga record for their warehouse are kept by the LEFT JOIN, with
            ' am_perragg and am_ggragg empty. Only articles with ar_gesfasi = 'N' are read.
            sSQL = " SELECT ttd_progr, ttd_codart, ttd_codmaga, ttd_datcons, ar_perragg, ar_ggragg, am_perragg, am_ggragg " & _
                     " FROM (zzdispsca INNER JOIN artico ON zzdispsca.codditt = artico.codditt AND zzdispsca.ttd_codart = artico.ar_codart) " & _
                         " LEFT JOIN artmaga ON zzdispsca.codditt = artmaga.codditt AND zzdispsca.ttd_codart = artmaga.am_codart AND zzdispsca.ttd_codmaga = artmaga.am_codmaga" & _
                     " WHERE artico.codditt = " & CStrSQL(strDitta) & _
                     " AND artico.ar_gesfasi = 'N'"

            ' dttTmp is passed ByRef and is replaced by the result set, which carries the
            ' ttd_progr, am_perragg and ar_perragg values that CreaDispSca8_15_1 takes as
            ' parameters.
            dttTmp = OpenRecordset(sSQL)

			Return True
		Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError, "", False))
		End Try
		
	End Function

	' Sets the date of one availability row, unless its grouping period (warehouse value, else article value) is 'G'
	Public Overridable Function CreaDispSca8_15_1(ByVal strDitta As String, ByVal strAmPerragg As String, ByVal strArPerragg As String, ByVal strDatcons As String, ByVal nProgr As Integer) As Boolean

        Dim sSQL As String

        sSQL = ""

        Try
            'SE STO ESEGUENDO IL CONSOLIDAMENTO PER ARTICOLI A GIACENZA O PER FASI A GIACENZA -> NON LO FACCIO AVANZARE
            If (strAmPerragg = "G" Or (strAmPerragg = "" And strArPerragg = "G")) Then
            Else
                ' Only a single row is changed: the one identified by codditt and ttd_progr, with
                ' nProgr concatenated as a plain number.
                sSQL = " UPDATE zzdispsca " & _
                           " SET ttd_datcons = " & CDataSQL(strDatcons) & _
                           " WHERE codditt = " & CStrSQL(strDitta) & _
                           " AND ttd_progr =  " & nProgr

                Execute(sSQL)
            End If

            ' When the grouping value is 'G', nothing is executed and the method still returns
            ' True.
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError, "", False))
        End Try

    End Function
	
	' Reads the availability rows of articles with phases, with their grouping settings
    Public Overridable Function CreaDispSca8_16(ByVal strDitta As String, ByRef dttTmp As DataTable) As Boolean
		
		Dim sSQL As String
		
		sSQL = ""
		
		Try

            ' For articles with phases, the rows are joined to artfasi on the phase. Rows without
            ' an artfasi record for their ttd_faseterz are dropped. Warehouse settings are looked
            ' up by article, phase and warehouse together.
            sSQL = " SELECT ttd_progr, ttd_codart, ttd_faseterz, ttd_codmaga, ttd_datcons, ar_perragg, ar_ggragg, am_perragg, am_ggragg " & _
                 " FROM ((zzdispsca INNER JOIN artico ON zzdispsca.codditt = artico.codditt AND zzdispsca.ttd_codart = artico.ar_codart) " & _
                     " INNER JOIN artfasi ON zzdispsca.codditt = artfasi.codditt AND zzdispsca.ttd_codart = artfasi.af_codart AND zzdispsca.ttd_faseterz = artfasi.af_fase)" & _
                     " LEFT JOIN artmaga ON zzdispsca.codditt = artmaga.codditt AND zzdispsca.ttd_codart = artmaga.am_codart AND zzdispsca.ttd_faseterz = artmaga.am_fase AND zzdispsca.ttd_codmaga = artmaga.am_codmaga" & _
                 " WHERE artico.codditt = " & CStrSQL(strDitta) & _
                 " AND artico.ar_gesfasi = 'S'"

            ' The result set replaces the caller's dttTmp, as in CreaDispSca8_15.
            dttTmp = OpenRecordset(sSQL)

			Return True
		Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError, "", False))
		End Try
		
	End Function
	
	' Eliminazione delle disponibilità per magazzini non processabili nell'MRP
	Public Overridable Function CreaDispSca8_17(ByVal strDitta As String) As Boolean
		
		Dim sSQL As String
		
		sSQL = ""
		
		Try
			
			' Uses the DELETE ... FROM join form, so only rows whose warehouse has a tabmaga
			' record with tb_consmrp = 'N' go. Rows whose warehouse has no tabmaga record stay.
			sSQL = " DELETE zzdispsca" & _
					" FROM zzdispsca INNER JOIN tabmaga" & _
						" ON zzdispsca.codditt = tabmaga.codditt" & _
						" AND zzdispsca.ttd_codmaga = tabmaga.tb_codmaga" & _
					" WHERE tabmaga.codditt = " & CStrSQL(strDitta) & _
					" AND tabmaga.tb_consmrp = 'N'"
			
            Execute(sSQL)
			
			Return True
		Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError, "", False))
		End Try
		
	End Function
	
	'Creazione della tabella delle assegnazioni delle disponibilità
	Public Overridable Function CreaDispSca8_18(ByVal strDitta As String) As Boolean
		
		Dim sSQL As String
		
		sSQL = ""
		
		Try
			
			' Clearing the company's rows first means repeated runs do not pile duplicate
			' assignments onto earlier ones.
			sSQL = "DELETE FROM zzassdisp WHERE codditt = " & CStrSQL(strDitta)
			Execute(sSQL)
			
            ' Positive type 'A' rows become entries with tta_dsgiac 'S', tta_dsdatcons taken from
            ' ttd_datcons, and tta_fadatcons fixed at 01/01/1900. Type 'A' rows with zero quantity
            ' are inserted by none of the three statements.
            sSQL = "INSERT INTO zzassdisp (codditt, tta_codart, tta_codmaga, tta_commeca, tta_fase, tta_quant, tta_fatipork, tta_faanno, tta_faserie, tta_fanumord, tta_fariga, tta_faprogrlp, tta_faprogrpv, tta_faprogrol, tta_fatprogrol, tta_fadatcons, tta_dstipork, tta_dsanno, tta_dsserie, tta_dsnumord, tta_dsriga, tta_dsprogrol, tta_dstprogrol, tta_dsdatcons, tta_fataskid, tta_dsgiac, tta_fissa, tta_commecaord, tta_libera, tta_faimpl, tta_tctaglia, tta_tcindtagl) " & _
                    "SELECT " & CStrSQL(strDitta) & ", ttd_codart, ttd_codmaga, ttd_commeca, ttd_faseterz, ttd_quant, ' ', 0, ' ', 0, 0, 0, 0, 0, 0, " & CDataSQL("01/01/1900") & ", ' ', 0, ' ', 0, 0, 0, 0, ttd_datcons, 0, 'S', 'N', 0, 0, 'N', ttd_tctaglia, ttd_tcindtagl " & _
                    "FROM zzdispsca WHERE codditt = " & CStrSQL(strDitta) & " AND ttd_tipo = 'A' AND ttd_quant > 0"
			Execute(sSQL)
			
            ' Negative type 'A' rows are stored with the sign flipped, so -5 becomes 5. The date
            ' goes to tta_fadatcons instead of tta_dsdatcons, with tta_dsgiac 'N', tta_libera 3
            ' and tta_faimpl 'S'.
            sSQL = "INSERT INTO zzassdisp (codditt, tta_codart, tta_codmaga, tta_commeca, tta_fase, tta_quant, tta_fatipork, tta_faanno, tta_faserie, tta_fanumord, tta_fariga, tta_faprogrlp, tta_faprogrpv, tta_faprogrol, tta_fatprogrol, tta_fadatcons, tta_dstipork, tta_dsanno, tta_dsserie, tta_dsnumord, tta_dsriga, tta_dsprogrol, tta_dstprogrol, tta_dsdatcons, tta_fataskid, tta_dsgiac, tta_fissa, tta_commecaord, tta_libera, tta_faimpl, tta_tctaglia, tta_tcindtagl) " & _
                    "SELECT " & CStrSQL(strDitta) & ", ttd_codart, ttd_codmaga, ttd_commeca, ttd_faseterz, ttd_quant * -1, ' ', 0, ' ', 0, 0, 0, 0, 0, 0, ttd_datcons, ' ', 0, ' ', 0, 0, 0, 0, " & CDataSQL("01/01/1900") & ", 0, 'N', 'N', 0, 3, 'S', ttd_tctaglia, ttd_tcindtagl " & _
                    "FROM zzdispsca WHERE codditt = " & CStrSQL(strDitta) & " AND ttd_tipo = 'A' AND ttd_quant < 0"
			Execute(sSQL)

            ' All rows other than type 'A', with any quantity, copy their order keys (ttd_tipork,
            ' ttd_anno, ttd_serie, ttd_numord, ttd_riga, ttd_progrol) and ttd_commecaord into the
            ' tta_ds fields.
            sSQL = "INSERT INTO zzassdisp (codditt, tta_codart, tta_codmaga, tta_commeca, tta_fase, tta_quant, tta_fatipork, tta_faanno, tta_faserie, tta_fanumord, tta_fariga, tta_faprogrlp, tta_faprogrpv, tta_faprogrol, tta_fatprogrol, tta_fadatcons, tta_dstipork, tta_dsanno, tta_dsserie, tta_dsnumord, tta_dsriga, tta_dsprogrol, tta_dstprogrol, tta_dsdatcons, tta_fataskid, tta_dsgiac, tta_fissa, tta_commecaord, tta_libera, tta_faimpl, tta_tctaglia, tta_tcindtagl) " & _
            "SELECT " & CStrSQL(strDitta) & ", ttd_codart, ttd_codmaga, ttd_commeca, ttd_faseterz, ttd_quant, ' ', 0, ' ', 0, 0, 0, 0, 0, 0, " & CDataSQL("01/01/1900") & ", ttd_tipork, ttd_anno, ttd_serie, ttd_numord, ttd_riga, ttd_progrol, 0, ttd_datcons, 0, 'N', 'N', ttd_commecaord, 0, 'N', ttd_tctaglia, ttd_tcindtagl " & _
            "FROM zzdispsca WHERE codditt = " & CStrSQL(strDitta) & " AND ttd_tipo <> 'A'"
			Execute(sSQL)
			
			Return True
		Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError, "", False))
		End Try
		
	End Function
	
	' Inizializzazione tipo ordine per disponibilità
	Public Overridable Function CreaDispSca8_19(ByVal strDitta As String) As Boolean
		
		Dim sSQL As String
		
		sSQL = ""
		
		Try
			
			' The value of tta_dstipork that CreaDispSca8_18 copies from ttd_tipork depends on
			' whether this reset has already run for types 'E', 'F' and 'G'.
			sSQL = " UPDATE zzdispsca " & _
					" SET ttd_tipork = ' ' " & _
					" WHERE codditt = " & CStrSQL(strDitta) & _
					" AND ttd_tipo IN ('E', 'F','G')"
			
            Execute(sSQL)
			
			Return True
		Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError, "", False))
		End Try
		
	End Function
	
	'#################  INIZIO IMPEGNI                   #################
	
	' Creazione della tabella dei pre-ordini da impegnare ai fini MRP
	Public Overridable Function CreaDomind8_1(ByVal strDitta As String) As Boolean
		
		Dim sSQL As String
		
		sSQL = ""
		
		Try
			
			sSQL = " DELETE FROM zzdomind WHERE codditt = " & CStrSQL(strDitta)
			' Only this company's rows are removed. CreaDomind8_2 inserts without deleting
			' anything, so skipping this step would leave older rows alongside the new ones.
			Execute(sSQL)
			
			Return True
		Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError, "", False))
		End Try
		
	End Function
	
	' Carico dei pre-ordini da impegnare ai fini MRP
    Public Overridable Function CreaDomind8_2(ByVal strDitta As String, ByVal bTcp As Boolean, ByVal bIncludiArtNoInventario As Boolean, ByVal lCommecain As Integer, ByVal lCommecafi As Integer, ByVal nchkPrenotfabb As Integer, ByVal bImpegniSel As Boolean, ByVal strSQLWHERE As String, ByVal nchkPrenotDisp As Integer, ByRef lRow As Integer) As Boolean

        Dim index As Integer
        Dim sSQL As String

        sSQL = ""
        index = 0

        Try

            ' The first insert loads order lines of articles without ar_codtagl. The bTcp loop
            ' below loads the others one column at a time.
            sSQL = " INSERT INTO zzdomind" & _
                        " (codditt, tti_codart, tti_codmaga, tti_datcons," & _
                        " tti_tipork, tti_anno, tti_serie, tti_numord, tti_riga, " & _
                        " tti_progrlp, tti_progrpv, tti_coddb," & _
                        " tti_tipoopz, tti_unmis, tti_ump, tti_colli, tti_quant," & _
                        " tti_commeca, tti_subcommeca, tti_lotto, tti_codclie, tti_datord," & _
                        " tti_descr1, tti_misura1, tti_misura2, tti_misura3, tti_faseterz) " & _
                     " SELECT " & CStrSQL(strDitta) & ", mo_codart, mo_magaz, mo_datcons, " & _
                            " mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga, 0, 0, mo_codart, ar_tipoopz, mo_unmis, mo_ump, "

            ' With the flag set to 1, the residual is the ordered quantity minus the delivered
            ' quantity; otherwise mo_quapre is also subtracted. Example: mo_quant 100, mo_quaeva
            ' 30 and mo_quapre 20 give 70 or 50.
            If nchkPrenotfabb = 1 Then
                sSQL = sSQL & "mo_colli - mo_coleva, mo_quant - mo_quaeva, "
            Else
                sSQL = sSQL & "mo_colli - mo_coleva - mo_colpre, mo_quant - mo_quaeva - mo_quapre, "
            End If
            'I MOVIMENTI DI TIPO IMPEGNO A FORNITORE NON VENGONO CONSIDERATI CONTRIBUTORI
            sSQL = sSQL & "mo_commeca, mo_subcommeca, 0, movord.mo_codclie, td_datord, anagra.an_descr1, mo_misura1, mo_misura2, mo_misura3, mo_fase " & _
                    " FROM anagra INNER JOIN (artico INNER JOIN (testord INNER JOIN movord ON (testord.codditt = movord.codditt) AND (testord.td_numord = movord.mo_numord) AND (testord.td_serie = movord.mo_serie) AND (testord.td_anno = movord.mo_anno) AND (testord.td_tipork = movord.mo_tipork)) ON artico.codditt = movord.codditt AND artico.ar_codart = movord.mo_codart) ON anagra.codditt = testord.codditt AND anagra.an_conto = testord.td_conto " & _
                    " WHERE artico.codditt = " & CStrSQL(strDitta) & _
                    " AND ar_consmrp = 'S'" & _
                    " AND mo_tipork = 'R'" & _
                    " AND mo_flevas <> 'S'" & _
                    " AND mo_quant <> 0" & _
                    " AND mo_magaz2 = 0 " & _
                    " AND (mo_commeca BETWEEN " & lCommecain & " AND " & lCommecafi & ") "

            ' strSQLWHERE is appended verbatim, so it must be a valid condition on the joined
            ' tables. It is used only when bImpegniSel is True and the text is not blank.
            If bImpegniSel = True And Trim(strSQLWHERE) <> "" Then
                sSQL = sSQL & " AND " & strSQLWHERE & " "
            End If

            ' Articles with a non-zero ar_codtagl are excluded here. When bTcp is False, they are
            ' not loaded at all.
            sSQL = sSQL & " and artico.ar_codtagl = 0 "

            sSQL = sSQL & "ORDER BY mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga"

            ' lRow is ByRef and accumulates the row counts from Execute over this insert and every
            ' loop insert, so the caller's starting value is carried into the total.
            lRow = lRow + Execute(sSQL)

            If bTcp Then

                ' Each pass reads one numbered column set, with the suffix produced by
                ' Format(index, "00"). Example: index 7 reads mo_quant07, mo_quaeva07, mo_quapre07
                ' and tb_dest07, and stores 7 in tti_tcindtagl.
                For index = 1 To 24

                    sSQL = "INSERT INTO zzdomind" & _
                                " (codditt, tti_codart, tti_codmaga, tti_datcons," & _
                                " tti_tipork, tti_anno, tti_serie, tti_numord, tti_riga," & _
                                " tti_progrlp, tti_progrpv, tti_coddb," & _
                                " tti_tipoopz, tti_unmis, tti_ump, tti_colli, tti_quant," & _
                                " tti_commeca, tti_subcommeca, tti_lotto, tti_codclie, tti_datord," & _
                                " tti_descr1, tti_misura1, tti_misura2, tti_misura3, tti_faseterz, tti_tctaglia, tti_tcindtagl)" & _
                             " SELECT " & CStrSQL(strDitta) & ", mo_codart, mo_magaz, mo_datcons, movord.mo_tipork, movord.mo_anno, movord.mo_serie, movord.mo_numord, movord.mo_riga, " & _
                                    "0, 0, mo_codart, ar_tipoopz, mo_unmis, mo_ump, "

                    ' The same rule as for the first insert chooses the quantity, applied per
                    ' numbered column; tti_colli is always 0 here.
                    If nchkPrenotfabb = 1 Then
                        sSQL = sSQL & "0, mo_quant" & Format(index, "00") & " - mo_quaeva" & Format(index, "00") & ", "
                    Else
                        sSQL = sSQL & "0, mo_quant" & Format(index, "00") & " - mo_quaeva" & Format(index, "00") & " - mo_quapre" & Format(index, "00") & ", "
                    End If

                    ' tti_tctaglia takes the tb_dest column with the same suffix, from the tabtagl
                    ' row of the article's ar_codtagl. Lines without a movordtc or tabtagl match
                    ' are dropped.
                    sSQL = sSQL & "mo_commeca, mo_subcommeca, 0, movord.mo_codclie, td_datord, anagra.an_descr1, mo_misura1, mo_misura2, mo_misura3, mo_fase, " & _
                             " tb_dest" & Format(index, "00") & ", " & index & _
                            " FROM ((anagra INNER JOIN (artico INNER JOIN (testord INNER JOIN movord ON (testord.codditt = movord.codditt) AND (testord.td_numord = movord.mo_numord) AND (testord.td_serie = movord.mo_serie) AND (testord.td_anno = movord.mo_anno) AND (testord.td_tipork = movord.mo_tipork)) ON artico.codditt = movord.codditt AND artico.ar_codart = movord.mo_codart) ON anagra.codditt = testord.codditt AND anagra.an_conto = testord.td_conto ) " & _
                             " inner join movordtc ON movord.codditt = movordtc.codditt AND movord.mo_tipork = movordtc.mo_tipork AND movord.mo_anno = movordtc.mo_anno AND movord.mo_serie = movordtc.mo_serie AND movord.mo_numord = movordtc.mo_numord AND movord.mo_riga = movordtc.mo_riga ) " & _
                             " inner join tabtagl ON artico.codditt = tabtagl.codditt and artico.ar_codtagl = tabtagl.tb_codtagl " & _
                            " WHERE artico.codditt = " & CStrSQL(strDitta) & _
                            " AND ar_consmrp = 'S'" & _
                         " AND movord.mo_tipork = 'R'" & _
                            " AND mo_flevas <> 'S'" & _
                         " AND mo_quant <> 0" & _
                         " AND mo_magaz2 = 0 " & _
                         " AND (mo_commeca BETWEEN " & lCommecain & " AND " & lCommecafi & ") "

                    If bImpegniSel = True And Trim(strSQLWHERE) <> "" Then
                        sSQL = sSQL & " AND " & strSQLWHERE & " "
                    End If

                    sSQL = sSQL & " and artico.ar_codtagl <> 0 "

                    ' The row filter uses nchkPrenotDisp, independently of nchkPrenotfabb, which
                    ' chose the inserted quantity. With nchkPrenotDisp = 1, only mo_quantNN minus
                    ' mo_quaevaNN must be non-zero.
                    If nchkPrenotDisp = 1 Then
                        sSQL = sSQL & " and ( movordtc.mo_quant" & Format(index, "00") & " - movordtc.mo_quaeva" & Format(index, "00") & " ) <> 0 "
                    Else
                        sSQL = sSQL & "and ( movordtc.mo_quant" & Format(index, "00") & " - movordtc.mo_quaeva" & Format(index, "00") & " - movordtc.mo_quapre" & Format(index, "00") & " ) <>  0 "
                    End If

                    sSQL = sSQL & "ORDER BY movord.mo_tipork, movord.mo_anno, movord.mo_serie, movord.mo_numord, movord.mo_riga"

                    lRow = lRow + Execute(sSQL)
                Next
            End If
            ' Returns True after the first insert and, when bTcp is True, all 24 column inserts
            ' have run.
            Return True
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, sSQL, oApp.InfoError, "", False))
        End Try

    End Function

End Class
