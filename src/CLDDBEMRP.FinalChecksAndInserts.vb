' Builds and runs SQL for CLDDBEMRP against the work tables zzassdisp, zzfabpri and zzfabsec, and
' reads ordlist, always filtered or stamped with one company code in codditt. The
' AssegnaDisponibilitaTestFinale methods are final checks: _1_1, _3_1 and _4_1 return totals from
' zzassdisp, _3 and _4 list ordlist rows from a starting progressive, and _2 deletes zzassdisp
' rows whose tta_libera is 3. The Insert methods each add one row. Every method builds strSQL,
' runs it through the inherited OpenRecordset or Execute, and returns True; any exception is
' rethrown as an NTSException built by CLN__STD.GestError.
Imports System.Data.Common

Partial Public Class CLDDBEMRP
    Inherits CLDDBTRDB


    ''' <summary>
    ''' Returns in dttTmp one aggregate row over the zzassdisp rows that match company, article,
    ''' warehouse, tta_commeca, phase and tta_tcindtagl, counting only rows whose tta_libera is 0 or
    ''' 3. The query has aggregates and no GROUP BY, so it always yields exactly one row. With two
    ''' matching rows of quantity 4 and 6, Somma1 is 10 and Numero is 2. With no match, Numero is 0
    ''' and Somma1 is null under standard SQL, so Numero, not Somma1, tells the empty case apart.
    ''' </summary>
    Public Overridable Function AssegnaDisponibilitaTestFinale_1_1( _
        ByVal strDitta As String, _
        ByVal strCodart As String, _
        ByVal nCodmaga As Integer, _
        ByVal nCommeca As Integer, _
        ByVal nFaseTerz As Integer, _
        ByVal nIndTagl As Integer, _
        ByRef dttTmp As System.Data.DataTable _
    ) As Boolean
        ' strSQL is declared outside the Try so the Catch can hand the statement text to
        ' GestError; every method below repeats this pattern.
        Dim strSQL As String = ""

        Try
            'controllo se sono presenti riferimenti
            strSQL = " SELECT Sum(tta_quant) AS Somma1, Count(*) AS Numero " & _
                    " FROM zzassdisp " & _
                    " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                    " AND tta_codart = " & CLN__STD.CStrSQL(strCodart) & _
                    " AND tta_codmaga = " & nCodmaga & _
                    " AND tta_commeca = " & nCommeca & _
                    " AND tta_fase = " & nFaseTerz & _
                    " AND tta_tcindtagl = " & nIndTagl & _
                    " AND (tta_libera = 0 OR tta_libera = 3) "

            ' The assignment replaces the caller's table reference, which only reaches the caller
            ' because dttTmp is ByRef.
            dttTmp = OpenRecordset(strSQL)

            ' True is the only value any method here returns; failures surface as exceptions, so a
            ' caller's check for False never fires.
            Return True

        Catch ex As System.Exception
            ' The caught exception, this object and the SQL text go to GestError, whose result
            ' becomes the NTSException that propagates to the caller.
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, Me.oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Removes every zzassdisp row of the company whose tta_libera is 3, across all articles and
    ''' warehouses. Those rows are among the ones _1_1 sums (tta_libera 0 or 3), so running this
    ''' first lowers that sum and count; the order of calls between the two matters.
    ''' </summary>
    Public Overridable Function AssegnaDisponibilitaTestFinale_2( _
        ByVal strDitta As String _
    ) As Boolean
        Dim strSQL As String = ""

        Try
            strSQL = " DELETE FROM zzassdisp " & _
                " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                " AND tta_libera = 3"

            ' When no row matches, nothing is deleted; any count Execute may return is ignored
            ' here.
            Execute(strSQL)

            Return True

        Catch ex As System.Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, Me.oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Lists ordlist rows of the company with ol_tipork Y or X and ol_progr at or above
    ''' lPrimoOrdlist, ascending by ol_progr; with lPrimoOrdlist 100, row 99 is skipped and row 100
    ''' is included. Each row's ol_tipork and ol_progr have the form _3_1 takes as strTipork and
    ''' nProgr, so a caller can set ol_quant against the zzassdisp total on the tta_fa side.
    ''' </summary>
    Public Overridable Function AssegnaDisponibilitaTestFinale_3( _
        ByVal strDitta As String, _
        ByVal lPrimoOrdlist As Integer, _
        ByRef dttTmp As System.Data.DataTable _
    ) As Boolean
        Dim strSQL As String = ""

        Try
            ' Without the ORDER BY, the row order would be left to the database.
            strSQL = " SELECT ol_tipork, ol_progr, ol_quant, ol_codart " & _
                    " FROM ordlist" & _
                    " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                    " AND ol_progr >= " & lPrimoOrdlist & _
                    " AND (ol_tipork = 'Y' OR ol_tipork = 'X') " & _
                    " ORDER BY ol_progr"
            dttTmp = OpenRecordset(strSQL)

            Return True

        Catch ex As System.Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, Me.oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Sums tta_quant of zzassdisp rows whose tta_fatipork and tta_faprogrol match the given type
    ''' and progressive and whose tta_fanumord is 0. As in _1_1, the result is always one row, and
    ''' with no match Somma1 is null rather than 0.
    ''' </summary>
    Public Overridable Function AssegnaDisponibilitaTestFinale_3_1( _
        ByVal strDitta As String, _
        ByVal strTipork As String, _
        ByVal nProgr As Integer, _
        ByRef dttTmp As System.Data.DataTable _
    ) As Boolean
        Dim strSQL As String = ""

        Try
            'controllo se sono presenti riferimenti
            strSQL = " SELECT Sum(tta_quant) AS Somma1 " & _
                    " FROM zzassdisp " & _
                   " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                   " AND tta_fatipork = " & CLN__STD.CStrSQL(strTipork) & _
                   " AND tta_faprogrol = " & nProgr & _
                   " AND tta_fanumord = 0 "

            dttTmp = OpenRecordset(strSQL)

            Return True

        Catch ex As System.Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, Me.oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Same shape as _3 but selects ol_tipork O, H or X, so X rows appear in both lists. It pairs
    ''' with _4_1, which filters on the tta_ds columns instead of tta_fa.
    ''' </summary>
    Public Overridable Function AssegnaDisponibilitaTestFinale_4( _
        ByVal strDitta As String, _
        ByVal lPrimoOrdlist As Integer, _
        ByRef dttTmp As System.Data.DataTable _
    ) As Boolean
        Dim strSQL As String = ""

        Try
            strSQL = " SELECT ol_tipork, ol_progr, ol_quant, ol_codart" & _
                    " FROM ordlist" & _
                    " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                    " AND ol_progr >= " & lPrimoOrdlist & _
                    " AND (ol_tipork = 'O' OR ol_tipork = 'H' OR ol_tipork = 'X') " & _
                    " ORDER BY ol_progr"
            dttTmp = OpenRecordset(strSQL)

            Return True

        Catch ex As System.Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, Me.oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Mirror of _3_1 on the tta_ds side: filters on tta_dstipork and tta_dsprogrol with
    ''' tta_dsnumord 0, and returns one row whose Somma1 is null when nothing matches.
    ''' </summary>
    Public Overridable Function AssegnaDisponibilitaTestFinale_4_1( _
        ByVal strDitta As String, _
        ByVal strTipork As String, _
        ByVal nProgr As Integer, _
        ByRef dttTmp As System.Data.DataTable _
    ) As Boolean
        Dim strSQL As String = ""

        Try
            'controllo se sono presenti riferimenti
            strSQL = " SELECT Sum(tta_quant) AS Somma1 " & _
                    " FROM zzassdisp " & _
                   " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                   " AND tta_dstipork = " & CLN__STD.CStrSQL(strTipork) & _
                   " AND tta_dsprogrol = " & nProgr & _
                   " AND tta_dsnumord = 0 "

            dttTmp = OpenRecordset(strSQL)

            Return True

        Catch ex As System.Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, Me.oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Adds one zzfabpri row. Arguments map by position, not by name, to the column list:
    ''' strRifTiprk fills ttl_tipork, strSubc fills ttl_subcommeca and lRigaProgrOl fills
    ''' ttl_progrol.
    ''' </summary>
    Public Overridable Function InsertZZFabPri( _
        ByVal strDitta As String, _
        ByVal strCodart As String, _
        ByVal nCodmaga As Integer, _
        ByVal dtDataCons As Date, _
        ByVal strRifTiprk As String, _
        ByVal nRifAnno As Integer, _
        ByVal strRifSerie As String, _
        ByVal lRifNumord As Integer, _
        ByVal lRigaOrd As Integer, _
        ByVal lRifProgrLP As Integer, _
        ByVal lRifProgrPV As Integer, _
        ByVal strUnmis As String, _
        ByVal strUmp As String, _
        ByVal dColli As Decimal, _
        ByVal dQuant As Decimal, _
        ByVal lCommeca As Integer, _
        ByVal strSubc As String, _
        ByVal lLotto As Integer, _
        ByVal lCodclie As Integer, _
        ByVal dtDatord As Date, _
        ByVal dMisura1 As Decimal, _
        ByVal dMisura2 As Decimal, _
        ByVal dMisura3 As Decimal, _
        ByVal lRigaProgrOl As Integer _
    ) As Boolean
        Dim strSQL As String = ""

        Try
            ' ttl_colass, ttl_quantass, ttl_colnett and ttl_quantnett are written as literal 0
            ' rather than taken from arguments. Dates go through CLN__STD.CDataSQL, decimals
            ' through CLN__STD.CDblSQL and strings through CLN__STD.CStrSQL; integers are appended
            ' as they are. A new column must go at the same position in both the column list and
            ' the VALUES list, or every later value shifts into the wrong column.
            strSQL = " INSERT INTO zzfabpri (codditt, ttl_codart, ttl_codmaga, ttl_datcons, ttl_tipork, ttl_anno, ttl_serie, ttl_numord, ttl_riga, " & _
                    " ttl_progrlp, ttl_progrpv, ttl_unmis, ttl_ump, ttl_colli, ttl_quant, ttl_commeca, ttl_subcommeca, ttl_lotto, ttl_codclie, " & _
                    " ttl_colass, ttl_quantass, ttl_colnett, ttl_quantnett, ttl_datord, ttl_misura1, ttl_misura2, ttl_misura3, ttl_progrol) " & _
                    " VALUES (" & CLN__STD.CStrSQL(strDitta) & ", " & CLN__STD.CStrSQL(strCodart) & ", " & nCodmaga & ", " & CLN__STD.CDataSQL(dtDataCons) & " , " & CLN__STD.CStrSQL(strRifTiprk) & ", " & nRifAnno & ", " & CLN__STD.CStrSQL(strRifSerie) & ", " & lRifNumord & ", " & lRigaOrd & " , " & lRifProgrLP & ", " & lRifProgrPV & ", " & CLN__STD.CStrSQL(strUnmis) & ", " & CLN__STD.CStrSQL(strUmp) & ", " & CLN__STD.CDblSQL(dColli) & " , " & CLN__STD.CDblSQL(dQuant) & ", " & lCommeca & ", " & CLN__STD.CStrSQL(strSubc) & ", " & lLotto & ", " & lCodclie & " , 0" & ", " & "0" & ", " & "0" & ", " & "0" & ", " & CLN__STD.CDataSQL(dtDatord) & ", " & CLN__STD.CDblSQL(dMisura1) & ", " & CLN__STD.CDblSQL(dMisura2) & ", " & CLN__STD.CDblSQL(dMisura3) & " , " & lRigaProgrOl & ")"
            Execute(strSQL)

            Return True

        Catch ex As System.Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, Me.oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Adds one zzfabsec row, every column taken from an argument in the same order as the
    ''' parameter list. Some names differ from their columns: nProgrFabsec fills ttn_progfabsec and
    ''' strSubCord fills ttn_subcommeord.
    ''' </summary>
    Public Overridable Function InsertZZFabSec( _
        ByVal strDitta As String, _
        ByVal strCodart As String, _
        ByVal nCodMaga As Integer, _
        ByVal dtDatCons As Date, _
        ByVal strTipmaga As String, _
        ByVal dtDatord As Date, _
        ByVal strUnmis As String, _
        ByVal strUmp As String, _
        ByVal dColli As Decimal, _
        ByVal dQuant As Decimal, _
        ByVal nCommeca As Integer, _
        ByVal strSubC As String, _
        ByVal dtDatVal As Date, _
        ByVal lCodclie As Integer, _
        ByVal nMagImp As Integer, _
        ByVal strTipo As String, _
        ByVal nProgrFabsec As Integer, _
        ByVal nRifRiga As Integer, _
        ByVal dQtaneces As Decimal, _
        ByVal dMisura1 As Decimal, _
        ByVal dMisura2 As Decimal, _
        ByVal dMisura3 As Decimal, _
        ByVal nFascialiv As Integer, _
        ByVal nCommecaord As Integer, _
        ByVal strSubCord As String, _
        ByVal strCodpadre As String, _
        ByVal strCodpadref As String, _
        ByVal strTipork As String, _
        ByVal nAnno As Integer, _
        ByVal strSerie As String, _
        ByVal nNumord As Integer, _
        ByVal nRiga As Integer, _
        ByVal nProgrlp As Integer, _
        ByVal nProgrpv As Integer, _
        ByVal nCodmagapadr As Integer, _
        ByVal nUltmaga As Integer, _
        ByVal nUltmagapadr As Integer, _
        ByVal strProven As String, _
        ByVal nLiv As Integer, _
        ByVal strGesvarroot As String, _
        ByVal strGesvarpadr As String, _
        ByVal strTiporoot As String, _
        ByVal strTipopadr As String, _
        ByVal strInterralb As String, _
        ByVal nRigaprogr As Integer, _
        ByVal nProgrfb As Integer, _
        ByVal dValore As Decimal, _
        ByVal dtDatiniz As Date, _
        ByVal dtOrdmax As Date, _
        ByVal nTotgg As Integer, _
        ByVal nProgrol As Integer, _
        ByVal nMagroot As Integer, _
        ByVal nMagnorm As Integer, _
        ByVal nFase1 As Integer, _
        ByVal nTaskid As Integer, _
        ByVal nFaseterz As Integer, _
        ByVal strTctaglia As String, _
        ByVal nTcindtagl As Integer, _
        ByVal strTctagliap As String, _
        ByVal nTcindtaglp As Integer, _
        ByVal strTctagliapf As String, _
        ByVal nTcindtaglpf As Integer _
    ) As Boolean
        Dim strSQL As String = ""

        Try
            ' The VALUES part is spread over several continued lines joined by &; a lost ", " at a
            ' join would merge two adjacent values, so check the separators when editing.
            strSQL = " INSERT INTO zzfabsec (codditt, ttn_codart, ttn_codmaga, ttn_datcons, ttn_tipmaga, ttn_datord, ttn_unmis, " & _
                " ttn_ump, ttn_colli, ttn_quant, ttn_commeca, ttn_subcommeca, ttn_datval, ttn_codclie, ttn_magimp, ttn_tipo, " & _
                " ttn_progfabsec, ttn_rifriga, ttn_qtaneces, ttn_misura1, ttn_misura2, ttn_misura3, ttn_fascialiv, ttn_commecaord, " & _
                " ttn_subcommeord, ttn_codpadre, ttn_codpadref, ttn_tipork, ttn_anno, ttn_serie, ttn_numord, ttn_riga, ttn_progrlp, " & _
                " ttn_progrpv, ttn_codmagapadr, ttn_ultmaga, ttn_ultmagapadr, ttn_proven, ttn_liv, ttn_gesvarroot, ttn_gesvarpadr, " & _
                " ttn_tiporoot, ttn_tipopadr, ttn_interralb, ttn_rigaprogr, ttn_progrfb, ttn_valore, ttn_datiniz, " & _
                " ttn_ordmax, ttn_totgg, ttn_progrol, ttn_magroot, ttn_magnorm, ttn_fase1, ttn_taskid, ttn_faseterz, " & _
                " ttn_tctaglia, ttn_tcindtagl, ttn_tctagliap, ttn_tcindtaglp , ttn_tctagliapf, ttn_tcindtaglpf) " & _
                " VALUES (" & CLN__STD.CStrSQL(strDitta) & ", " & CLN__STD.CStrSQL(strCodart) & ", " & nCodMaga & ", " & CLN__STD.CDataSQL(dtDatCons) & " , " & CLN__STD.CStrSQL(strTipmaga) & ", " & CLN__STD.CDataSQL(dtDatord) & ", " & CLN__STD.CStrSQL(strUnmis) & ", " & CLN__STD.CStrSQL(strUmp) & " , " & CLN__STD.CDblSQL(dColli) & ", " & CLN__STD.CDblSQL(dQuant) & ", " & nCommeca & ", " & CLN__STD.CStrSQL(strSubC) & " , " & CLN__STD.CDataSQL(dtDatVal) & ", " & lCodclie & ", " & nMagImp & ", " & CLN__STD.CStrSQL(strTipo) & ", " & nProgrFabsec & " , " & nRifRiga & ", " & CLN__STD.CDblSQL(dQtaneces) & ", " & CLN__STD.CDblSQL(dMisura1) & ", " & CLN__STD.CDblSQL(dMisura2) & ", " _
                & CLN__STD.CDblSQL(dMisura3) & " , " & nFascialiv & " , " & nCommecaord & ", " & CLN__STD.CStrSQL(strSubCord) & ", " & CLN__STD.CStrSQL(strCodpadre) & ", " & CLN__STD.CStrSQL(strCodpadref) & " , " & CLN__STD.CStrSQL(strTipork) & ", " & nAnno & ", " & CLN__STD.CStrSQL(strSerie) & ", " & nNumord & ", " & nRiga & ", " & nProgrlp & ", " & nProgrpv & ", " & nCodmagapadr & ", " & nUltmaga & ", " & nUltmagapadr & " , " & CLN__STD.CStrSQL(strProven) & ", " & nLiv & ", " & CLN__STD.CStrSQL(strGesvarroot) & ", " & CLN__STD.CStrSQL(strGesvarpadr) & ", " _
                & CLN__STD.CStrSQL(strTiporoot) & ", " & CLN__STD.CStrSQL(strTipopadr) & ", " & CLN__STD.CStrSQL(strInterralb) & ", " & nRigaprogr & ", " & nProgrfb & ", " & CLN__STD.CDblSQL(dValore) & ", " & CLN__STD.CDataSQL(dtDatiniz) & ", " & CLN__STD.CDataSQL(dtOrdmax) & ", " & nTotgg & ", " & nProgrol & ", " & nMagroot & ", " & nMagnorm & " , " & nFase1 & ", " & nTaskid & ", " _
                & nFaseterz & " , " & CLN__STD.CStrSQL(strTctaglia) & ", " & nTcindtagl & ", " & CLN__STD.CStrSQL(strTctagliap) & ", " & nTcindtaglp & ", " & CLN__STD.CStrSQL(strTctagliapf) & " , " & nTcindtaglpf & ")"
            Execute(strSQL)

            Return True

        Catch ex As System.Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, Me.oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Adds one zzassdisp row, the table the checks above read. nLibera lands in tta_libera, which
    ''' _1_1 counts when it is 0 or 3 and _2 deletes when it is 3. lFANumord and lDSNumord land in
    ''' tta_fanumord and tta_dsnumord, which _3_1 and _4_1 require to be 0. Names differ here too:
    ''' lFAListProd fills tta_faprogrlp, lFAPrevVend tta_faprogrpv, the OLTMP arguments fill
    ''' tta_fatprogrol and tta_dstprogrol, and strDescrTaglia and nIndiceTaglia fill tta_tctaglia
    ''' and tta_tcindtagl.
    ''' </summary>
    Public Overridable Function InsertZZAssDisp( _
        ByVal strDitta As String, _
        ByVal lInstId As Integer, _
        ByVal strCodart As String, _
        ByVal nCodmaga As Integer, _
        ByVal lCommeca As Integer, _
        ByVal nFase As Integer, _
        ByVal dQuant As Decimal, _
        ByVal strFATipork As String, _
        ByVal nFAAnno As Integer, _
        ByVal strFASerie As String, _
        ByVal lFANumord As Integer, _
        ByVal lFARiga As Integer, _
        ByVal lFAListProd As Integer, _
        ByVal lFAPrevVend As Integer, _
        ByVal lFAProgrOL As Integer, _
        ByVal lFAProgrOLTMP As Integer, _
        ByVal dtFADataCons As Date, _
        ByVal strDSTipork As String, _
        ByVal nDSAnno As Integer, _
        ByVal strDSSerie As String, _
        ByVal lDSNumord As Integer, _
        ByVal lDSRiga As Integer, _
        ByVal lDSProgrOL As Integer, _
        ByVal lDSProgrOLTMP As Integer, _
        ByVal dtDSDataCons As Date, _
        ByVal lFATaskid As Integer, _
        ByVal strDSGiac As String, _
        ByVal strFissa As String, _
        ByVal lCommecaOrd As Integer, _
        ByVal nLibera As Integer, _
        ByVal strFAImpl As String, _
        ByVal strDescrTaglia As String, _
        ByVal nIndiceTaglia As Integer _
    ) As Boolean
        Dim strSQL As String = ""

        Try
            ' lInstId fills the instid column right after the company code. The last two values
            ' are joined by "," with no space, which SQL reads the same as ", ".
            strSQL = " INSERT INTO zzassdisp (codditt, instid, tta_codart, tta_codmaga, tta_commeca, tta_fase, tta_quant, tta_fatipork, tta_faanno, " & _
                " tta_faserie, tta_fanumord, tta_fariga, tta_faprogrlp, tta_faprogrpv, tta_faprogrol, tta_fatprogrol, tta_fadatcons, tta_dstipork, " & _
                " tta_dsanno, tta_dsserie, tta_dsnumord, tta_dsriga, tta_dsprogrol, tta_dstprogrol, tta_dsdatcons, tta_fataskid, tta_dsgiac, " & _
                " tta_fissa, tta_commecaord, tta_libera, tta_faimpl, tta_tctaglia, tta_tcindtagl) " & _
                " VALUES (" & CLN__STD.CStrSQL(strDitta) & ", " & lInstId & ", " & CLN__STD.CStrSQL(strCodart) & ", " & nCodmaga & ", " & lCommeca & ", " & nFase & " , " & CLN__STD.CDblSQL(dQuant) & ", " & CLN__STD.CStrSQL(strFATipork) & ", " & nFAAnno & ", " & CLN__STD.CStrSQL(strFASerie) & ", " & lFANumord & ", " & lFARiga & " , " & lFAListProd & ", " & lFAPrevVend & ", " & lFAProgrOL & ", " & lFAProgrOLTMP & ", " & CLN__STD.CDataSQL(dtFADataCons) & " , " & CLN__STD.CStrSQL(strDSTipork) & ", " & nDSAnno & ", " & CLN__STD.CStrSQL(strDSSerie) & ", " & lDSNumord & ", " & lDSRiga & ", " & lDSProgrOL & " , " & lDSProgrOLTMP & ", " & CLN__STD.CDataSQL(dtDSDataCons) & ", " & lFATaskid & ", " & CLN__STD.CStrSQL(strDSGiac) & ", " & CLN__STD.CStrSQL(strFissa) & ", " & lCommecaOrd & " , " & nLibera & ", " & CLN__STD.CStrSQL(strFAImpl) & "," & CLN__STD.CStrSQL(strDescrTaglia) & "," & nIndiceTaglia & ")"
            Execute(strSQL)


            Return True

        Catch ex As System.Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, Me.oApp.InfoError))
        End Try
    End Function

End Class
