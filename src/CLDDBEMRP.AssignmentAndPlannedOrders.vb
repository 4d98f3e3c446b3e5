' Allocates free availability (supply) rows in the zzassdisp table to requirements, and provides
' the lookups and updates the MRP run needs on that table, on article, phase, supplier and task
' data, and on the ttorlist and zzdispsca tables. Every method follows one pattern. It builds the
' SQL by concatenating values escaped with CStrSQL, CDataSQL or CDblSQL, runs it against the DBAZI
' database through OpenRecordset or Execute, and returns True. Any exception is rethrown as an
' NTSException built by GestError, which receives the SQL text. Query results go back to the
' caller through a ByRef DataTable. The tta_libera column marks a row's state: 0 rows can still be
' allocated, allocation sets it to 1, and the _1 readers select rows with 3.
Option Strict Off
Option Explicit On

Partial Public Class CLDDBEMRP
	Inherits CLDDBTRDB

    ''' <summary>
    ''' Covers the quantity dQuant by consuming free zzassdisp rows in priority order and stamping
    ''' each consumed row with the requirement's tta_fa* references. A row smaller than the
    ''' remaining need is taken whole. The first row that is equal or larger is cut down to the
    ''' remaining need, and any surplus is split off as a new free row. dQuant is ByRef, so the
    ''' caller gets back whatever no row could cover. For example, a need of 10 against rows of 4
    ''' and 8 takes the 4 whole, then links 6 of the 8 and inserts a free row of 2, returning 0.
    ''' </summary>
    Public Overridable Function AssegnaDisponibilitaCollega(ByVal strDitta As String, ByVal bApplicaFiltCommecaOrd As Boolean, ByVal strCodart As String, ByVal nFase As Integer, ByVal nCodmaga As Integer, ByVal dtDataCons As Date, ByVal lCommeca As Integer, ByVal lCommecaOrd As Integer, ByRef dQuant As Decimal, ByVal strFATipork As String, ByVal nFAAnno As Integer, ByVal strFASerie As String, ByVal lFANumord As Integer, ByVal lFARiga As Integer, ByVal lFAListProd As Integer, ByVal lFAPrevVend As Integer, ByVal lFAProgrOL As Integer, ByVal lFAProgrOLTMP As Integer, ByVal lFATaskid As Integer, ByVal lFaCommessaTask As Integer, ByVal strFAImpl As String, ByVal dtDataRicerca As Date, ByVal nIndiceTaglia As Integer, ByVal strDescrTaglia As String) As Boolean
        Dim oRis As DataTable
        Dim nCont As Integer
        Dim strSQL As String = ""
        oRis = New DataTable

        Try

            ' A need that rounds to zero at 3 decimals needs no allocation, so the method returns
            ' before running any query.
            If ArrDbl(dQuant, 3) = 0 Then
                Return True
            End If

            ' Only free rows (tta_libera = 0) are candidates, and their supply delivery date must
            ' be on or before dtDataRicerca. The dtDataCons parameter is not used in this filter
            ' and is only written into tta_fadatcons.
            strSQL = " SELECT * FROM zzassdisp " & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND tta_codart = " & CStrSQL(strCodart) & _
                     " AND tta_codmaga = " & nCodmaga & _
                     " AND tta_dsdatcons <= " & CDataSQL(dtDataRicerca)

            ' When the flag is False, rows with any tta_commecaord value qualify.
            If bApplicaFiltCommecaOrd Then
                strSQL &= " AND tta_commecaord = " & lCommecaOrd
            End If
            ' The ORDER BY decides which supply is consumed first: rows with the highest
            ' tta_dsgiac come first, then the earliest delivery dates, then the highest order
            ' numbers and progressives.
            strSQL = strSQL & " AND tta_commeca = " & lCommeca & _
                     " AND tta_fase = " & nFase & _
                     " AND tta_tcindtagl = " & nIndiceTaglia & _
                     " AND tta_libera = 0 " & _
                     " ORDER BY tta_dsgiac DESC, tta_dsdatcons, tta_dsnumord DESC, tta_dsprogrol DESC, tta_dstprogrol DESC"

            oRis = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
            For nCont = 0 To oRis.Rows.Count - 1
                With oRis.Rows(nCont)
                    ' The comparison uses the row quantity rounded to 3 decimals, which matches
                    ' the rounding applied to dQuant.
                    If dQuant > ArrDbl(NTSCDec(.Item("tta_quant")), 3) Then
                        ' The whole row goes to this requirement: its quantity stays unchanged,
                        ' the tta_fa* columns and instid receive the requirement's references, and
                        ' tta_libera becomes 1 so later searches skip it.
                        strSQL = " UPDATE zzassdisp " & _
                                 " SET instid = " & lFaCommessaTask & _
                                 ", tta_fatipork = " & CStrSQL(strFATipork) & _
                                 ", tta_faanno = " & nFAAnno & _
                                 " , tta_faserie = " & CStrSQL(strFASerie) & _
                                 ", tta_fanumord = " & lFANumord & _
                                 ", tta_fariga = " & lFARiga & _
                                 ", tta_faprogrlp = " & lFAListProd & _
                                 ", tta_faprogrpv = " & lFAPrevVend & _
                                 ", tta_faprogrol = " & lFAProgrOL & _
                                 ", tta_fatprogrol = " & lFAProgrOLTMP & _
                                 ", tta_fadatcons = " & CDataSQL(dtDataCons) & _
                                 ", tta_fataskid = " & lFATaskid & _
                                 ", tta_faimpl = " & CStrSQL(strFAImpl) & _
                                 ", tta_libera = 1 " & _
                                 " WHERE codditt = " & CStrSQL(strDitta) & _
                                 " AND tta_progr = " & NTSCInt(.Item("tta_progr"))
                        Execute(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
                        ' The loop continues with the reduced need. If the rows run out first, the
                        ' positive remainder stays in dQuant for the caller.
                        dQuant = ArrDbl(dQuant - NTSCDec(.Item("tta_quant")), 3)
                    Else
                        ' When the row equals the need exactly, no split is needed and only the
                        ' update below runs.
                        If dQuant < ArrDbl(NTSCDec(.Item("tta_quant")), 3) Then
                            ' The surplus becomes a new free row: its quantity is the row quantity
                            ' minus dQuant (8 − 6 = 2 in the example). It copies the article,
                            ' warehouse, commeca, phase, tta_ds* supply references, tta_dsgiac and
                            ' tta_commecaord from the row. The requirement fields are blanked,
                            ' with zeros, blanks and a 1900 date, and tta_libera is 0. tta_fissa
                            ' and tta_faimpl are 'N'. The size columns come from the parameters,
                            ' not from the row.
                            strSQL = "INSERT INTO zzassdisp (codditt, tta_codart, tta_codmaga, tta_commeca, tta_fase, " & _
                                     "tta_quant, tta_fatipork, tta_faanno, tta_faserie, tta_fanumord, tta_fariga, " & _
                                     "tta_faprogrlp, tta_faprogrpv, tta_faprogrol, tta_fatprogrol, tta_fadatcons, " & _
                                     "tta_dstipork, tta_dsanno, tta_dsserie, tta_dsnumord, tta_dsriga, " & _
                                     "tta_dsprogrol, tta_dstprogrol, tta_dsdatcons, tta_fataskid, tta_dsgiac, " & _
                                     "tta_fissa, tta_commecaord, tta_libera, tta_faimpl, tta_tctaglia, tta_tcindtagl ) " & _
                                     "VALUES (" & CStrSQL(strDitta) & _
                                     ", " & CStrSQL(.Item("tta_codart")) & _
                                     ", " & NTSCInt(.Item("tta_codmaga")) & _
                                     ", " & NTSCInt(.Item("tta_commeca")) & _
                                     ", " & NTSCInt(.Item("tta_fase")) & _
                                     ", " & CDblSQL(ArrDbl(NTSCDec(.Item("tta_quant")) - dQuant, 3)) & _
                                     ", " & "' ', 0, ' ', 0, 0, " & _
                                     "0, 0, " & _
                                     "0, 0, " & CDataSQL(#1/1/1900#) & _
                                     ", " & CStrSQL(.Item("tta_dstipork")) & _
                                     ", " & NTSCInt(.Item("tta_dsanno")) & _
                                     ", " & CStrSQL(.Item("tta_dsserie")) & _
                                     ", " & NTSCInt(.Item("tta_dsnumord")) & _
                                     ", " & NTSCInt(.Item("tta_dsriga")) & _
                                     ", " & NTSCInt(.Item("tta_dsprogrol")) & _
                                     ", " & NTSCInt(.Item("tta_dstprogrol")) & _
                                     ", " & CDataSQL(NTSCDate(.Item("tta_dsdatcons"))) & _
                                     ", " & "0, " & _
                                     "" & CStrSQL(.Item("tta_dsgiac")) & _
                                     ", " & "'N' , " & _
                                     "" & NTSCInt(.Item("tta_commecaord")) & _
                                     ", " & "0, " & _
                                     "'N', " & _
                                     "" & CStrSQL(strDescrTaglia) & _
                                     "," & nIndiceTaglia & ")"
                            Execute(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
                        End If
                        ' The original row keeps its tta_progr, is linked to the requirement and
                        ' shrinks to exactly the remaining need.
                        strSQL = " UPDATE zzassdisp " & _
                                 " SET instid = " & lFaCommessaTask & _
                                 ", tta_fatipork = " & CStrSQL(strFATipork) & _
                                 ", tta_faanno = " & nFAAnno & _
                                 ", tta_faserie = " & CStrSQL(strFASerie) & _
                                 ", tta_fanumord = " & lFANumord & _
                                 ", tta_fariga = " & lFARiga & _
                                 ", tta_faprogrlp = " & lFAListProd & _
                                 ", tta_faprogrpv = " & lFAPrevVend & _
                                 ", tta_faprogrol = " & lFAProgrOL & _
                                 ", tta_fatprogrol = " & lFAProgrOLTMP & _
                                 ", tta_fadatcons = " & CDataSQL(dtDataCons) & _
                                 ", tta_fataskid = " & lFATaskid & _
                                 ", tta_faimpl = " & CStrSQL(strFAImpl) & _
                                 ",  tta_libera = 1, tta_quant = " & CDblSQL(dQuant) & _
                                 " WHERE codditt = " & CStrSQL(strDitta) & _
                                 " AND tta_progr = " & NTSCInt(.Item("tta_progr"))
                        Execute(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
                        ' The need is fully covered, so the caller sees 0. Exit For stops at once,
                        ' so no further rows are touched. The rows were read before the insert, so
                        ' the new surplus row is never revisited here.
                        dQuant = 0
                        Exit For
                    End If
                End With
            Next nCont
            ' This cleanup is reached only on success. The exception path skips it.
            oRis.Clear()
            oRis.Dispose()
            Return True

        Catch Err As Exception
            ' strSQL holds the last statement built, so the error report shows whichever SELECT,
            ' INSERT or UPDATE was in progress.
            Throw New NTSException(GestError(Err, Me, strSQL, oApp.InfoError, "", False))

        End Try

    End Function

    ''' <summary>
    ''' Loads into dttTmp the rows with tta_libera = 3 for one article, phase, size index, warehouse
    ''' and commeca, in tta_progr order.
    ''' </summary>
    Public Overridable Function AssegnaDisponibilita_1(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer, ByVal nIndiceTaglia As Integer, ByVal nCodmaga As Integer, ByVal lCommeca As Integer, ByRef dttTmp As DataTable) As Boolean
        Dim strSQL As String = ""

        Try
            strSQL = " SELECT * FROM zzassdisp" & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND tta_codart = " & CStrSQL(strCodart) & _
                     " AND tta_fase = " & nFase & _
                     " AND tta_codmaga = " & nCodmaga & _
                     " AND tta_commeca = " & lCommeca & _
                     " AND tta_tcindtagl = " & nIndiceTaglia & _
                     " AND tta_libera = 3 " & _
                     " ORDER BY tta_progr"
            dttTmp = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
            Return True

        Catch Err As Exception
            Throw New NTSException(GestError(Err, Me, strSQL, oApp.InfoError, "", False))

        End Try

    End Function

    ''' <summary>
    ''' Unlike AssegnaDisponibilita_1, this query ignores warehouse and commeca, so it returns
    ''' tta_libera = 3 rows from every warehouse and commeca. The inner join with artico drops any
    ''' row without a matching article and keeps only articles with ar_consmrp = 'S'. The ar_stainv
    ''' and ar_consmrp columns are returned alongside.
    ''' </summary>
    Public Overridable Function AssegnaDisponibilitaFabbNonAss_1(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer, ByVal nIndiceTaglia As Integer, ByVal bIncludiArtNoInventario As Boolean, ByRef dttTmp As DataTable) As Boolean
        Dim strSQL As String = ""

        Try
            strSQL = " SELECT instid, tta_progr, tta_codmaga, tta_commeca, tta_commecaord , tta_tctaglia, tta_fadatcons, " & _
                     " tta_quant, tta_fatipork, tta_faanno, tta_faserie, tta_fanumord, tta_fariga, tta_faprogrlp, tta_faprogrpv, " & _
                     " tta_faprogrol, tta_fatprogrol, tta_fataskid, tta_faimpl, ar_stainv, ar_consmrp " & _
                     " FROM zzassdisp INNER JOIN artico ON zzassdisp.codditt = artico.codditt AND zzassdisp.tta_codart = artico.ar_codart " & _
                     " WHERE zzassdisp.codditt = " & CStrSQL(strDitta) & _
                     " AND tta_codart = " & CStrSQL(strCodart) & _
                     " AND tta_fase = " & nFase & _
                     " AND tta_tcindtagl = " & nIndiceTaglia & _
                     " AND tta_libera = 3 " & _
                     " AND ar_consmrp = 'S'" & _
                      " ORDER BY tta_progr"
            dttTmp = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
            Return True

        Catch Err As Exception
            Throw New NTSException(GestError(Err, Me, strSQL, oApp.InfoError, "", False))

        End Try

    End Function

    ''' <summary>
    ''' Deletes the single zzassdisp row identified by company and tta_progr.
    ''' </summary>
    Public Overridable Function AssegnaDisponibilita_1_1(ByVal strDitta As String, ByVal nProgr As Integer) As Boolean
        Dim strSQL As String = ""

        Try
            strSQL = " DELETE FROM zzassdisp " & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND tta_progr = " & nProgr
            Execute(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
            Return True

        Catch Err As Exception
            Throw New NTSException(GestError(Err, Me, strSQL, oApp.InfoError, "", False))

        End Try

    End Function

    ''' <summary>
    ''' Overwrites one row's quantity, rounded to 3 decimals to match the precision used by the
    ''' allocation logic.
    ''' </summary>
    Public Overridable Function AssegnaDisponibilita_1_2(ByVal strDitta As String, ByVal nProgr As Integer, ByVal dQuant As Decimal) As Boolean
        Dim strSQL As String = ""

        Try
            strSQL = " UPDATE zzassdisp " & _
                     " SET tta_quant = " & CDblSQL(ArrDbl(dQuant, 3)) & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND tta_progr = " & nProgr
            Execute(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
            Return True

        Catch Err As Exception
            Throw New NTSException(GestError(Err, Me, strSQL, oApp.InfoError, "", False))

        End Try

    End Function

    ''' <summary>
    ''' Reads the article's planning and supply settings. The LEFT JOIN still returns the artico
    ''' columns when articotc has no matching record; in that case the articotc.* columns are null.
    ''' </summary>
    Public Overridable Function TrattaMP5_1(ByVal strDitta As String, ByVal strCodart As String, ByRef dttTmp As DataTable) As Boolean
        Dim strSQL As String = ""

        Try
            strSQL = " SELECT ar_rrfence, ar_fcorrlt, ar_gescomm, ar_stainv, ar_consmrp, ar_forn, ar_forn2, ar_gesfasi, ar_ripriord, ar_minord, ar_umpdapra, ar_unmis2, ar_confez2, ar_um4, ar_codtagl, articotc.* " & _
                     " FROM artico LEFT JOIN articotc " & _
                     " ON artico.codditt = articotc.codditt" & _
                     " AND artico.ar_codart = articotc.art_codart  " & _
                     " WHERE artico.codditt = " & CStrSQL(strDitta) & _
                     " AND artico.ar_codart = " & CStrSQL(strCodart)
            dttTmp = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
            Return True

        Catch Err As Exception
            Throw New NTSException(GestError(Err, Me, strSQL, oApp.InfoError, "", False))

        End Try

    End Function

    ''' <summary>
    ''' Reads af_rrfence and af_fcorrlt from artfasi for one article and phase. The table is empty
    ''' when the phase has no row.
    ''' </summary>
    Public Overridable Function TrattaMP5_2(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer, ByRef dttTmp As DataTable) As Boolean
        Dim strSQL As String = ""

        Try
            strSQL = " SELECT af_rrfence, af_fcorrlt " & _
                     " FROM artfasi " & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND af_codart = " & CStrSQL(strCodart) & _
                     " AND af_fase = " & nFase
            dttTmp = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
            Return True

        Catch Err As Exception
            Throw New NTSException(GestError(Err, Me, strSQL, oApp.InfoError, "", False))

        End Try

    End Function
    ''' <summary>
    ''' Looks up tsk_tipotask for one task of a commeca. An unknown task yields an empty table.
    ''' </summary>
    Public Overridable Function TrattaMP5_SL5_1(ByVal strDitta As String, ByVal lCommeca As Integer, ByVal lTaskId As Integer, ByRef dttTmp As DataTable) As Boolean
        Dim strSQL As String = ""

        Try
            strSQL = " SELECT tsk_tipotask " & _
                     " FROM tasks " & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND tsk_commeca = " & lCommeca & _
                     " AND tsk_taskid = " & lTaskId
            dttTmp = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
            Return True

        Catch Err As Exception
            Throw New NTSException(GestError(Err, Me, strSQL, oApp.InfoError, "", False))

        End Try

    End Function

    ''' <summary>
    ''' Lists the article's supplier accounts with a positive caf_percrip, ordered by account. The
    ''' join with anagra excludes accounts that have no anagra record.
    ''' </summary>
    Public Overridable Function TrattaMP5_3(ByVal strDitta As String, ByVal strCodart As String, ByRef dttTmp As DataTable) As Boolean
        Dim strSQL As String = ""

        Try
            strSQL = " SELECT caf_percrip, caf_conto" & _
                     " FROM codarfo INNER JOIN anagra ON codarfo.codditt = anagra.codditt AND codarfo.caf_conto = anagra.an_conto" & _
                     " WHERE codarfo.codditt = " & CStrSQL(strDitta) & _
                     " AND caf_codart = " & CStrSQL(strCodart) & _
                     " AND caf_percrip > 0" & _
                     " ORDER BY caf_conto"
            dttTmp = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
            Return True

        Catch Err As Exception
            Throw New NTSException(GestError(Err, Me, strSQL, oApp.InfoError, "", False))

        End Try

    End Function

    ''' <summary>
    ''' Searches ttorlist for an existing order under the same instid that matches every grouping
    ''' key: type, article, phase, exact delivery date, warehouse, commeca, unit of measure,
    ''' secondary unit and task. The returned ol_progr values identify the matches.
    ''' </summary>
    Public Overridable Function TrattaMP5_SL5_2(ByVal strDitta As String, ByVal lIIOrlist As Integer, ByVal strTipo As String, ByVal strCodart As String, ByVal nFase As Integer, ByVal dtDataCons As Date, ByVal nCodmaga As Integer, ByVal lTempCommecaOrd As Integer, ByVal strUnmis As String, ByVal strUMP As String, ByVal lTaskId As Integer, ByVal dMisura1 As Decimal, ByVal dMisura2 As Decimal, ByVal dMisura3 As Decimal, ByVal strSubc As String, ByVal bConsideraMisureNeiRaggrupp As Boolean, ByVal bNonRaggSeSubCommDiv As Boolean, ByRef dttTmp As DataTable) As Boolean
        Dim strSQL As String = ""

        Try
            strSQL = " SELECT ol_progr" & _
                     " FROM ttorlist " & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND instid = " & lIIOrlist & _
                     " AND ol_tipork = " & CStrSQL(strTipo) & _
                     " AND ol_codart = " & CStrSQL(strCodart) & _
                     " AND ol_fase = " & nFase & _
                     " AND ol_datcons = " & CDataSQL(dtDataCons) & _
                     " AND ol_magaz = " & nCodmaga & _
                     " AND ol_commeca = " & lTempCommecaOrd & _
                     " AND ol_unmis = " & CStrSQL(strUnmis) & _
                     " AND ol_ump = " & CStrSQL(strUMP) & _
                     " AND ol_pmtaskid = " & lTaskId
            ' The measure filter takes precedence: when both flags are True, only the three
            ' measures are compared and ol_subcommeca is ignored. Both filters use exact equality.
            If bConsideraMisureNeiRaggrupp Then
                strSQL = strSQL & " AND ol_misura1 = " & CDblSQL(dMisura1) & _
                                 " AND ol_misura2 = " & CDblSQL(dMisura2) & _
                                 " AND ol_misura3 = " & CDblSQL(dMisura3)
            ElseIf bNonRaggSeSubCommDiv Then
                strSQL = strSQL & " AND ol_subcommeca = " & CStrSQL(strSubc)
            End If
            dttTmp = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
            Return True

        Catch Err As Exception
            Throw New NTSException(GestError(Err, Me, strSQL, oApp.InfoError, "", False))

        End Try

    End Function

    ''' <summary>
    ''' Returns a single row whose Progr column is the highest ttd_progr for the company. Because
    ''' SQL MAX yields NULL when there are no rows, Progr is null for a company with no zzdispsca
    ''' rows.
    ''' </summary>
    Public Overridable Function TrattaSL5A_1(ByVal strDitta As String, ByRef dttTmp As DataTable) As Boolean
        Dim strSQL As String = ""

        Try
            strSQL = " SELECT Max(ttd_progr) AS Progr" & _
                     " FROM zzdispsca" & _
                     " WHERE codditt = " & CStrSQL(strDitta)
            dttTmp = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
            Return True

        Catch Err As Exception
            Throw New NTSException(GestError(Err, Me, strSQL, oApp.InfoError, "", False))

        End Try

    End Function

    ''' <summary>
    ''' Sets ol_codlavo on the single ttorlist row identified by instid and ol_progr.
    ''' </summary>
    Public Overridable Function TrattaSL5B_1(ByVal strDitta As String, ByVal lIIOrlist As Integer, ByVal lProgr As Integer, ByVal lCodlavo As Integer) As Boolean
        Dim strSQL As String = ""

        Try
            strSQL = " UPDATE ttorlist " & _
                     "SET ol_codlavo = " & lCodlavo & " WHERE codditt = " & CStrSQL(strDitta) & _
                     " AND instid = " & lIIOrlist & _
                     " AND ol_progr = " & lProgr
            Execute(strSQL, CLE__APP.DBTIPO.DBAZI, Nothing)
            Return True

        Catch Err As Exception
            Throw New NTSException(GestError(Err, Me, strSQL, oApp.InfoError, "", False))

        End Try

    End Function

    ''' <summary>
    ''' Forwards to the overload that takes a fifth string argument, passing an empty string. An
    ''' exception from that overload is wrapped again, this time with empty SQL text.
    ''' </summary>
    Public Overridable Function TrattaSL5C_1(ByVal strDitta As String, ByVal strCodPadre As String, ByVal strColorePadr As String, ByRef dttTmp As DataTable) As Boolean
        Try
            Return TrattaSL5C_1(strDitta, strCodPadre, strColorePadr, dttTmp, "")
        Catch Err As Exception
            Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
        End Try
    End Function
End Class
