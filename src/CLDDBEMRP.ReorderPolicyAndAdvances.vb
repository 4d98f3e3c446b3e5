' Builds and runs SQL for a planning run against one company's tables, keyed by codditt. The
' methods look up article variants and zln_llcode values, relabel one order row's progress
' records, add produced quantity and time, copy reorder-policy parameters into zzdispsca, and read
' grouped demand and 'AO' suggestion totals. Each method concatenates values formatted by CStrSQL,
' CDblSQL or CDataSQL into one statement and runs it with OpenRecordset, which fills the ByRef
' DataTable, or with Execute. Each returns True on success and rethrows any error as a
' SOLNONEXException built by GestError. AddPolRiordDispsca depends on the order of its updates.
' The parameters of SegnalaAnticipi_1_1 and SegnalaAnticipi_1_2 match the grouping keys returned
' by SegnalaAnticipi_1.
Imports System.Data.Common
Imports NamedPipesLib
Imports SOLNONEXDatabase
Imports SytaVan.CLN__STD

Partial Public Class CLDDBEMRP
    Inherits CLDDBTRDB

#Region "Metodi"

#Region "SCOMPOSIZIONE.CLS"

    'SL5C_1
    Public Overridable Function TrattaSL5C_1(strDitta As String, strCodPadre As String, strColorePadr As String, ByRef dttTmp As DataTable, strVarianteTagliaPadre As String) As Boolean

        ' strSQL is declared outside the Try so that the Catch can pass the last statement built
        ' to GestError, and that statement ends up inside the thrown exception.
        Dim strSQL As String = ""
        ' This stays empty unless a size variant is given, and in that case no ar_codvar2 filter
        ' is added.
        Dim strAddWhere1 As String = ""

        Try

            ' The arguments are packed into a list for the custom-function hook, and slot 3 holds
            ' the ByRef table.
            Dim aVar As Object = Nothing
            Dim hsTb As New ArrayList(New Object() {strDitta, strCodPadre, strColorePadr, dttTmp, strVarianteTagliaPadre})
            ' When the hook reports that it handled the call, its result in aVar is returned and
            ' the built-in query is skipped.
            If CLN__STD.CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodInfo.GetCurrentMethod(), hsTb, aVar) Then
                ' The table is read back from slot 3 because the hook can only return the ByRef
                ' argument through the list.
                dttTmp = hsTb(3)
                Return aVar
            End If

            ' With an empty variant the query returns rows for every ar_codvar2 value. For
            ' example, root "X", colour "R" and variant "" return every artico row with root X and
            ' ar_codvar1 R.
            If strVarianteTagliaPadre <> "" Then
                strAddWhere1 = " AND ar_codvar2 = " & CLN__STD.CStrSQL(strVarianteTagliaPadre)
            End If

            strSQL = " SELECT ar_codart FROM artico " & _
                     " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                     " AND ar_codroot = " & CLN__STD.CStrSQL(strCodPadre) & _
                     " AND ar_codvar1 = " & CLN__STD.CStrSQL(strColorePadr) & strAddWhere1

            ' A missing match gives an empty table, and the method still returns True.
            dttTmp = Me.OpenRecordset(strSQL)

            Return True
        Catch ex As Exception

            Throw New SOLNONEXException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function
    'SL5C_2
    Public Overridable Function TrattaSL5C_2(strDitta As String, strCodart As String, strGesFasi As String, nFase As Integer, ByRef dttTmp As DataTable) As Boolean
        Dim strSQL As String = ""
        Try

            ' This reads the zln_llcode rows stored for one article of the company.
            strSQL = " SELECT zln_llcode FROM ZZLLCNEW" & _
                     " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                     " AND zln_codart = " & CLN__STD.CStrSQL(strCodart)

            ' The phase filter is added only when strGesFasi is exactly "S". Any other value
            ' returns rows for all phases, and nFase is then ignored.
            If strGesFasi = "S" Then
                strSQL = strSQL & " AND zln_fase = " & nFase
            End If

            dttTmp = Me.OpenRecordset(strSQL)

            Return True
        Catch ex As Exception

            Throw New SOLNONEXException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError))
        End Try
    End Function

