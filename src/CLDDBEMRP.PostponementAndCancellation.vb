' Reads and adjusts the MRP working tables zzassdisp and zzdispsca for two passes, one for
' postponements and one for cancellations. Every method builds one SQL statement from its
' arguments and runs it on the DBAZI database. Reads go through OpenRecordset into the ByRef
' DataTable, and the two updates go through Execute. Success always returns True, and any error is
' rethrown as NTSException carrying the SQL text. SegnalaPosticipi_0 copies ttd_datcons into
' ttd_datpost, SegnalaPosticipi_1_2_2 then moves single rows' ttd_datpost, and the pass-1 reads
' filter or group on ttd_datpost, so their results depend on those two updates having run.
Partial Public Class CLDDBEMRP
    Inherits CLDDBTRDB

#Region "Passaggio 1"

    ''' <summary>Carica le date da controllare evidenziate dallo scaricamento delle quantità giacenti</summary>
    ''' <param name="bFiltroArticoli">Indica se usare il filtro articoli, vale true se si pianificano più articoli</param>
    ''' <returns>DataTable contenente il recordset delle date</returns>
    ''' <remarks>Nei dati gestisce anche i posticipi in quanto nel calcolo si lavora solo su ttd_datcons perchè ttd_datpost è uguale</remarks>
    Public Overridable Function SegnalaPosticipiNew_1(ByVal strDitta As String, ByVal dtDatcons As Date, _
        ByVal bFiltroArticoli As Boolean, ByVal lIITTstlocs As Integer, ByRef dttTmp As DataTable) As Boolean

        ' strSQL is declared outside the Try so that the Catch can hand GestError the text of the
        ' statement that failed, even when the error comes from OpenRecordset.
        Dim strSQL As String = ""

        Try
            ' The inner join with artico on company and article code drops zzassdisp rows that
            ' have no article record, and it supplies ar_ggpost next to every zzassdisp column.
            strSQL = " SELECT zzassdisp.*, artico.ar_ggpost"
            strSQL += " FROM zzassdisp INNER JOIN artico"
            strSQL += " ON zzassdisp.codditt = artico.codditt AND zzassdisp.tta_codart = artico.ar_codart"
            strSQL += " WHERE zzassdisp.codditt = " & CLN__STD.CStrSQL(strDitta)
            ' Only articles with ar_ggpost greater than zero and ar_consmrp equal to 'S' pass,
            ' together with the fixed tta_libera, tta_dsgiac, tta_dstipork and tta_dstprogrol
            ' conditions.
            strSQL += " AND ar_ggpost > 0 AND ar_consmrp = 'S' AND tta_libera = 1 AND tta_dsgiac = 'N'"
            strSQL += " AND tta_dstipork <> '$' AND tta_dstprogrol = 0"
            ' A row is kept when tta_dsdatcons is on or after dtDatcons and strictly before
            ' tta_fadatcons. For example, with dtDatcons on 1 March, a row with dsdatcons 10 March
            ' and fadatcons 15 March is returned, but it is dropped if fadatcons is also 10 March.
            strSQL += " AND tta_dsdatcons >= " & CLN__STD.CDataSQL(dtDatcons) & " AND tta_dsdatcons < tta_fadatcons"
            If bFiltroArticoli = True Then
                ' With bFiltroArticoli True, only the article codes written in ttstlocs under
                ' instid lIITTstlocs are kept. If nothing was written for that instid, the result
                ' is empty.
                strSQL += " AND tta_codart IN (SELECT tt_codart FROM ttstlocs WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & " AND instid = " & lIITTstlocs & ")"
            End If

            'Ordinamento per commessa
            strSQL += " ORDER BY tta_codart, tta_fase, tta_tcindtagl, tta_codmaga, tta_commeca,tta_dsdatcons, tta_fadatcons"

            ' Rows of one article, phase, tcindtagl, warehouse and commeca come out together with
            ' dates ascending, so the caller can walk each key in one sequential scan.
            dttTmp = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
            Return True

        Catch ex As Exception
            ' Failure is never reported through the Boolean. Callers see either True or an
            ' NTSException built by GestError.
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))

        End Try
    End Function

    ''' <summary>Gestione posticipi su tutte le righe societarie</summary>
    ''' <remarks>
    ''' Chiamante:  CLEDBEMRP.vb - AllocaMRP
    ''' </remarks>
    Public Overridable Function SegnalaPosticipi_0(ByVal strDitta As String) As Boolean
        Dim strSQL As String = ""

        Try
            ' Every zzdispsca row of the company gets ttd_datpost equal to ttd_datcons, so later
            ' steps start with no row postponed. SegnalaPosticipi_1, _1_1, _1_2 and _1_2_1 filter
            ' or group on ttd_datpost and read this baseline until SegnalaPosticipi_1_2_2 moves
            ' single rows.
            strSQL = "UPDATE zzdispsca SET ttd_datpost = ttd_datcons WHERE codditt = " & CLN__STD.CStrSQL(strDitta)
            Execute(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)

            Return True

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))

        End Try
    End Function

    ''' <summary>Dalla tabella degli scarichi dei posticipi, sommati per articolo-data prende le date minori della data passata come parametro</summary>
    ''' <remarks>
    ''' Chiamante:  CLDForm.vb - AllocaMRP
    '''             CLDDBEMRP.vb - SegnalaPosticipi_1_1
    ''' </remarks>
    Public Overridable Function SegnalaPosticipi_1(ByVal strDitta As String, ByVal dtMinAntPost As Date, _
            ByVal bFiltroArticoli As Boolean, ByVal lIITTstlocs As Integer, ByRef dttTmp As DataTable) As Boolean

        Dim strSQL As String = ""

        'Somme degli scarichi posticipi
        Try
            ' The first half of the UNION ALL collapses each key's rows with ttd_datpost on or
            ' before dtMinAntPost into one row. That row is dated by their latest ttd_datpost,
            ' carries their summed quantity and takes the minimum of each reorder parameter.
            ' Example: rows on 5 and 8 March with quantities 10 and 4 and dtMinAntPost 9 March
            ' give one row dated 8 March with Quant 14.
            strSQL = " SELECT ttd_codart, ttd_faseterz, ttd_tcindtagl, ttd_codmaga, ttd_commeca, Max(ttd_datpost) AS Datcons, Sum(ttd_quant) AS Quant, " & _
                "Min(ttd_polriord) AS Polriord, Min(ttd_minord) AS Minord, Min(ttd_scomin) AS Scomin, Min(ttd_scomax) AS Scomax, Min(ar_ggpost) AS GGpost " & _
                " FROM zzdispsca INNER JOIN artico" & _
                " ON zzdispsca.codditt = artico.codditt AND zzdispsca.ttd_codart = artico.ar_codart " & _
                " WHERE artico.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                " AND ar_ggpost > 0 AND ttd_datpost <= " & CLN__STD.CDataSQL(dtMinAntPost) & " "
            ' The article filter is added to both halves of the union, because each half has its
            ' own WHERE clause.
            If bFiltroArticoli Then
                strSQL += "AND ttd_codart IN (SELECT tt_codart FROM ttstlocs WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & " AND instid = " & lIITTstlocs & ") "
            End If
            strSQL += "GROUP BY ttd_codart, ttd_faseterz, ttd_tcindtagl, ttd_codmaga, ttd_commeca "

            ' The second half returns one row per key and per date after dtMinAntPost. Its column
            ' list matches the first half in count and order, which UNION ALL needs to line up
            ' Datcons, Quant and the other aliases.
            strSQL += " UNION ALL "

            'Gli scarichi posticipi
            strSQL += "SELECT ttd_codart, ttd_faseterz, ttd_tcindtagl, ttd_codmaga, ttd_commeca, ttd_datpost AS Datcons, Sum(ttd_quant) AS Quant, " & _
                "Min(ttd_polriord) AS Polriord, Min(ttd_minord) AS Minord, Min(ttd_scomin) AS Scomin, Min(ttd_scomax) AS Scomax, Min(ar_ggpost) AS GGpost " & _
                "FROM zzdispsca INNER JOIN artico" & _
                " ON zzdispsca.codditt = artico.codditt AND zzdispsca.ttd_codart = artico.ar_codart " & _
                " WHERE artico.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                " AND ar_ggpost > 0 AND ttd_datpost > " & CLN__STD.CDataSQL(dtMinAntPost) & " "
            If bFiltroArticoli Then
                strSQL += "AND ttd_codart IN (SELECT tt_codart FROM ttstlocs WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & " AND instid = " & lIITTstlocs & ") "
            End If
            ' This ORDER BY sorts the whole union. Within a key, the cumulative row is dated on or
            ' before dtMinAntPost and the others after it, so the cumulative row comes first and
            ' the later dates follow in ascending order.
            strSQL += "GROUP BY ttd_codart, ttd_faseterz, ttd_tcindtagl, ttd_codmaga, ttd_commeca, ttd_datpost " & _
                "ORDER BY ttd_codart, ttd_faseterz, ttd_tcindtagl,ttd_codmaga, ttd_commeca, datcons "

            dttTmp = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
            Return True

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))

        End Try
    End Function

    ''' <summary>Dalla tabella degli scarichi dei posticipi, sommati per articolo-data prende le date minori della data passata come parametro 
    ''' sempre uguali al parametro per articolo-data-commessa</summary>
    ''' <remarks>
    ''' Chiamante:  CLDForm.vb - AllocaMRP
    ''' </remarks>
    Public Overridable Function SegnalaPosticipi_1_1(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer, ByVal nIndTagl As Integer, ByVal nCodmaga As Integer, _
            ByVal dtDataCons As Date, ByVal lCommeca As Integer, ByRef dttTmp As DataTable) As Boolean

        Dim strSQL As String = ""

        ' The result is one row whose Somma is the total quantity on or before dtDataCons for the
        ' exact key. With no matching row, SUM gives NULL, so Somma arrives as DBNull. artico is
        ' not joined here, so ar_ggpost is not checked.
        Try
            'Somme degli scarichi posticipi
            strSQL = " SELECT Sum(ttd_quant) AS Somma" & _
                " FROM zzdispsca" & _
                " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                " AND ttd_codart = " & CLN__STD.CStrSQL(strCodart) & _
                " AND ttd_codmaga = " & nCodmaga & _
                " AND ttd_datpost <= " & CLN__STD.CDataSQL(dtDataCons) & _
                " AND ttd_commeca = " & lCommeca & _
                " AND ttd_faseterz = " & nFase & _
                " AND ttd_tcindtagl = " & nIndTagl

            dttTmp = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
            Return True

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))

        End Try
    End Function

    'CAMBIA O AGGIORNA TUTTE, TROVA SOLO QUELLE CORRISPONDENTI ALLA DATA
    Public Overridable Function SegnalaPosticipi_1_2(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer, ByVal nIndTagl As Integer, ByVal nCodmaga As Integer, _
            ByVal dtDataCons As Date, ByVal lCommeca As Integer, ByVal dQuant As Decimal, ByRef dttTmp As DataTable) As Boolean

        Dim strSQL As String = ""

        Try
            ' Only B to G rows with ttd_datpost = dtDataCons are returned, and only those whose
            ' own quantity is no more than dQuant. The ORDER BY decides which rows the caller
            ' meets first.
            strSQL = " SELECT ttd_progr, ttd_quant, ttd_tipo, ttd_tipork, ttd_numord, ttd_serie, ttd_anno, ttd_riga, ttd_progrol, ttd_ump, " & _
                " ttd_quant, ttd_datcons, ttd_codmaga, ttd_commeca, ttd_subcommeca, ttd_tcindtagl, ttd_tctaglia, ttd_faseterz " & _
                " FROM zzdispsca " & _
                " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                " AND ttd_codart = " & CLN__STD.CStrSQL(strCodart) & _
                " AND ttd_faseterz = " & nFase & _
                " AND ttd_tcindtagl = " & nIndTagl & _
                " AND ttd_codmaga = " & nCodmaga & _
                " AND ttd_commeca = " & lCommeca & _
                " AND ttd_datpost = " & CLN__STD.CDataSQL(dtDataCons) & _
                " AND ttd_tipo IN ('B', 'C', 'D', 'E', 'F', 'G' ) " & _
                " AND ttd_quant <= " & CLN__STD.CDblSQL(dQuant) & _
                " ORDER BY ttd_tipo, ttd_tipork, ttd_anno, ttd_serie, ttd_numord, ttd_progrol "

            ' ttd_progr is in the result because SegnalaPosticipi_1_2_2 identifies the row to move
            ' by it. The equality on ttd_datpost means rows already moved to another date by that
            ' update are no longer returned for dtDataCons.
            dttTmp = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
            Return True

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))

        End Try
    End Function

    'VA CERCANDO LA DATA PIU GRANDE TRA LE ALTRE, ENTRO I LIMITI DI RICERCA PER ASSOLVERE TOTALMENTE LE SCORTE
    Public Overridable Function SegnalaPosticipi_1_2_1(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer, ByVal nIndTagl As Integer, ByVal nCodmaga As Integer, _
            ByVal dtInizioRic As Date, ByVal lCommeca As Integer, ByRef dttTmp As DataTable) As Boolean

        Dim strSQL As String = ""

        Try
            ' The first branch has no GROUP BY, so it always yields exactly one row. That row
            ' holds the latest ttd_datpost up to dtInizioRic and the total quantity, and both
            ' values are NULL when nothing matches. The second branch adds one row per later date.
            strSQL = " SELECT Max(ttd_datpost) AS Datcons, Sum(ttd_quant) AS Quant " & _
                " FROM zzdispsca " & _
                " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                " AND ttd_codart = " & CLN__STD.CStrSQL(strCodart) & _
                " AND ttd_faseterz = " & nFase & _
                " AND ttd_tcindtagl = " & nIndTagl & _
                " AND ttd_codmaga = " & nCodmaga & _
                " AND ttd_commeca = " & lCommeca & _
                " AND ttd_datpost <= " & CLN__STD.CDataSQL(dtInizioRic) & _
                " "
            strSQL += " UNION ALL "

            ' Example: with dtInizioRic on 10 March and rows of 8 March qty 5, 10 March qty 3, 12
            ' March qty 4 and 1, and 20 March qty 2, the result is (10 March, 8), (12 March, 5),
            ' (20 March, 2).
            strSQL += "SELECT ttd_datpost AS Datcons, Sum(ttd_quant) AS Quant " & _
                " FROM zzdispsca " & _
                " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                " AND ttd_codart = " & CLN__STD.CStrSQL(strCodart) & _
                " AND ttd_faseterz = " & nFase & _
                " AND ttd_tcindtagl = " & nIndTagl & _
                " AND ttd_codmaga = " & nCodmaga & _
                " AND ttd_commeca = " & lCommeca & _
                " AND ttd_datpost > " & CLN__STD.CDataSQL(dtInizioRic) & _
                " " & _
                " GROUP BY ttd_datpost " & _
                " ORDER BY datcons "

            dttTmp = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
            Return True

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))

        End Try
    End Function

    'PER CREARE I POSTICIPI FATTIBILI(LI PORTA A LIVELLO DELLE CONSEGNATE)
    Public Overridable Function SegnalaPosticipi_1_2_2(ByVal strDitta As String, ByVal dtDatcons As Date, ByVal nProgr As Integer) As Boolean
        Dim strSQL As String = ""

        Try
            ' Only ttd_datpost changes, and ttd_datcons keeps its original date. Pass-2 queries
            ' that group on ttd_datcons therefore still see the row at its first date, while
            ' SegnalaAnnullamenti_1_1_1 with a non-zero nckSugType skips it once the two dates
            ' differ. A ttd_progr that matches no row changes nothing and still returns True.
            strSQL = " UPDATE zzdispsca" & _
                "  SET ttd_datpost = " & CLN__STD.CDataSQL(dtDatcons) & _
                " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                " AND ttd_progr = " & nProgr

            Execute(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)

            Return True

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))

        End Try
    End Function

    'CERCA IL PRO E DOPO LA COMMESSA DELLE RIGHE CHE DEVONO ESSERE ANNULLATE
    Public Overridable Function SegnalaPosticipi_Annullamenti_1(ByVal strDitta As String, _
            ByVal bOrdine As Boolean, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal nNumord As Integer, ByVal nRiga As Integer, ByVal nProgrol As Integer, _
            ByRef dttTmp As DataTable) As Boolean

        Dim strSQL As String = ""

        Try
            ' bOrdine picks the source. True reads the order line from movord by tipork, year,
            ' series, number and row, and ignores nProgrol. False reads the ordlist row by
            ' nProgrol and ignores the order fields.
            If bOrdine Then
                strSQL = " SELECT mo_ump As Ump, mo_quant As Quant , mo_subcommeca AS Subcommeca" & _
                    " FROM movord " & _
                    " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                    " AND mo_tipork = " & CLN__STD.CStrSQL(strTipork) & _
                    " AND mo_anno = " & nAnno & _
                    " AND mo_serie = " & CLN__STD.CStrSQL(strSerie) & _
                    " AND mo_numord = " & nNumord & _
                    " AND mo_riga = " & nRiga
            Else

                ' Both branches alias their columns to Ump, Quant and Subcommeca, so the caller
                ' reads the same field names whichever table answered.
                strSQL = " SELECT ol_ump As Ump, ol_quant As Quant, ol_subcommeca AS Subcommeca" & _
                    " FROM ordlist " & _
                    " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                    " AND ol_progr = " & nProgrol
            End If


            dttTmp = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
            Return True

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))

        End Try
    End Function

    ''' <summary>
    ''' ttd_minord is returned once for each zzdispsca row of the key, not aggregated. The result
    ''' can therefore hold several rows or none, and with no ORDER BY their order is whatever the
    ''' database yields.
    ''' </summary>
    Public Overridable Function SegnalaPosticipi_Annullamenti_2(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer, ByVal nIndtagl As Integer, _
            ByVal nCommeca As Integer, ByVal nCodmaga As Integer, ByRef dttTmp As DataTable) As Boolean

        Dim strSQL As String = ""
        Try
            strSQL = " SELECT ttd_minord FROM zzdispsca " & _
                " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                " AND ttd_codart = " & CLN__STD.CStrSQL(strCodart) & _
                " AND ttd_faseterz = " & nFase & _
                " AND ttd_tcindtagl = " & nIndtagl & _
                " AND ttd_commeca = " & nCommeca & _
                " AND ttd_codmaga = " & nCodmaga

            dttTmp = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
            Return True

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))

        End Try
    End Function


#End Region

#Region "Passaggio 2"

    ''' <summary>
    ''' Pass 2 starts from one grouped row per article, phase, tcindtagl, warehouse and commeca. It
    ''' uses ttd_datcons rather than ttd_datpost, so postponements set in pass 1 do not change which
    ''' keys qualify here.
    ''' </summary>
    Public Overridable Function SegnalaAnnullamenti_1(ByVal strDitta As String, _
            ByVal strDatcons As String, ByVal bFiltroArticoli As Boolean, ByVal lIITTstlocs As Integer, _
            ByRef dttTmp As DataTable) As Boolean

        Dim strSQL As String = ""

        Try
            strSQL = " SELECT ttd_codart, ttd_faseterz, ttd_tcindtagl, ttd_codmaga, ttd_commeca, " & _
                    " Sum(ttd_quant) AS Quant, Min(ttd_polriord) AS Polriord, Min(ttd_minord) AS Minord, " & _
                    "Min(ttd_scomin) AS Scomin,  Min(ttd_scomax) AS Scomax " & _
                    " FROM zzdispsca " & _
                    " WHERE codditt = " & CLN__STD.CStrSQL(strDitta)
            If bFiltroArticoli = True Then
                strSQL += " AND ttd_codart IN (SELECT tt_codart FROM ttstlocs WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & " AND instid = " & lIITTstlocs & ") "
            End If

            ' HAVING keeps a key only when its total quantity is positive and its latest
            ' ttd_datcons is on or after strDatcons. Example: rows of 6 on 2 March and -2 on 20
            ' March with strDatcons 15 March sum to 4 with latest date 20 March, so the key is
            ' kept.
            strSQL += " GROUP BY ttd_codart, ttd_faseterz, ttd_tcindtagl, ttd_codmaga, ttd_commeca " & _
                    " HAVING Sum(ttd_quant) > 0" & _
                    " AND Max(ttd_datcons) >= " & CLN__STD.CDataSQL(strDatcons) & _
                    " ORDER BY ttd_codart, ttd_faseterz, ttd_tcindtagl, ttd_codmaga, ttd_commeca "

            dttTmp = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
            Return True

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))

        End Try
    End Function


    '''<remarks> 
    '''Chiamante: CLDDBEMRP - AllocaMRP()
    '''</remarks>
    Public Overridable Function SegnalaAnnullamentiNew_1_1(ByVal strDitta As String, ByVal strDatcons As String, _
                        ByVal strCodart As String, ByVal nFaseterz As Integer, ByVal nIndtagl As Integer, _
                        ByVal nCodmaga As Integer, ByVal nCommeca As Integer, _
                        ByRef dttTmp As DataTable) As Boolean

        Dim strSQL As String = ""

        Try
            strSQL = " SELECT zzassdisp.*"
            strSQL += " FROM zzassdisp INNER JOIN artico"
            strSQL += " ON zzassdisp.codditt = artico.codditt AND zzassdisp.tta_codart = artico.ar_codart"
            strSQL += " WHERE zzassdisp.codditt = " & CLN__STD.CStrSQL(strDitta)
            ' This mirrors SegnalaPosticipiNew_1 for a single key, with three differences:
            ' tta_libera must be 0 instead of 1, there is no ar_ggpost condition, and there is no
            ' upper bound against tta_fadatcons.
            strSQL += " AND ar_consmrp = 'S' AND tta_libera = 0 AND tta_dsgiac = 'N'"
            strSQL += " AND tta_dstipork <> '$' AND tta_dstprogrol = 0"
            strSQL += " AND tta_dsdatcons >= " & CLN__STD.CDataSQL(strDatcons)
            strSQL += " AND tta_codart = " & CLN__STD.CStrSQL(strCodart)
            strSQL += " AND tta_fase = " & nFaseterz
            strSQL += " AND tta_tcindtagl = " & nIndtagl
            strSQL += " AND tta_codmaga = " & nCodmaga
            strSQL += " AND tta_commeca = " & nCommeca

            ' The earliest tta_dsdatcons comes first, with tta_fadatcons breaking ties.
            strSQL += " ORDER BY tta_dsdatcons, tta_fadatcons"

            dttTmp = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)

            Return True

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))

        End Try
    End Function

    '''<remarks>Ordina le giacenze in ordine decrescente di data 
    '''Chiamante: CLDDBEMRP  SegnalaAnnullamenti_1_1</remarks>
    Public Overridable Function SegnalaAnnullamenti_1_1(ByVal strDitta As String, ByVal strCodart As String, _
            ByVal nFaseterz As Integer, ByVal nIndtagl As Integer, ByVal nCodmaga As Integer, ByVal nCommeca As Integer, _
            ByRef dttTmp As DataTable) As Boolean

        Dim strSQL As String = ""

        Try
            ' The totals are grouped on ttd_datcons with the latest date first. There is no
            ' HAVING, so dates whose quantities net to zero or below still appear.
            strSQL = " SELECT ttd_datcons, Sum(ttd_quant) AS Quant " & _
                " FROM zzdispsca " & _
                " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                " AND ttd_codart = " & CLN__STD.CStrSQL(strCodart) & _
                " AND ttd_faseterz = " & nFaseterz & _
                " AND ttd_tcindtagl = " & nIndtagl & _
                " AND ttd_codmaga = " & nCodmaga & _
                " AND ttd_commeca = " & nCommeca & _
                " GROUP BY ttd_datcons " & _
                " ORDER BY ttd_datcons DESC"

            dttTmp = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
            Return True

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))

        End Try
    End Function

    Public Overridable Function SegnalaAnnullamenti_1_1_1(ByVal strDitta As String, ByVal nckSugType As Integer, ByVal strCodart As String, ByVal nFaseterz As Integer, ByVal nIndtagl As Integer, ByVal nCodmaga As Integer, ByVal nCommeca As Integer, ByVal dtDatcons As Date, _
            ByRef dttTmp As DataTable) As Boolean

        Dim strSQL As String = ""

        Try
            ' With nckSugType 0, every B to G row with positive quantity on the given ttd_datcons
            ' is returned. Any other value adds ttd_datcons = ttd_datpost, which leaves out rows
            ' whose ttd_datpost was moved by SegnalaPosticipi_1_2_2. Both branches select the same
            ' columns and sort ttd_tipo descending, so G rows come before B.
            If nckSugType = 0 Then
                strSQL = " SELECT ttd_quant, ttd_tipo, ttd_tipork, ttd_numord, ttd_serie, ttd_anno, ttd_riga, ttd_progrol, ttd_ump, " & _
                    " ttd_quant, ttd_datcons, ttd_codmaga, ttd_commeca, ttd_subcommeca, ttd_tcindtagl, ttd_tctaglia, ttd_faseterz " & _
                    " FROM zzdispsca " & _
                    " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                    " AND ttd_codart = " & CLN__STD.CStrSQL(strCodart) & _
                    " AND ttd_faseterz = " & nFaseterz & _
                    " AND ttd_tcindtagl = " & nIndtagl & _
                    " AND ttd_codmaga = " & nCodmaga & _
                    " AND ttd_commeca = " & nCommeca & _
                    " AND ttd_datcons = " & CLN__STD.CDataSQL(dtDatcons) & _
                    " AND ttd_tipo IN ('B', 'C', 'D', 'E', 'F', 'G') " & _
                    " AND ttd_quant > 0 " & _
                    " ORDER BY ttd_tipo DESC"
            Else
                strSQL = " SELECT ttd_quant, ttd_tipo, ttd_tipork, ttd_numord, ttd_serie, ttd_anno, ttd_riga, ttd_progrol, ttd_ump, " & _
                    " ttd_quant, ttd_datcons, ttd_codmaga, ttd_commeca, ttd_subcommeca, ttd_tcindtagl, ttd_tctaglia, ttd_faseterz " & _
                    " FROM zzdispsca " & _
                    " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                    " AND ttd_datcons = ttd_datpost " & _
                    " AND ttd_codart = " & CLN__STD.CStrSQL(strCodart) & _
                    " AND ttd_faseterz = " & nFaseterz & _
                    " AND ttd_tcindtagl = " & nIndtagl & _
                    " AND ttd_codmaga = " & nCodmaga & _
                    " AND ttd_commeca = " & nCommeca & _
                    " AND ttd_datcons = " & CLN__STD.CDataSQL(dtDatcons) & _
                    " AND ttd_tipo IN ('B', 'C', 'D', 'E', 'F', 'G') " & _
                    " AND ttd_quant > 0 " & _
                    " ORDER BY ttd_tipo DESC"
            End If

            dttTmp = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
            Return True

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))

        End Try
    End Function

    Public Overridable Function CreaOrdListLLC8_1(ByVal strDitta As String, ByVal lIIOrlist As Integer, ByRef dttTmp As DataTable) As Boolean

        Dim strSQL As String = ""

        Try
            ' The ttorlist rows of instance lIIOrlist are read in ol_progr order. The LEFT JOINs
            ' keep a row even when its article or its account has no master record, and the ar_
            ' and an_ columns are then null.
            strSQL = " SELECT ol_codart, ol_fase, ol_tipork, ol_progr, ol_colli, ol_unmis, ol_quant, ol_ump, " & _
                "ol_datcons, ol_datord, ol_conto, ol_codlavo, ol_magimp, ol_misura1, ol_misura2, ol_misura3, " & _
                "ol_note, ar_codart, ar_descr, ar_desint, ar_codiva, ar_clascon, ar_note, ar_famprod, ar_controa, ar_controp, " & _
                "ar_contros, ar_perqta, ar_pesoca, ar_rrfence, ar_fcorrlt, " & _
                " ar_numecr, ar_gesfasi, an_conto, an_codese, an_valuta, an_listino, an_clascon, an_codling" & _
                " FROM (ttorlist LEFT JOIN artico ON ttorlist.codditt = artico.codditt And ttorlist.ol_codart = artico.ar_codart) LEFT JOIN anagra ON ttorlist.codditt = anagra.codditt And ttorlist.ol_conto = anagra.an_conto" & _
                " WHERE ttorlist.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                " AND instid = " & lIIOrlist & _
                " ORDER BY ol_progr"

            ' The joins and the filter are on company, so article and account data is never taken
            ' from another company's records.
            dttTmp = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
            Return True

        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError, "", False))

        End Try
    End Function


#End Region


End Class