#End Region

#Region "SPOSTAORLISTHT.CLS"

    'SL5D_1
    Public Overridable Function TrattaSL5D_1(strDitta As String, lRigaScrittaOL As Integer, lRigaScrittaDS As Integer, lIIOrlist As Integer, lIIzzatt As Integer, lIIzzass As Integer, bTrattaZZAssdisp As Boolean) As Boolean

        Dim strSQL As String = ""

        Try

            'sposta l'avanzamento di dispsca
            strSQL = " UPDATE zzdispsca SET ttd_tipo = 'H'" & _
                     " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                     " AND ttd_progr = " & lRigaScrittaDS & _
                     " AND ttd_tipo = 'I'"
            Me.Execute(strSQL)

            strSQL = " UPDATE zzdispsca SET ttd_tipo = 'J'" & _
                     " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                     " AND ttd_progr = " & lRigaScrittaDS & _
                     " AND ttd_tipo = 'K'"
            Me.Execute(strSQL)

            'sposta la fase su H di OrList
            strSQL = " UPDATE ttorlist SET ol_tipork = 'O', ol_codlavo = 0" & _
                     " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                     " AND instid = " & lIIOrlist & _
                     " AND ol_progr = " & lRigaScrittaOL
            ' This targets the ttorlist row numbered lRigaScrittaOL in instance lIIOrlist, while
            ' zzdispsca above is matched on lRigaScrittaDS. ol_codlavo is also reset to 0.
            Me.Execute(strSQL)

            ' zzassdisp is touched only when the flag is set, and it is matched on the OL row
            ' number and type H without any instance filter.
            If bTrattaZZAssdisp Then
                strSQL = " UPDATE zzassdisp SET tta_dstipork = 'O'" & _
                         " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                         " AND tta_dstprogrol = " & lRigaScrittaOL & _
                         " AND tta_dstipork = 'H'"
                Me.Execute(strSQL)
            End If

            'elimina le note
            strSQL = " DELETE FROM TTZZATT " & _
                     " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                     " AND instid = " & lIIzzatt & _
                     " AND at_progr = " & lRigaScrittaOL
            ' The rows with the same OL row number are removed from ttzzatt here and from ttzzass
            ' below, each within its own instance id.
            Me.Execute(strSQL)

            'elimina le note
            strSQL = " DELETE FROM TTZZASS " & _
                     " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                     " AND instid = " & lIIzzass & _
                     " AND as_progr = " & lRigaScrittaOL
            Me.Execute(strSQL)

            Return True
        Catch ex As Exception

            Throw New SOLNONEXException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function

#End Region

#Region "GENERAODBC"

    'fase5
    Public Overridable Function TrattaFase5_1(strDitta As String, lIIzzatt As Integer, lProgr As Integer, nFase As Integer, ByRef dttTmp As DataTable) As Boolean
        Dim strSQL As String = ""

        Try
            ' Count(*) with no GROUP BY returns exactly one row even when nothing matches. Totale
            ' is 0 in that case, so a caller can test whether the phase row exists.
            strSQL = " SELECT Count(*) As Totale " & _
                     " FROM ttzzatt " & _
                     " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                     " AND instid = " & lIIzzatt & _
                     " AND at_progr = " & lProgr & _
                     " AND at_fase = " & nFase

            dttTmp = Me.OpenRecordset(strSQL)

            Return True
        Catch ex As Exception

            Throw New SOLNONEXException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' This overload passes 0 for dTemp, so only at_qtapr grows and at_tempesepr gets + 0.
    ''' </summary>
    Public Overridable Function TrattaFase5_2(strDitta As String, lIIzzatt As Integer, lProgr As Integer, nFase As Integer, dQuant As Decimal) As Boolean
        Try
            Return TrattaFase5_2(strDitta, lIIzzatt, lProgr, nFase, dQuant, 0)
        Catch ex As Exception

            ' No statement exists at this level, so an empty string is given to GestError.
            Throw New SOLNONEXException(CLN__STD.GestError(ex, Me, "", oApp.InfoError))
        End Try
    End Function

    Public Overridable Function TrattaFase5_2(strDitta As String, lIIzzatt As Integer, lProgr As Integer, nFase As Integer, dQuant As Decimal, dTemp As Decimal) As Boolean
        Dim strSQL As String = ""

        Try
            Dim aVar As Object = Nothing
            Dim hsTb As New ArrayList(New Object() {strDitta, lIIzzatt, lProgr, nFase, dQuant, dTemp})
            ' The hook receives all six values, and when it handles the call its aVar is returned
            ' in place of the update.
            If CLN__STD.CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodInfo.GetCurrentMethod(), hsTb, aVar) Then
                Return aVar
            End If

            ' The values are added to the stored ones rather than overwriting them. For example,
            ' at_qtapr 10 and dQuant 2.5 give 12.5, and a negative amount lowers the total.
            strSQL = " UPDATE ttzzatt " & _
                     " SET at_qtapr = at_qtapr + " & CLN__STD.CDblSQL(dQuant) & _
                     " , at_tempesepr = at_tempesepr + " & CLN__STD.CDblSQL(dTemp) & _
                     " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                     " AND instid = " & lIIzzatt & _
                     " AND at_progr = " & lProgr & _
                     " AND at_fase = " & nFase

            ' If no ttzzatt row matches the instance, progressive and phase, nothing changes and
            ' the method still returns True.
            Me.Execute(strSQL)

            Return True
        Catch ex As Exception

            Throw New SOLNONEXException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function

#End Region

#Region "SL2PPIANI.CLS"

    'AddPolRiordDispsca
    Public Overridable Function AddPolRiordDispsca(strDitta As String, bEscludiArtmaga As Boolean, bTcp As Boolean) As Boolean
        Dim nCount As Integer
        Dim strSQL As String = ""

        Try
            ' The first pass covers articles without sizes (ar_codtagl = 0) and copies the eight
            ' policy fields from artico onto every matching zzdispsca row.
            strSQL = " UPDATE zzdispsca " & _
                     " SET zzdispsca.ttd_polriord = artico.ar_polriord, zzdispsca.ttd_scomin = artico.ar_scomin, zzdispsca.ttd_scomax = artico.ar_scomax, " & _
                     " zzdispsca.ttd_minord = artico.ar_minord, zzdispsca.ttd_sublotto = artico.ar_sublotto, zzdispsca.ttd_maxlotto = artico.ar_maxlotto, " & _
                     " zzdispsca.ttd_ggragg = artico.ar_ggragg, zzdispsca.ttd_perragg = artico.ar_perragg " & _
                     " FROM zzdispsca INNER JOIN artico ON zzdispsca.codditt = artico.codditt AND zzdispsca.ttd_codart = artico.ar_codart" & _
                     " WHERE artico.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                     " AND artico.ar_codtagl = 0"

            Me.Execute(strSQL)

            ' For sized articles, each size index from 1 to 24 gets its own statement. The index
            ' picks the articotc columns through Format(nCount, "00"), so nCount 7 reads art_sm07,
            ' art_sx07 and art_mo07 for rows with ttd_tcindtagl 7, and the remaining fields still
            ' come from artico.
            If bTcp Then
                For nCount = 1 To 24
                    strSQL = " UPDATE zzdispsca " & _
                             " SET zzdispsca.ttd_polriord = artico.ar_polriord, zzdispsca.ttd_scomin = articotc.art_sm" & Format(nCount, "00") & _
                             " , zzdispsca.ttd_scomax = articotc.art_sx" & Format(nCount, "00") & _
                             ", zzdispsca.ttd_minord = articotc.art_mo" & Format(nCount, "00") & _
                             " , zzdispsca.ttd_sublotto = artico.ar_sublotto, zzdispsca.ttd_maxlotto = artico.ar_maxlotto, zzdispsca.ttd_ggragg = artico.ar_ggragg, " & _
                             " zzdispsca.ttd_perragg = artico.ar_perragg " & _
                             " FROM (zzdispsca INNER JOIN artico ON zzdispsca.codditt = artico.codditt AND zzdispsca.ttd_codart = artico.ar_codart) " & _
                             " INNER JOIN articotc ON zzdispsca.codditt = articotc.codditt AND zzdispsca.ttd_codart = articotc.art_codart " & _
                             " WHERE artico.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                             " AND artico.ar_codtagl <> 0 " & _
                             " AND zzdispsca.ttd_tcindtagl = " & nCount

                    Me.Execute(strSQL)
                Next nCount
            End If

            ' The artmaga pass runs after the artico passes, so a row that has a matching article,
            ' phase and warehouse record takes those values. Because of the inner join, rows
            ' without such a record keep the values copied from artico.
            If Not bEscludiArtmaga Then
                strSQL = " UPDATE zzdispsca " & _
                         " SET zzdispsca.ttd_polriord = artmaga.am_polriord, zzdispsca.ttd_scomin = artmaga.am_scomin, zzdispsca.ttd_scomax = artmaga.am_scomax, " & _
                         " zzdispsca.ttd_minord = artmaga.am_minord, zzdispsca.ttd_sublotto = artmaga.am_sublotto, zzdispsca.ttd_maxlotto = artmaga.am_maxlotto, " & _
                         " zzdispsca.ttd_ggragg = artmaga.am_ggragg, zzdispsca.ttd_perragg = artmaga.am_perragg " & _
                         " FROM (zzdispsca INNER JOIN artico ON zzdispsca.codditt = artico.codditt AND zzdispsca.ttd_codart = artico.ar_codart) " & _
                         " INNER JOIN artmaga ON zzdispsca.codditt = artmaga.codditt AND zzdispsca.ttd_codart = artmaga.am_codart AND zzdispsca.ttd_faseterz = artmaga.am_fase AND zzdispsca.ttd_codmaga = artmaga.am_codmaga" & _
                         " WHERE artmaga.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                         " AND artico.ar_codtagl = 0"

                Me.Execute(strSQL)

                ' This is the per-size counterpart for warehouse data. The three size-indexed
                ' fields come from artmatc columns amt_smNN, amt_sxNN and amt_moNN, and the rest
                ' come from artmaga.
                If bTcp Then
                    For nCount = 1 To 24
                        ' artmatc is matched on article, phase and warehouse, like artmaga.
                        strSQL = " UPDATE zzdispsca " & _
                                 " SET zzdispsca.ttd_polriord = artmaga.am_polriord, zzdispsca.ttd_scomin = artmatc.amt_sm" & Format(nCount, "00") & _
                                 " , zzdispsca.ttd_scomax = artmatc.amt_sx" & Format(nCount, "00") & _
                                 ", zzdispsca.ttd_minord = artmatc.amt_mo" & Format(nCount, "00") & _
                                 " , zzdispsca.ttd_sublotto = artmaga.am_sublotto, zzdispsca.ttd_maxlotto = artmaga.am_maxlotto, zzdispsca.ttd_ggragg = artmaga.am_ggragg," & _
                                 " zzdispsca.ttd_perragg = artmaga.am_perragg " & _
                                 " FROM ((zzdispsca INNER JOIN artico ON zzdispsca.codditt = artico.codditt AND zzdispsca.ttd_codart = artico.ar_codart) " & _
                                 " INNER JOIN artmaga ON zzdispsca.codditt = artmaga.codditt AND zzdispsca.ttd_codart = artmaga.am_codart AND zzdispsca.ttd_faseterz = artmaga.am_fase AND zzdispsca.ttd_codmaga = artmaga.am_codmaga)" & _
                                 " INNER JOIN artmatc ON zzdispsca.codditt = artmatc.codditt AND zzdispsca.ttd_codart = artmatc.amt_codart AND zzdispsca.ttd_faseterz = artmatc.amt_fase AND zzdispsca.ttd_codmaga = artmatc.amt_codmaga" & _
                                 " WHERE artmaga.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                                 " AND artico.ar_codtagl <> 0 " & _
                                 " AND zzdispsca.ttd_tcindtagl = " & nCount

                        Me.Execute(strSQL)
                    Next nCount
                End If
            End If

            'si traduce in Fisso
            strSQL = " UPDATE zzdispsca " & _
                     " SET zzdispsca.ttd_polriord = 'F' " & _
                     " FROM zzdispsca INNER JOIN tabmaga ON zzdispsca.codditt = tabmaga.codditt AND zzdispsca.ttd_codmaga = tabmaga.tb_codmaga " & _
                     " WHERE tabmaga.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                     " AND tabmaga.tb_appscmin = 'N' AND zzdispsca.ttd_polriord = 'M'"

            ' In warehouses with tb_appscmin = 'N', policy M becomes F here and N becomes G in the
            ' next statement.
            Me.Execute(strSQL)

            strSQL = " UPDATE zzdispsca " & _
                     " SET zzdispsca.ttd_polriord = 'G' " & _
                     " FROM zzdispsca INNER JOIN tabmaga ON zzdispsca.codditt = tabmaga.codditt AND zzdispsca.ttd_codmaga = tabmaga.tb_codmaga " & _
                     " WHERE tabmaga.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                     " AND tabmaga.tb_appscmin = 'N' AND zzdispsca.ttd_polriord = 'N'"

            Me.Execute(strSQL)

            ' Warehouses with tb_applotti = 'N' turn F, O and M into G. Because this runs after
            ' the update above, an M row in a warehouse with both flags 'N' becomes F there and then
            ' G here.
            strSQL = " UPDATE zzdispsca " & _
                     " SET zzdispsca.ttd_polriord = 'G' " & _
                     " FROM zzdispsca INNER JOIN tabmaga ON zzdispsca.codditt = tabmaga.codditt AND zzdispsca.ttd_codmaga = tabmaga.tb_codmaga " & _
                     " WHERE tabmaga.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                     " AND tabmaga.tb_applotti = 'N' AND zzdispsca.ttd_polriord IN ('F','O','M')"

            ' The remaining order-dependent policy rewrites come next, for phases other than the
            ' last.
            Me.Execute(strSQL)

            'si traduce in Fisso nel caso di fase non ultima ed ordinativo interno
            strSQL = " UPDATE zzdispsca" & _
                     " SET zzdispsca.ttd_polriord = 'F' " & _
                     " FROM zzdispsca INNER JOIN artico ON zzdispsca.codditt = artico.codditt AND zzdispsca.ttd_codart = artico.ar_codart " & _
                     " WHERE artico.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                     " AND artico.ar_gesfasi = 'S' " & _
                     " AND zzdispsca.ttd_faseterz <> artico.ar_ultfase AND zzdispsca.ttd_polriord = 'M'" & _
                     " AND NOT EXISTS (SELECT am_fase FROM artmaga " & _
                     " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                     " AND am_codart = zzdispsca.ttd_codart " & _
                     " AND am_fase = zzdispsca.ttd_faseterz " & _
                     " AND am_codmaga = zzdispsca.ttd_codmaga)"

            ' For phase-managed articles, an M row on any phase other than ar_ultfase becomes F,
            ' but only when artmaga has no record for that article, phase and warehouse. A row
            ' with such a record keeps the policy it was given. An M row already changed by the
            ' warehouse rules above is no longer M and is left alone.
            Me.Execute(strSQL)

            'si traduce in Giorni nel caso di fase non ultima ed ordinativo interno
            strSQL = " UPDATE zzdispsca" & _
                     " SET zzdispsca.ttd_polriord = 'G' " & _
                     " FROM zzdispsca INNER JOIN artico ON zzdispsca.codditt = artico.codditt AND zzdispsca.ttd_codart = artico.ar_codart " & _
                     " WHERE artico.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                     " AND artico.ar_gesfasi = 'S' " & _
                     " AND zzdispsca.ttd_faseterz <> artico.ar_ultfase AND zzdispsca.ttd_polriord = 'N'" & _
                     " AND NOT EXISTS (SELECT am_fase FROM artmaga " & _
                     " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                     " AND am_codart = zzdispsca.ttd_codart " & _
                     " AND am_fase = zzdispsca.ttd_faseterz " & _
                     " AND am_codmaga = zzdispsca.ttd_codmaga)"

            ' This is the same rule for policy N, which becomes G.
            Me.Execute(strSQL)

            Return True
        Catch ex As Exception

            Throw New SOLNONEXException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function

#End Region

#Region "Anticipi_1"

    'segnalagg
    Public Overridable Function SegnalaAnticipi_1(strDitta As String, dtMinAntPost As Date, bFiltroArticoli As Boolean, lIITTstlocs As Integer, ByRef dttTmp As DataTable) As Boolean
        Dim strSQL As String = ""

        Try
            ' The two halves of the UNION ALL split on dtMinAntPost. Rows dated on or before it
            ' collapse into one row per key, with the latest date and the summed quantity. Later
            ' rows get one row per key and date. For example, with a limit of day 10, rows on day
            ' 3 (qty 5) and day 8 (qty 4) give one row dated day 8 with Quant 9.
            strSQL = " SELECT ttd_codart, ttd_faseterz, ttd_tcindtagl, max(ttd_tctaglia) As Taglia, ttd_codmaga, ttd_commeca," & _
                     " Max(ttd_datcons) AS Datcons, " & _
                     " Sum(ttd_quant) AS Quant, Min(ttd_polriord) AS Polriord, Min(ttd_minord) AS Minord, Min(ttd_scomin) AS Scomin, Min(ttd_scomax) AS Scomax, " & _
                     " Min(ar_ggant) AS GGant " & _
                     " FROM zzdispsca INNER JOIN artico ON zzdispsca.codditt = artico.codditt AND zzdispsca.ttd_codart = artico.ar_codart " & _
                     " WHERE artico.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                     " AND ar_ggant > 0 AND ar_consmrp = 'S' AND ttd_datcons <= " & CLN__STD.CDataSQL(dtMinAntPost) & " " 'dipende da Preferenze

            ' The article filter is applied in both halves because each SELECT of the UNION ALL
            ' has its own WHERE clause.
            If bFiltroArticoli Then
                strSQL = strSQL & "AND ttd_codart IN (SELECT tt_codart FROM ttstlocs WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                                  " AND instid = " & lIITTstlocs & ") "
            End If

            ' Min picks one policy, minimum-order and stock value when rows of the same group hold
            ' different ones.
            strSQL = strSQL & "GROUP BY ttd_codart, ttd_faseterz, ttd_tcindtagl, ttd_codmaga, ttd_commeca " & _
                     " UNION ALL " & _
                     "SELECT ttd_codart, ttd_faseterz, ttd_tcindtagl, max(ttd_tctaglia) As Taglia, ttd_codmaga, ttd_commeca, " & _
                     "ttd_datcons AS Datcons, " & _
                     "Sum(ttd_quant) AS Quant, Min(ttd_polriord) AS Polriord, Min(ttd_minord) AS Minord, Min(ttd_scomin) AS Scomin, Min(ttd_scomax) AS Scomax, " & _
                     "Min(ar_ggant) AS GGant " & _
                     " FROM zzdispsca INNER JOIN artico ON zzdispsca.codditt = artico.codditt AND zzdispsca.ttd_codart = artico.ar_codart " & _
                     " WHERE artico.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                     " AND ar_ggant > 0 AND ar_consmrp = 'S' AND ttd_datcons > " & CLN__STD.CDataSQL(dtMinAntPost) & " " 'dipende da Preferenze

            If bFiltroArticoli Then
                strSQL = strSQL & "AND ttd_codart IN (SELECT tt_codart FROM ttstlocs WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                                  " AND instid = " & lIITTstlocs & ") "
            End If

            ' The ORDER BY sorts the whole union by the Datcons alias. For each key, the collapsed
            ' row comes first, since its date is on or before dtMinAntPost and every other row of
            ' that key is later.
            strSQL = strSQL & "GROUP BY ttd_codart, ttd_faseterz, ttd_tcindtagl, ttd_codmaga, ttd_commeca, ttd_datcons " & _
                     "ORDER BY ttd_codart, ttd_faseterz, ttd_tcindtagl, ttd_codmaga, ttd_commeca, datcons "

            dttTmp = Me.OpenRecordset(strSQL)

            Return True
        Catch ex As Exception

            Throw New SOLNONEXException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function
    'segnalagg_1_1
    Public Overridable Function SegnalaAnticipi_1_1(strDitta As String, strCodart As String, nFase As Integer, nIndTagl As Integer, _
                                                    nCodmaga As Integer, nCommeca As Integer, dtDatCons As Date, ByRef dttTmp As DataTable) As Boolean
        Dim strSQL As String = ""

        Try
            ' The phase is matched against tts_fase and the warehouse against tts_codmaga1.
            ' SUM over no matching rows gives one row with a null TotAntic, not an empty table.
            strSQL = " SELECT sum(tts_quant2) as TotAntic " & _
                     " FROM zzsuggaz " & _
                     " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                     " AND tts_tiposugg = 'AO'" & _
                     " AND tts_codart = " & CLN__STD.CStrSQL(strCodart) & _
                     " AND tts_fase = " & nFase & _
                     " AND tts_tcindtagl = " & nIndTagl & _
                     " AND tts_codmaga1 = " & nCodmaga & _
                     " AND tts_commeca = " & nCommeca & _
                     " AND tts_datcons1 = " & CLN__STD.CDataSQL(dtDatCons)

            ' Only suggestions dated exactly dtDatCons are summed, so a caller must treat a null
            ' TotAntic as zero.
            dttTmp = Me.OpenRecordset(strSQL)

            Return True
        Catch ex As Exception

            Throw New SOLNONEXException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError))
        End Try
    End Function
    'segnalagg_1_2
    Public Overridable Function SegnalaAnticipi_1_2(strDitta As String, strCodart As String, nFase As Integer, nIndTagl As Integer, _
                                                    nCodMaga As Integer, nCommeca As Integer, dtDatIni As Date, dtDatFin As Date, ByRef dttTmp As DataTable) As Boolean
        Dim strSQL As String = ""

        Try

            ' The date window is half-open: later than dtDatIni and up to and including dtDatFin.
            ' For example, day 10 to day 15 selects rows of days 11 to 15. Only the listed
            ' ttd_tipo values with a positive quantity are returned, in date order.
            strSQL = " SELECT ttd_quant, ttd_tipo, ttd_tipork, ttd_numord, ttd_serie, ttd_anno, ttd_riga, ttd_progrol, ttd_ump, ttd_quant, ttd_datcons, " & _
                     " ttd_codmaga, ttd_faseterz, ttd_tcindtagl, ttd_tctaglia, ttd_commeca, ttd_subcommeca  " & _
                     " FROM zzdispsca " & _
                     " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                     " AND ttd_codart = " & CLN__STD.CStrSQL(strCodart) & _
                     " AND ttd_faseterz = " & nFase & _
                     " AND ttd_tcindtagl = " & nIndTagl & _
                     " AND ttd_codmaga = " & nCodMaga & _
                     " AND ttd_commeca = " & nCommeca & _
                     " AND (ttd_datcons > " & CDataSQL(dtDatIni) & _
                     " AND ttd_datcons <= " & CDataSQL(dtDatFin) & ")" & _
                     " AND ttd_tipo IN ('B', 'C', 'D', 'E', 'F', 'G', '$') AND ttd_quant > 0 " & _
                     " ORDER BY ttd_datcons "

            dttTmp = Me.OpenRecordset(strSQL)

            Return True
        Catch ex As Exception

            Throw New SOLNONEXException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError))
        End Try
    End Function
    'segnalagg_1_2_1
    Public Overridable Function SegnalaAnticipi_1_2_1(strDitta As String, strAddWhere As String, ByRef dttTmp As DataTable) As Boolean
        Dim strSQL As String = ""

        Try
            ' strAddWhere is appended verbatim, so it must start with a space and an AND to form
            ' valid SQL, and an empty value sums every 'AO' suggestion of the company. As with
            ' SegnalaAnticipi_1_1, no match gives one row with a null total.
            strSQL = " SELECT sum(tts_quant2) as TotAntic " & _
                     " FROM zzsuggaz " & _
                     " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                     " AND tts_tiposugg = 'AO'" & _
                     strAddWhere

            dttTmp = Me.OpenRecordset(strSQL)

            Return True
        Catch ex As Exception

            Throw New SOLNONEXException(CLN__STD.GestError(ex, Me, strSQL, oApp.InfoError))
        End Try
    End Function

#End Region

#End Region

End Class
