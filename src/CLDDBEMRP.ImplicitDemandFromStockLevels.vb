' Builds implicit MRP demand rows from reorder-point settings. For every warehouse with
' tb_appscmin = 'S', each article with ar_consmrp = 'S' whose reorder policy is 'M' or 'N' gets
' one zzdomind row, with a quantity taken from its stock parameters. CreaDomind8_16 walks the
' warehouses and runs two passes for each: one for articles without phases and one for each phase
' of phased articles. When bTcp is set, it repeats the same two passes for each of 24 variant
' indexes read from articotc and artmatc. Parameters come from artmaga, or from artico when no
' artmaga row exists or bEscludiArtmaga is set. Rejections are appended to the ByRef strErr, and
' inserted rows are added to lRow.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient

Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP
Imports SytaVan.CLE__CNF
Imports SytaVan.CLE__LEG
Imports SytaVan.CLE__CLT

Partial Public Class CLDDBEMRP
    Inherits CLDDBTRDB


#Region " Metodi "


#Region "Inserimento fabbisogni impliciti"

    '************************************
    'Funzione CreaDomind8_16
    'Nuovo calcolo fabbisogni impliciti 
    '************************************
    Public Overridable Function CreaDomind8_16(ByVal strDitta As String, ByVal bTcp As Boolean, ByVal bIncludiArtNoInventario As Boolean, ByVal bEscludiArtmaga As Boolean, ByVal boptTipofabimp() As Boolean, _
                                               ByVal strH As String, ByVal nchkPrenotDisp As Integer, ByVal strDatelab As String, ByVal bNuovaGestROP As Boolean, _
                                               ByVal lCommessaPredef As Integer, ByRef lRow As Integer, ByRef strErr As String) As Boolean

        ' trven holds the selected warehouse rows and drives the outer loop. ts is reloaded for
        ' every article pass and td for every artmaga lookup. Each is cleared and disposed after
        ' use and then replaced by the next OpenRecordset result.
        Dim trven As New DataTable
        Dim ts As New DataTable
        Dim td As New DataTable
        ' strSQL always holds the most recently built statement. The Catch hands this same text to
        ' GestError, so reusing one variable for every query keeps the error report tied to the
        ' last SQL prepared.
        Dim strSQL As String = ""
        Dim i As Integer
        Dim nMagaz As Integer
        Dim nFase As Integer
        Dim strArtic As String
        Dim strTPRiord As String
        Dim dScomin As Decimal
        Dim dScomax As Decimal
        Dim dMinord As Decimal
        Dim dQta As Decimal
        Dim dSublotto As Decimal
        ' dFabbisogno is dScomin passed through ArrDbl with 3. Only policy 'M' feeds it to
        ' CalcolaLotto; policy 'N' ignores it and uses dScomax directly.
        Dim dFabbisogno As Decimal
        ' bRileva gates the renaming of non-final phase policies to 'F' and 'G'. It is reset to
        ' True at the start of every phase row, in both the untagged and the variant phase passes.
        Dim bRileva As Boolean

        ' The method only ever returns True. Any failure in a query, an insert or a conversion
        ' leaves through the Catch as an NTSException, and lRow keeps whatever counts were added
        ' before the failure.
        Try

            'ricavo i magazzini
            strSQL = " SELECT tb_codmaga FROM tabmaga" & _
                     " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                     " AND tb_appscmin = 'S'"
            ' An empty strH selects every flagged warehouse. Otherwise the caller's list is
            ' normalised by ListaCodiciMagazzino, so an input such as 1,'5' becomes AND tb_codmaga
            ' IN (1, 5) when NTSCInt reads those texts as 1 and 5.
            If Not strH = "" Then
                strSQL = strSQL & " AND tb_codmaga IN (" & ListaCodiciMagazzino(strH) & ")"
            End If
            trven = Me.OpenRecordset(strSQL)

            ' With no flagged warehouse, nothing is queried or inserted and the method still
            ' returns True with lRow unchanged.
            If trven.Rows.Count > 0 Then
                ' Each warehouse is processed independently. It gets the untagged non-phase pass,
                ' the untagged phase pass and, if bTcp is set, 24 pairs of tagged passes, all
                ' inserting rows with that warehouse's code.
                For Nriga As Integer = 0 To trven.Rows.Count - 1
                    'leggo articolo fase zero
                    strSQL = " SELECT ar_codart, ar_unmis, ar_tipoopz, ar_polriord, ar_scomin, ar_scomax, ar_minord, ar_gescomm, ar_gesfasi, ar_ultfase, ar_sublotto" & _
                             " FROM artico" & _
                             " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                             " AND (ar_consmrp = 'S') AND (ar_tipoopz = ' ' OR ar_tipoopz = 'O')" & _
                             " AND (ar_gesfasi = 'N') AND ar_codtagl = 0 " & _
                             " AND ar_codart NOT IN (SELECT ap_codart FROM artpro" & _
                                                    " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                                                    " AND ap_magaz = " & CLN__STD.NTSCInt(trven.Rows(Nriga).Item("tb_codmaga")) & ") "
                    ' The phase-zero query keeps articles with no phases, no size table
                    ' (ar_codtagl = 0) and option type blank or 'O'. It drops any article that has
                    ' an artpro row for this warehouse. With bEscludiArtmaga the policy filter is
                    ' also pushed into SQL, since in that mode the artico policy is final and only
                    ' 'M' and 'N' would survive anyway.
                    If bEscludiArtmaga Then
                        strSQL = strSQL & " AND (artico.ar_polriord = 'N' OR artico.ar_polriord = 'M')"
                    End If
                    ' ts now lists this warehouse's candidate articles for the phase-zero pass,
                    ' one row per article.
                    ts = Me.OpenRecordset(strSQL)
                    If ts.Rows.Count > 0 Then
                        ' For each article, the policy and quantities are resolved, the article is
                        ' filtered, and at most one zzdomind row is inserted. Every skip jumps to
                        ' prossimo, which moves on to the next article.
                        For righe As Integer = 0 To ts.Rows.Count - 1
                            'leggo articolo da magaz fase zero 

                            strArtic = CLN__STD.NTSCStr(ts.Rows(righe).Item("ar_codart"))
                            ' nMagaz is read again from the current warehouse row for each
                            ' article. It is used in the artmaga lookup, in every message and in
                            ' the insert.
                            nMagaz = CLN__STD.NTSCInt(trven.Rows(Nriga).Item("tb_codmaga"))
                            If CLN__STD.NTSCInt(ts.Rows(righe).Item("ar_ultfase")) = 0 And _
                               CLN__STD.NTSCStr(ts.Rows(righe).Item("ar_gesfasi")) = "S" Then
                                strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strArtic & "' gestito a fasi, senza indicazione, sull'anagrafica, dell'ultima fase."
                            End If
                            'se devo escludere articoli da TABMAGA non leggo da ARTMAGA
                            If bEscludiArtmaga Then

                                ' In this mode, policy, minimum order, minimum and maximum stock
                                ' and sub-lot all come from artico. Any artmaga settings for this
                                ' warehouse are ignored.
                                strTPRiord = CLN__STD.NTSCStr(ts.Rows(righe).Item("ar_polriord"))
                                dMinord = CLN__STD.NTSCDec(ts.Rows(righe).Item("ar_minord"))
                                dScomin = CLN__STD.NTSCDec(ts.Rows(righe).Item("ar_scomin"))
                                dScomax = CLN__STD.NTSCDec(ts.Rows(righe).Item("ar_scomax"))
                                dSublotto = CLN__STD.NTSCDec(ts.Rows(righe).Item("ar_sublotto"))
                            Else
                                'leggo articolo/magazzino fase 0
                                strSQL = " SELECT am_scomin, am_scomax, am_minord, am_polriord, am_sublotto" & _
                                                                " FROM artmaga" & _
                                                                " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                                                                " AND am_codart = " & CLN__STD.CStrSQL(strArtic) & _
                                                                " AND am_fase = 0 " & _
                                                                " AND am_codmaga = " & nMagaz

                                ' artmaga is looked up for phase 0 of this article in this
                                ' warehouse. Only the first returned row is read.
                                td = Me.OpenRecordset(strSQL)
                                ' Without an artmaga row, the article-level values from artico are
                                ' used, so a warehouse with no specific settings inherits the
                                ' master data.
                                If td.Rows.Count = 0 Then
                                    'se non trovo magazzino leggo da articolo
                                    strTPRiord = CLN__STD.NTSCStr(ts.Rows(righe).Item("ar_polriord"))
                                    dMinord = CLN__STD.NTSCDec(ts.Rows(righe).Item("ar_minord"))
                                    dScomin = CLN__STD.NTSCDec(ts.Rows(righe).Item("ar_scomin"))
                                    dScomax = CLN__STD.NTSCDec(ts.Rows(righe).Item("ar_scomax"))
                                    dSublotto = CLN__STD.NTSCDec(ts.Rows(righe).Item("ar_sublotto"))
                                Else
                                    ' When an artmaga row exists, all five values come from it,
                                    ' policy included. A warehouse can therefore give an article a
                                    ' different policy than artico, or one other than 'M'/'N',
                                    ' which excludes the article here.
                                    strTPRiord = CLN__STD.NTSCStr(td.Rows(0).Item("am_polriord"))
                                    dMinord = CLN__STD.NTSCDec(td.Rows(0).Item("am_minord"))
                                    dScomin = CLN__STD.NTSCDec(td.Rows(0).Item("am_scomin"))
                                    dScomax = CLN__STD.NTSCDec(td.Rows(0).Item("am_scomax"))
                                    dSublotto = CLN__STD.NTSCDec(td.Rows(0).Item("am_sublotto"))
                                End If
                                ' td is released before the next article's lookup replaces it.
                                td.Clear()
                                td.Dispose()
                            End If
                            'se non ho una politica di riordino che impone il calcolo dei fabbisogni implicit 
                            'devo uscire
                            If Not (strTPRiord = "M") And Not (strTPRiord = "N") Then
                                ' Only policies 'M' (reorder point with lot) and 'N' (reorder
                                ' point rebuilding stock) produce implicit demand. Any other
                                ' value, including blank, skips the article with no message in
                                ' strErr.
                                GoTo prossimo
                            End If
                            'esclusione articoli con commessa se non ho selezionato commessa obbligatoria
                            If CLN__STD.NTSCStr(ts.Rows(righe).Item("ar_gescomm")) = "S" And
                               lCommessaPredef = 0 Then
                                ' An article managed by job order (ar_gescomm = 'S') needs a
                                ' default job. When lCommessaPredef is 0 the article is skipped
                                ' silently; otherwise the insert writes lCommessaPredef into
                                ' tti_commeca, and 0 for articles without job management.
                                GoTo prossimo
                            End If
                            'esclusione articoli con ultima fase definita ma non ho selezionato commessa ultima fase obbligatoria
                            If CLN__STD.NTSCStr(ts.Rows(righe).Item("ar_gesfasi")) = "S" And _
                               CLN__STD.NTSCInt(ts.Rows(righe).Item("ar_ultfase")) = 0 Then
                                GoTo prossimo
                            End If

                            ' The minimum stock, prepared here, is the requirement handed to
                            ' CalcolaLotto in the 'M' branch.
                            dFabbisogno = CLN__STD.ArrDbl(dScomin, 3)

                            ' This branch sets dQta, which is written to both tti_colli and
                            ' tti_quant. Each rejected case appends a message to strErr, preceded
                            ' by a line break, and skips the article.
                            Select Case strTPRiord
                                Case "M"
                                    ' Policy 'M' needs a positive minimum order; a dMinord of 0 or
                                    ' less rejects the article. Otherwise CalcolaLotto receives
                                    ' the requirement, the minimum order and the sub-lot, and its
                                    ' result is the quantity written.
                                    If dMinord <= 0 Then
                                        strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strArtic & "', magazzino " & nMagaz & ": la politica di riordino è gestita 'A punto di riordino con lotto' e non è inserita la quantità minima ordinabile. Articolo scartato."
                                        GoTo prossimo
                                    Else
                                        'calcolo qta in base a fabbisogno e lotto di riordino
                                        dQta = CalcolaLotto(dFabbisogno, dMinord, dSublotto)
                                    End If
                                Case "N"
                                    ' Policy 'N' writes the maximum stock itself as the quantity,
                                    ' so a maximum of 0 or less is rejected first.
                                    If dScomax <= 0 Then
                                        strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strArtic & "', magazzino " & nMagaz & ": la politica di riordino è gestita 'A punto di riordino ricost. scorte' e non è inserita la quantità di scorta massima. Articolo scartato."
                                        GoTo prossimo
                                    End If
                                    ' The maximum must also be strictly above the minimum. With
                                    ' scomin 10 and scomax 50 the result is dQta = 50; with scomin
                                    ' 50 and scomax 50 the article is rejected with this message.
                                    If dScomax <= dScomin Then
                                        strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strArtic & "', magazzino " & nMagaz & ": la politica di riordino è gestita 'A punto di riordino ricost. scorte' e la scorta minima è uguale o supera la scorta massima. Articolo scartato."
                                        GoTo prossimo
                                    Else
                                        ' Beyond this check, the minimum stock plays no part in
                                        ' the 'N' quantity.
                                        dQta = dScomax
                                    End If
                            End Select

                            'scrivo record su tabella temporanea
                            strSQL = "INSERT INTO zzdomind (codditt, tti_codart, tti_codmaga, tti_datcons, tti_tipork, tti_anno, tti_serie, tti_numord, tti_riga, tti_progrlp, tti_progrpv, tti_coddb, tti_tipoopz, tti_unmis, tti_ump, tti_colli, tti_quant, tti_commeca, tti_subcommeca, tti_lotto, tti_codclie, tti_datord, tti_faseterz) " & _
                                                                "VALUES (" & CLN__STD.CStrSQL(strDitta) & _
                                                                                ", " & CLN__STD.CStrSQL(strArtic) & _
                                                                                ", " & nMagaz & _
                                                                                ", " & CLN__STD.CDataSQL(strDatelab) & _
                                                                                ", ' '" & _
                                                                                ", 0" & _
                                                                                ", ' '" & _
                                                                                ", 0" & _
                                                                                ", 0" & _
                                                                                ", 0" & _
                                                                                ", 0" & _
                                                                                ", " & CLN__STD.CStrSQL(strArtic) & _
                                                                                ", '" & CLN__STD.NTSCStr(ts.Rows(righe).Item("ar_tipoopz")) & "'" & _
                                                                                ", " & CLN__STD.CStrSQL(ts.Rows(righe).Item("ar_unmis")) & _
                                                                                ", " & CLN__STD.CStrSQL(ts.Rows(righe).Item("ar_unmis")) & _
                                                                                ", " & CLN__STD.CDblSQL(dQta) & _
                                                                                ", " & CLN__STD.CDblSQL(dQta) & _
                                                                                ", " & CLN__STD.NTSCInt(IIf(CLN__STD.NTSCStr(ts.Rows(righe).Item("ar_gescomm")) = "S", lCommessaPredef, 0)) & _
                                                                                ", ' '" & _
                                                                                ", 1" & _
                                                                                ", 0" & _
                                                                                ", " & CLN__STD.CDataSQL(strDatelab) & _
                                                                                ", 0)"

                            ' The inserted row uses strDatelab as both delivery and order date. It
                            ' also stores the article code as tti_coddb, the article unit in both
                            ' unit fields, tti_lotto 1 and tti_faseterz 0. Execute's result is
                            ' added to the ByRef lRow, so the caller's count grows across every
                            ' pass and warehouse.
                            lRow = lRow + Me.Execute(strSQL)
' Every skip in the phase-zero loop lands here. No reset is needed, because the next article
' reassigns the policy and quantities on each path before using them.
prossimo:
                        Next
                    End If
                    ' ts is emptied before the phased-article query for the same warehouse
                    ' replaces it.
                    ts.Clear()
                    ts.Dispose()

                    'faccio anche fasi
                    strSQL = " SELECT ar_codart, af_fase, ar_unmis, ar_tipoopz, ar_polriord, ar_scomin, ar_scomax, ar_minord, ar_gescomm, ar_gesfasi, ar_ultfase, ar_sublotto" & _
                             " FROM artico, artfasi" & _
                             " WHERE artico.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                             " AND artico.codditt = artfasi.codditt " & _
                             " AND artico.ar_codart = artfasi.af_codart " & _
                             " AND (ar_consmrp = 'S') AND (ar_tipoopz = ' ' OR ar_tipoopz = 'O')" & _
                             " AND (ar_gesfasi = 'S') AND ar_codtagl = 0 " & _
                             " AND (NOT EXISTS (SELECT ap_codart FROM artpro" & _
                                              " WHERE artpro.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                                              " AND ap_codart = ar_codart AND ap_fase = af_fase" & _
                                              " AND ap_magaz = " & CLN__STD.NTSCInt(trven.Rows(Nriga).Item("tb_codmaga")) & ")) "
                    ' The phase query joins artico with artfasi, giving one row per phase of each
                    ' article with ar_gesfasi = 'S' and ar_codtagl = 0. It drops only the
                    ' article-phase pairs that have an artpro row for this warehouse, so one phase
                    ' can be excluded while the others are kept.
                    If bEscludiArtmaga Then
                        strSQL = strSQL & "AND (artico.ar_polriord = 'N' OR artico.ar_polriord = 'M')"
                    End If
                    ' ts now holds one row per article phase for this warehouse.
                    ts = Me.OpenRecordset(strSQL)
                    If ts.Rows.Count > 0 Then
                        ' Each row is one article phase and goes through the same resolution and
                        ' checks as the phase-zero pass. The phase number is carried into the
                        ' artmaga lookup, the messages and tti_faseterz.
                        For righe As Integer = 0 To ts.Rows.Count - 1
                            strArtic = CLN__STD.NTSCStr(ts.Rows(righe).Item("ar_codart"))
                            nFase = CLN__STD.NTSCInt(ts.Rows(righe).Item("af_fase"))
                            nMagaz = CLN__STD.NTSCInt(trven.Rows(Nriga).Item("tb_codmaga"))
                            ' A phased article without ar_ultfase gets this warning once for each
                            ' of its phases in each warehouse. Every such row is later dropped by
                            ' the ar_ultfase = 0 check.
                            If CLN__STD.NTSCInt(ts.Rows(righe).Item("ar_ultfase")) = 0 And _
                               CLN__STD.NTSCStr(ts.Rows(righe).Item("ar_gesfasi")) = "S" Then
                                strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strArtic & "' gestito a fasi, senza indicazione, sull'anagrafica, dell'ultima fase."
                            End If
                            ' bRileva starts True here and is set True again when artmaga is
                            ' found. In this pass, then, the renaming below depends only on
                            ' whether the phase is the last one.
                            bRileva = True
                            'se devo escludere articoli da TABMAGA non leggo da ARTMAGA
                            If bEscludiArtmaga Then
                                ' In this mode every phase of an article reads the same artico
                                ' values.
                                strTPRiord = CLN__STD.NTSCStr(ts.Rows(righe).Item("ar_polriord"))
                                dMinord = CLN__STD.NTSCDec(ts.Rows(righe).Item("ar_minord"))
                                dScomin = CLN__STD.NTSCDec(ts.Rows(righe).Item("ar_scomin"))
                                dScomax = CLN__STD.NTSCDec(ts.Rows(righe).Item("ar_scomax"))
                                dSublotto = CLN__STD.NTSCDec(ts.Rows(righe).Item("ar_sublotto"))
                            Else
                                'leggo articolo/magazzino/fase
                                strSQL = " SELECT am_scomin, am_scomax, am_minord, am_polriord, am_sublotto" & _
                                         " FROM artmaga" & _
                                         " WHERE codditt = " & CLN__STD.CStrSQL(strDitta) & _
                                         " AND am_codart = " & CLN__STD.CStrSQL(strArtic) & _
                                         " AND am_fase = " & nFase & _
                                         " AND am_codmaga = " & nMagaz
                                ' This lookup uses the actual phase number, so each phase can have
                                ' its own policy and quantities in this warehouse.
                                td = Me.OpenRecordset(strSQL)
                                ' Falling back to artico gives every phase without its own artmaga
                                ' row the article-level policy and quantities.
                                If td.Rows.Count = 0 Then
                                    'se non trovo magazzino leggo da articolo
                                    strTPRiord = CLN__STD.NTSCStr(ts.Rows(righe).Item("ar_polriord"))
                                    dMinord = CLN__STD.NTSCDec(ts.Rows(righe).Item("ar_minord"))
                                    dScomin = CLN__STD.NTSCDec(ts.Rows(righe).Item("ar_scomin"))
                                    dScomax = CLN__STD.NTSCDec(ts.Rows(righe).Item("ar_scomax"))
                                    dSublotto = CLN__STD.NTSCDec(ts.Rows(righe).Item("ar_sublotto"))
                                Else
                                    'se trovo articolo e magazzino
                                    strTPRiord = CLN__STD.NTSCStr(td.Rows(0).Item("am_polriord"))
                                    dMinord = CLN__STD.NTSCDec(td.Rows(0).Item("am_minord"))
                                    dScomin = CLN__STD.NTSCDec(td.Rows(0).Item("am_scomin"))
                                    dScomax = CLN__STD.NTSCDec(td.Rows(0).Item("am_scomax"))
                                    dSublotto = CLN__STD.NTSCDec(td.Rows(0).Item("am_sublotto"))
                                    bRileva = True
                                End If
                                td.Clear()
                                td.Dispose()
                            End If

                            ' A phase other than ar_ultfase has policy 'M' or 'N' renamed to 'F'
                            ' or 'G', which the next test rejects. For an article with ar_ultfase
                            ' 30, phases 10, 20 and 30, and policy 'M', only phase 30 reaches the
                            ' quantity calculation.
                            If CLN__STD.NTSCStr(ts.Rows(righe).Item("ar_gesfasi")) = "S" And nFase <> CLN__STD.NTSCInt(ts.Rows(righe).Item("ar_ultfase")) _
                               And bRileva Then
                                'se ho articolo gestito fase/magazzino e non sono all'ultima fase della produzione
                                'e ho trovato in artmaga
                                'uso politica di riordino per materie prime gestite a fasi
                                If strTPRiord = "M" Then
                                    strTPRiord = "F"
                                ElseIf strTPRiord = "N" Then
                                    strTPRiord = "G"
                                End If
                            End If

                            'se non ho una politica di riordino che impone il calcolo dei fabbisogni implicit 
                            'devo uscire
                            If Not (strTPRiord = "M") And Not (strTPRiord = "N") Then
                                ' Besides blank or other policies, this test also drops the
                                ' non-final phases just renamed, without adding a message.
                                GoTo prossimofase
                            End If
                            'esclusione articoli con commessa se non ho selezionato commessa obbligatoria
                            If CLN__STD.NTSCStr(ts.Rows(righe).Item("ar_gescomm")) = "S" And
                                lCommessaPredef = 0 Then
                                ' Job-managed phased articles need lCommessaPredef just as in the
                                ' phase-zero pass.
                                GoTo prossimofase
                            End If

                            'esclusione articoli con ultima fase definita ma non ho selezionato commessa ultima fase obbligatoria
                            If CLN__STD.NTSCStr(ts.Rows(righe).Item("ar_gesfasi")) = "S" And _
                               CLN__STD.NTSCInt(ts.Rows(righe).Item("ar_ultfase")) = 0 Then
                                ' Phased articles with ar_ultfase = 0 end here, after the warning
                                ' appended above.
                                GoTo prossimofase
                            End If

                            ' The requirement is prepared the same way as in the phase-zero pass.
                            dFabbisogno = CLN__STD.ArrDbl(dScomin, 3)

                            ' Quantity rules match the phase-zero pass. The messages add the phase
                            ' number so the rejected article phase can be identified.
                            Select Case strTPRiord
                                Case "M"
                                    If dMinord <= 0 Then
                                        strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strArtic & "', fase " & nFase & ", magazzino " & nMagaz & ": la politica di riordino è gestita 'A punto di riordino con lotto' e non è inserita la quantità minima ordinabile. Articolo scartato."
                                        GoTo prossimofase
                                    Else
                                        'calcolo qta in base a fabbisogno e lotto di riordino
                                        dQta = CalcolaLotto(dFabbisogno, dMinord, dSublotto)
                                    End If
                                Case "N"
                                    If dScomax <= 0 Then
                                        strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strArtic & "', fase " & nFase & ", magazzino " & nMagaz & ": la politica di riordino è gestita 'A punto di riordino ricost. scorte' e non è inserita la quantità di scorta massima. Articolo scartato."
                                        GoTo prossimofase
                                    End If
                                    If dScomax <= dScomin Then
                                        strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strArtic & "', fase " & nFase & ", magazzino " & nMagaz & ": la politica di riordino è gestita 'A punto di riordino ricost. scorte' e la scorta minima è ugulale o supera la scorta massima. Articolo scartato."
                                        GoTo prossimofase
                                    Else
                                        dQta = dScomax
                                    End If
                            End Select

                            'scrivo record su tabella temporanea
                            strSQL = "INSERT INTO zzdomind (codditt, tti_codart, tti_codmaga, tti_datcons, tti_tipork, tti_anno, tti_serie, tti_numord, tti_riga, tti_progrlp, tti_progrpv, tti_coddb, tti_tipoopz, tti_unmis, tti_ump, tti_colli, tti_quant, tti_commeca, tti_subcommeca, tti_lotto, tti_codclie, tti_datord, tti_faseterz) " & _
                                                                "VALUES (" & CLN__STD.CStrSQL(strDitta) & _
                                                                                ", " & CLN__STD.CStrSQL(strArtic) & _
                                                                                ", " & nMagaz & _
                                                                                ", " & CLN__STD.CDataSQL(strDatelab) & _
                                                                                ", ' '" & _
                                                                                ", 0" & _
                                                                                ", ' '" & _
                                                                                ", 0" & _
                                                                                ", 0" & _
                                                                                ", 0" & _
                                                                                ", 0" & _
                                                                                ", " & CLN__STD.CStrSQL(strArtic) & _
                                                                                ", '" & CLN__STD.NTSCStr(ts.Rows(righe).Item("ar_tipoopz")) & "'" & _
                                                                                ", " & CLN__STD.CStrSQL(ts.Rows(righe).Item("ar_unmis")) & _
                                                                                ", " & CLN__STD.CStrSQL(ts.Rows(righe).Item("ar_unmis")) & _
                                                                                ", " & CLN__STD.CDblSQL(dQta) & _
                                                                                ", " & CLN__STD.CDblSQL(dQta) & _
                                                                                ", " & CLN__STD.NTSCInt(IIf(CLN__STD.NTSCStr(ts.Rows(righe).Item("ar_gescomm")) = "S", lCommessaPredef, 0)) & _
                                                                                ", ' '" & _
                                                                                ", 1" & _
                                                                                ", 0" & _
                                                                                ", " & CLN__STD.CDataSQL(strDatelab) & _
                                                                                ", " & nFase & ")"
                            ' tti_faseterz receives nFase, which tells apart the rows for
                            ' different phases of the same article and warehouse. lRow again
                            ' accumulates the inserted count.
                            lRow = lRow + Me.Execute(strSQL)
' Skips from the phase loop continue with the next article phase.
prossimofase:
                        Next
                    End If
                    ' ts is released before the optional variant passes reuse it.
                    ts.Clear()
                    ts.Dispose()

                    'INIZIO LEGNI

                    If bTcp Then


                        ' When bTcp is set, 24 further pairs of passes run, one per index i, for
                        ' articles with a non-zero ar_codtagl. Format(i, "00") builds a two-digit
                        ' suffix, so i = 7 reads art_sm07, art_sx07 and art_mo07 as scomin, scomax
                        ' and minord, and tb_dest07 as the label.
                        For i = 1 To 24
                            strSQL = "SELECT ar_codart, ar_unmis, ar_tipoopz, ar_polriord, art_sm" & _
                                                            Format(i, "00") & " as scomin , art_sx" & _
                                                            Format(i, "00") & " as scomax, art_mo" & _
                                                            Format(i, "00") & " as minord, " & _
                                                            " ar_gescomm, ar_gesfasi, ar_ultfase, ar_sublotto, tb_dest" & _
                                                            Format(i, "00") & " as tb_destagl" & _
                                                            " FROM (artico INNER JOIN articotc" & _
                                                                   " ON artico.codditt = articotc.codditt AND artico.ar_codart = articotc.art_codart)" & _
                                                                " INNER JOIN tabtagl" & _
                                                                   " ON artico.codditt = tabtagl.codditt AND artico.ar_codtagl = tabtagl.tb_codtagl," & _
                                                            " tabmaga" & _
                                                            " WHERE artico.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                                                            " AND artico.codditt = tabmaga.codditt AND tabmaga.tb_codmaga = " & CLN__STD.NTSCInt(trven.Rows(Nriga).Item("tb_codmaga")) & _
                                                            " AND (ar_consmrp = 'S') AND (ar_tipoopz = ' ' OR ar_tipoopz = 'O')" & _
                                                            " AND (ar_gesfasi = 'N') AND ar_codtagl <> 0 " & _
                                                            " AND (NOT EXISTS (SELECT apt_codart FROM artprotc" & _
                                                                            " WHERE artprotc.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                                                                            " AND apt_codart = ar_codart" & _
                                                                            " AND apt_magaz = " & CLN__STD.NTSCInt(trven.Rows(Nriga).Item("tb_codmaga")) & ")) "
                            ' The variant query reads the index-i columns from articotc and the
                            ' label from tabtagl through ar_codtagl. tabmaga is restricted to the
                            ' current warehouse code, and artprotc excludes articles listed for
                            ' this warehouse. The same policy filter is added when bEscludiArtmaga
                            ' is set.
                            If bEscludiArtmaga Then
                                strSQL = strSQL & "AND (artico.ar_polriord = 'N' OR artico.ar_polriord = 'M')"
                            End If
                            ts = Me.OpenRecordset(strSQL)
                            ' When no tagged article matches for index i, the code falls through
                            ' to prossimolegno and then runs the phased query for the same index.
                            If ts.Rows.Count > 0 Then
                                ' A blank tb_destagl on the first row means tabtagl has no label for variant i, so the whole pass is skipped.
                                If Trim(CLN__STD.NTSCStr(ts.Rows(0).Item("tb_destagl"))) = "" Then GoTo prossimolegno
                                ' Within a variant, each non-phased article is handled like the
                                ' phase-zero pass. Minimum, maximum and minimum order come from
                                ' the index-i columns instead of ar_scomin, ar_scomax and
                                ' ar_minord.
                                For righe As Integer = 0 To ts.Rows.Count - 1
                                    'leggo articolo da magaz fase zero 

                                    strArtic = CLN__STD.NTSCStr(ts.Rows(righe).Item("ar_codart"))
                                    nMagaz = CLN__STD.NTSCInt(trven.Rows(Nriga).Item("tb_codmaga"))
                                    If CLN__STD.NTSCInt(ts.Rows(righe).Item("ar_ultfase")) = 0 And _
                                       CLN__STD.NTSCStr(ts.Rows(righe).Item("ar_gesfasi")) = "S" Then
                                        strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strArtic & "' gestito a fasi, senza indicazione, sull'anagrafica, dell'ultima fase."
                                    End If
                                    'se devo escludere articoli da TABMAGA non leggo da ARTMAGA
                                    If bEscludiArtmaga Then

                                        ' Here the variant quantities come from articotc, while
                                        ' policy and sub-lot still come from artico.
                                        strTPRiord = CLN__STD.NTSCStr(ts.Rows(righe).Item("ar_polriord"))
                                        dMinord = CLN__STD.NTSCDec(ts.Rows(righe).Item("minord"))
                                        dScomin = CLN__STD.NTSCDec(ts.Rows(righe).Item("scomin"))
                                        dScomax = CLN__STD.NTSCDec(ts.Rows(righe).Item("scomax"))
                                        dSublotto = CLN__STD.NTSCDec(ts.Rows(righe).Item("ar_sublotto"))
                                    Else
                                        'leggo articolo/magazzino fase 0 determinata!!!!!
                                        strSQL = " SELECT amt_sm" & Format(i, "00") & " As am_scomin, amt_sx" & Format(i, "00") & " as am_scomax, amt_mo" & Format(i, "00") & " as am_minord, am_polriord, am_sublotto" & _
                                                                        " FROM artmaga LEFT JOIN artmatc ON artmaga.codditt = artmatc.codditt AND artmaga.am_codart = artmatc.amt_codart AND artmaga.am_fase = artmatc.amt_fase AND artmaga.am_codmaga = artmatc.amt_codmaga" & _
                                                                        " WHERE artmaga.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                                                                        " AND am_codart = " & CLN__STD.CStrSQL(strArtic) & _
                                                                        " AND am_fase = 0 " & _
                                                                        " AND am_codmaga = " & nMagaz

                                        ' The phase-0 artmaga lookup left-joins artmatc, so the
                                        ' policy and sub-lot come from artmaga even when no
                                        ' artmatc row exists. In that case the amt_ index-i
                                        ' columns come back as DBNull.
                                        td = Me.OpenRecordset(strSQL)
                                        ' Only a missing artmaga row triggers the fallback to the
                                        ' articotc values; a missing artmatc row alone does not.
                                        If td.Rows.Count = 0 Then
                                            'se non trovo magazzino leggo da articolo
                                            strTPRiord = CLN__STD.NTSCStr(ts.Rows(righe).Item("ar_polriord"))
                                            dMinord = CLN__STD.NTSCDec(ts.Rows(righe).Item("minord"))
                                            dScomin = CLN__STD.NTSCDec(ts.Rows(righe).Item("scomin"))
                                            dScomax = CLN__STD.NTSCDec(ts.Rows(righe).Item("scomax"))
                                            dSublotto = CLN__STD.NTSCDec(ts.Rows(righe).Item("ar_sublotto"))
                                        Else
                                            ' Policy and sub-lot come from artmaga. Each quantity
                                            ' whose NTSCStr text is empty is replaced by 0 before
                                            ' NTSCDec. The 'M' and 'N' checks then reject a zero
                                            ' minimum order or maximum with a message, rather than
                                            ' reading articotc.
                                            strTPRiord = CLN__STD.NTSCStr(td.Rows(0).Item("am_polriord"))
                                            dMinord = CLN__STD.NTSCDec(IIf(CLN__STD.NTSCStr(td.Rows(0).Item("am_minord")) = "", 0, td.Rows(0).Item("am_minord")))
                                            dScomin = CLN__STD.NTSCDec(IIf(CLN__STD.NTSCStr(td.Rows(0).Item("am_scomin")) = "", 0, td.Rows(0).Item("am_scomin")))
                                            dScomax = CLN__STD.NTSCDec(IIf(CLN__STD.NTSCStr(td.Rows(0).Item("am_scomax")) = "", 0, td.Rows(0).Item("am_scomax")))
                                            dSublotto = CLN__STD.NTSCDec(td.Rows(0).Item("am_sublotto"))
                                        End If
                                        ' td is released before the next article of this variant.
                                        td.Clear()
                                        td.Dispose()
                                    End If
                                    'se non ho una politica di riordino che impone il calcolo dei fabbisogni implicit 
                                    'devo uscire
                                    If Not (strTPRiord = "M") And Not (strTPRiord = "N") Then
                                        ' A policy other than 'M'/'N' skips the article only for
                                        ' this index; the same article is examined again for every
                                        ' other index.
                                        GoTo prossimovarlegno
                                    End If
                                    'esclusione articoli con commessa se non ho selezionato commessa obbligatoria
                                    If CLN__STD.NTSCStr(ts.Rows(righe).Item("ar_gescomm")) = "S" And
                                        lCommessaPredef = 0 Then
                                        ' Job-managed tagged articles also need lCommessaPredef.
                                        GoTo prossimovarlegno
                                    End If
                                    'esclusione articoli con ultima fase definita ma non ho selezionato commessa ultima fase obbligatoria
                                    If CLN__STD.NTSCStr(ts.Rows(righe).Item("ar_gesfasi")) = "S" And _
                                       CLN__STD.NTSCInt(ts.Rows(righe).Item("ar_ultfase")) = 0 Then
                                        GoTo prossimovarlegno
                                    End If

                                    ' The requirement is derived from the index-i minimum stock.
                                    dFabbisogno = CLN__STD.ArrDbl(dScomin, 3)

                                    ' Quantity rules and messages are those of the phase-zero
                                    ' pass. The messages do not name the index, so one article can
                                    ' be reported once for each variant.
                                    Select Case strTPRiord
                                        Case "M"
                                            If dMinord <= 0 Then
                                                strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strArtic & "', magazzino " & nMagaz & ": la politica di riordino è gestita 'A punto di riordino con lotto' e non è inserita la quantità minima ordinabile. Articolo scartato."
                                                GoTo prossimovarlegno
                                            Else
                                                'calcolo qta in base a fabbisogno e lotto di riordino
                                                dQta = CalcolaLotto(dFabbisogno, dMinord, dSublotto)
                                            End If
                                        Case "N"
                                            If dScomax <= 0 Then
                                                strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strArtic & "', magazzino " & nMagaz & ": la politica di riordino è gestita 'A punto di riordino ricost. scorte' e non è inserita la quantità di scorta massima. Articolo scartato."
                                                GoTo prossimovarlegno
                                            End If
                                            If dScomax <= dScomin Then
                                                strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strArtic & "', magazzino " & nMagaz & ": la politica di riordino è gestita 'A punto di riordino ricost. scorte' e la scorta minima è uguale o supera la scorta massima. Articolo scartato."
                                                GoTo prossimovarlegno
                                            Else
                                                dQta = dScomax
                                            End If
                                    End Select

                                    'scrivo record su tabella temporanea
                                    strSQL = "INSERT INTO zzdomind (codditt, tti_codart, tti_codmaga, tti_datcons, tti_tipork, tti_anno, tti_serie, tti_numord, tti_riga, tti_progrlp, tti_progrpv, tti_coddb, tti_tipoopz, tti_unmis, tti_ump, tti_colli, tti_quant, tti_commeca, tti_subcommeca, tti_lotto, tti_codclie, tti_datord, tti_faseterz, tti_tctaglia, tti_tcindtagl) " & _
                                                                        "VALUES (" & CLN__STD.CStrSQL(strDitta) & _
                                                                                        ", " & CLN__STD.CStrSQL(strArtic) & _
                                                                                        ", " & nMagaz & _
                                                                                        ", " & CLN__STD.CDataSQL(strDatelab) & _
                                                                                        ", ' '" & _
                                                                                        ", 0" & _
                                                                                        ", ' '" & _
                                                                                        ", 0" & _
                                                                                        ", 0" & _
                                                                                        ", 0" & _
                                                                                        ", 0" & _
                                                                                        ", " & CLN__STD.CStrSQL(strArtic) & _
                                                                                        ", '" & CLN__STD.NTSCStr(ts.Rows(righe).Item("ar_tipoopz")) & "'" & _
                                                                                        ", " & CLN__STD.CStrSQL(ts.Rows(righe).Item("ar_unmis")) & _
                                                                                        ", " & CLN__STD.CStrSQL(ts.Rows(righe).Item("ar_unmis")) & _
                                                                                        ", " & CLN__STD.CDblSQL(dQta) & _
                                                                                        ", " & CLN__STD.CDblSQL(dQta) & _
                                                                                        ", " & CLN__STD.NTSCInt(IIf(CLN__STD.NTSCStr(ts.Rows(righe).Item("ar_gescomm")) = "S", lCommessaPredef, 0)) & _
                                                                                        ", ' '" & _
                                                                                        ", 1" & _
                                                                                        ", 0" & _
                                                                                        ", " & CLN__STD.CDataSQL(strDatelab) & _
                                                                                        ", 0" & _
                                                                                        ", " & CLN__STD.CStrSQL(ts.Rows(righe).Item("tb_destagl")) & _
                                                                                        ", " & i & ")"
                                    ' The variant insert adds tti_tctaglia with the tabtagl label
                                    ' for index i and tti_tcindtagl with i itself, and keeps
                                    ' tti_faseterz 0. Rows for the variants of one article and
                                    ' warehouse are told apart by these two fields.
                                    lRow = lRow + Me.Execute(strSQL)
' Skips continue with the next article for the same index.
prossimovarlegno:
                                Next
                            End If
' The blank-label jump lands here, so it skips only the non-phased articles of index i. The phased
' pass for the same index still runs and applies its own label test.
prossimolegno:
                            ' ts is released before the phased variant query replaces it.
                            ts.Clear()
                            ts.Dispose()

                            'faccio anche fasi
                            strSQL = "SELECT ar_codart, af_fase, ar_unmis, ar_tipoopz, ar_polriord, art_sm" & _
                                                            Format(i, "00") & " as scomin , art_sx" & _
                                                            Format(i, "00") & " as scomax, art_mo" & _
                                                            Format(i, "00") & " as minord, " & _
                                                            " ar_gescomm, ar_gesfasi, ar_ultfase, ar_sublotto, tb_dest" & _
                                                            Format(i, "00") & " as tb_destagl" & _
                                                            " FROM (artico INNER JOIN articotc" & _
                                                                   " ON artico.codditt = articotc.codditt AND artico.ar_codart = articotc.art_codart)" & _
                                                                " INNER JOIN tabtagl" & _
                                                                   " ON artico.codditt = tabtagl.codditt AND artico.ar_codtagl = tabtagl.tb_codtagl," & _
                                                            " artfasi, tabmaga" & _
                                                            " WHERE artico.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                                                            " AND artico.codditt = artfasi.codditt " & _
                                                            " AND artico.codditt = tabmaga.codditt AND tabmaga.tb_codmaga = " & CLN__STD.NTSCInt(trven.Rows(Nriga).Item("tb_codmaga")) & _
                                                            " AND artico.ar_codart = artfasi.af_codart " & _
                                                            " AND (ar_consmrp = 'S') AND (ar_tipoopz = ' ' OR ar_tipoopz = 'O')" & _
                                                            " AND (ar_gesfasi = 'S') AND ar_codtagl <> 0 " & _
                                                            " AND (NOT EXISTS (SELECT apt_codart FROM artprotc" & _
                                                                            " WHERE artprotc.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                                                                            " AND apt_codart = ar_codart AND apt_fase = af_fase" & _
                                                                            " AND apt_magaz = " & CLN__STD.NTSCInt(trven.Rows(Nriga).Item("tb_codmaga")) & ")) "
                            ' The phased variant query combines both joins. artfasi gives one row
                            ' per phase, articotc and tabtagl give the index-i columns and label,
                            ' and artprotc excludes article-phase pairs listed for this warehouse.
                            If bEscludiArtmaga Then
                                strSQL = strSQL & "AND (artico.ar_polriord = 'N' OR artico.ar_polriord = 'M')"
                            End If
                            ' ts now holds one row per phase of each tagged phased article, with
                            ' that phase's index-i values from articotc.
                            ts = Me.OpenRecordset(strSQL)
                            If ts.Rows.Count > 0 Then
                                ' A blank tb_destagl on the first row means tabtagl has no label for variant i, so the whole pass is skipped.
                                If Trim(CLN__STD.NTSCStr(ts.Rows(0).Item("tb_destagl"))) = "" Then GoTo prossimof_legno
                                ' Each article phase goes through the same resolution and checks
                                ' as the untagged phase pass, with quantities from the index-i
                                ' columns.
                                For righe As Integer = 0 To ts.Rows.Count - 1
                                    strArtic = CLN__STD.NTSCStr(ts.Rows(righe).Item("ar_codart"))
                                    nFase = CLN__STD.NTSCInt(ts.Rows(righe).Item("af_fase"))
                                    nMagaz = CLN__STD.NTSCInt(trven.Rows(Nriga).Item("tb_codmaga"))
                                    If CLN__STD.NTSCInt(ts.Rows(righe).Item("ar_ultfase")) = 0 And _
                                       CLN__STD.NTSCStr(ts.Rows(righe).Item("ar_gesfasi")) = "S" Then
                                        strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strArtic & "' gestito a fasi, senza indicazione, sull'anagrafica, dell'ultima fase."
                                    End If
                                    ' In this pass bRileva is set False when artmaga is found. A
                                    ' non-final phase is therefore renamed to 'F'/'G' only when
                                    ' its values came from artico, either through bEscludiArtmaga
                                    ' or through a missing artmaga row.
                                    bRileva = True
                                    'se devo escludere articoli da TABMAGA non leggo da ARTMAGA
                                    If bEscludiArtmaga Then

                                        strTPRiord = CLN__STD.NTSCStr(ts.Rows(righe).Item("ar_polriord"))
                                        dMinord = CLN__STD.NTSCDec(ts.Rows(righe).Item("minord"))
                                        dScomin = CLN__STD.NTSCDec(ts.Rows(righe).Item("scomin"))
                                        dScomax = CLN__STD.NTSCDec(ts.Rows(righe).Item("scomax"))
                                        dSublotto = CLN__STD.NTSCDec(ts.Rows(righe).Item("ar_sublotto"))
                                    Else
                                        'leggo articolo/magazzino fase determinata
                                        strSQL = " SELECT amt_sm" & Format(i, "00") & " As am_scomin, amt_sx" & Format(i, "00") & " as am_scomax, amt_mo" & Format(i, "00") & " as am_minord, am_polriord, am_sublotto" & _
                                                                        " FROM artmaga LEFT JOIN artmatc ON artmaga.codditt = artmatc.codditt AND artmaga.am_codart = artmatc.amt_codart AND artmaga.am_fase = artmatc.amt_fase AND artmaga.am_codmaga = artmatc.amt_codmaga" & _
                                                                        " WHERE artmaga.codditt = " & CLN__STD.CStrSQL(strDitta) & _
                                                                        " AND am_codart = " & CLN__STD.CStrSQL(strArtic) & _
                                                                        " AND am_fase = " & nFase & _
                                                                        " AND am_codmaga = " & nMagaz
                                        ' This lookup uses the actual phase, so the variant
                                        ' quantities are read per phase, warehouse and index.
                                        td = Me.OpenRecordset(strSQL)
                                        ' With no artmaga row, the articotc index-i values of the
                                        ' article serve every such phase.
                                        If td.Rows.Count = 0 Then
                                            'se non trovo magazzino leggo da articolo
                                            strTPRiord = CLN__STD.NTSCStr(ts.Rows(righe).Item("ar_polriord"))
                                            dMinord = CLN__STD.NTSCDec(ts.Rows(righe).Item("minord"))
                                            dScomin = CLN__STD.NTSCDec(ts.Rows(righe).Item("scomin"))
                                            dScomax = CLN__STD.NTSCDec(ts.Rows(righe).Item("scomax"))
                                            dSublotto = CLN__STD.NTSCDec(ts.Rows(righe).Item("ar_sublotto"))
                                        Else
                                            'se trovo articolo e magazzino
                                            strTPRiord = CLN__STD.NTSCStr(td.Rows(0).Item("am_polriord"))
                                            ' As in the non-phased variant pass, empty-text
                                            ' quantities become 0, and the checks below then
                                            ' reject them.
                                            dMinord = CLN__STD.NTSCDec(IIf(CLN__STD.NTSCStr(td.Rows(0).Item("am_minord")) = "", 0, td.Rows(0).Item("am_minord")))
                                            dScomin = CLN__STD.NTSCDec(IIf(CLN__STD.NTSCStr(td.Rows(0).Item("am_scomin")) = "", 0, td.Rows(0).Item("am_scomin")))
                                            dScomax = CLN__STD.NTSCDec(IIf(CLN__STD.NTSCStr(td.Rows(0).Item("am_scomax")) = "", 0, td.Rows(0).Item("am_scomax")))
                                            dSublotto = CLN__STD.NTSCDec(td.Rows(0).Item("am_sublotto"))
                                            bRileva = False
                                        End If
                                        td.Clear()
                                        td.Dispose()
                                    End If
                                    ' Example with ar_ultfase 30: a phase 10 row found in artmaga
                                    ' keeps policy 'M' and gets a quantity. The same phase without
                                    ' an artmaga row becomes 'F' and is skipped.
                                    If CLN__STD.NTSCStr(ts.Rows(righe).Item("ar_gesfasi")) = "S" And nFase <> CLN__STD.NTSCInt(ts.Rows(righe).Item("ar_ultfase")) _
                                       And bRileva Then
                                        'se ho articolo gestito fase/magazzino e non sono all'ultima fase della produzione
                                        'e ho trovato in artmaga
                                        'uso politica di riordino per materie prime gestite a fasi
                                        If strTPRiord = "M" Then
                                            strTPRiord = "F"
                                        ElseIf strTPRiord = "N" Then
                                            strTPRiord = "G"
                                        End If
                                    End If
                                    'se non ho una politica di riordino che impone il calcolo dei fabbisogni implicit 
                                    'devo uscire
                                    If Not (strTPRiord = "M") And Not (strTPRiord = "N") Then
                                        ' Renamed policies and those other than 'M'/'N' end here
                                        ' without a message.
                                        GoTo prossimofaselegno
                                    End If
                                    'esclusione articoli con commessa se non ho selezionato commessa obbligatoria
                                    If CLN__STD.NTSCStr(ts.Rows(righe).Item("ar_gescomm")) = "S" And
                                        lCommessaPredef = 0 Then
                                        ' The job-order requirement applies per phase and per
                                        ' index.
                                        GoTo prossimofaselegno
                                    End If
                                    'esclusione articoli con ultima fase definita ma non ho selezionato commessa ultima fase obbligatoria
                                    If CLN__STD.NTSCStr(ts.Rows(righe).Item("ar_gesfasi")) = "S" And _
                                       CLN__STD.NTSCInt(ts.Rows(righe).Item("ar_ultfase")) = 0 Then
                                        ' Phased tagged articles without ar_ultfase end here after
                                        ' their warning.
                                        GoTo prossimofaselegno
                                    End If

                                    ' The requirement is derived from the phase's index-i minimum
                                    ' stock.
                                    dFabbisogno = CLN__STD.ArrDbl(dScomin, 3)

                                    ' The 'M' and 'N' rules are unchanged. The messages carry
                                    ' phase and warehouse but not the index.
                                    Select Case strTPRiord
                                        Case "M"
                                            If dMinord <= 0 Then
                                                strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strArtic & "', fase " & nFase & ", magazzino " & nMagaz & ": la politica di riordino è gestita 'A punto di riordino con lotto' e non è inserita la quantità minima ordinabile. Articolo scartato."
                                                GoTo prossimofaselegno
                                            Else
                                                'calcolo qta in base a fabbisogno e lotto di riordino
                                                dQta = CalcolaLotto(dFabbisogno, dMinord, dSublotto)
                                            End If
                                        Case "N"
                                            If dScomax <= 0 Then
                                                strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strArtic & "', fase " & nFase & ", magazzino " & nMagaz & ": la politica di riordino è gestita 'A punto di riordino ricost. scorte' e non è inserita la quantità di scorta massima. Articolo scartato."
                                                GoTo prossimofaselegno
                                            End If
                                            If dScomax <= dScomin Then
                                                strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strArtic & "', fase " & nFase & ", magazzino " & nMagaz & ": la politica di riordino è gestita 'A punto di riordino ricost. scorte' e la scorta minima è uguale o supera la scorta massima. Articolo scartato."
                                                GoTo prossimofaselegno
                                            Else
                                                dQta = dScomax
                                            End If
                                    End Select

                                    'scrivo record su tabella temporanea
                                    strSQL = "INSERT INTO zzdomind (codditt, tti_codart, tti_codmaga, tti_datcons, tti_tipork, tti_anno, tti_serie, tti_numord, tti_riga, tti_progrlp, tti_progrpv, tti_coddb, tti_tipoopz, tti_unmis, tti_ump, tti_colli, tti_quant, tti_commeca, tti_subcommeca, tti_lotto, tti_codclie, tti_datord, tti_faseterz, tti_tctaglia, tti_tcindtagl) " & _
                                                                        "VALUES (" & CLN__STD.CStrSQL(strDitta) & _
                                                                                        ", " & CLN__STD.CStrSQL(strArtic) & _
                                                                                        ", " & nMagaz & _
                                                                                        ", " & CLN__STD.CDataSQL(strDatelab) & _
                                                                                        ", ' '" & _
                                                                                        ", 0" & _
                                                                                        ", ' '" & _
                                                                                        ", 0" & _
                                                                                        ", 0" & _
                                                                                        ", 0" & _
                                                                                        ", 0" & _
                                                                                        ", " & CLN__STD.CStrSQL(strArtic) & _
                                                                                        ", '" & CLN__STD.NTSCStr(ts.Rows(righe).Item("ar_tipoopz")) & "'" & _
                                                                                        ", " & CLN__STD.CStrSQL(ts.Rows(righe).Item("ar_unmis")) & _
                                                                                        ", " & CLN__STD.CStrSQL(ts.Rows(righe).Item("ar_unmis")) & _
                                                                                        ", " & CLN__STD.CDblSQL(dQta) & _
                                                                                        ", " & CLN__STD.CDblSQL(dQta) & _
                                                                                        ", " & CLN__STD.NTSCInt(IIf(CLN__STD.NTSCStr(ts.Rows(righe).Item("ar_gescomm")) = "S", lCommessaPredef, 0)) & _
                                                                                        ", ' '" & _
                                                                                        ", 1" & _
                                                                                        ", 0" & _
                                                                                        ", " & CLN__STD.CDataSQL(strDatelab) & _
                                                                                        ", " & nFase & _
                                                                                        ", " & CLN__STD.CStrSQL(ts.Rows(righe).Item("tb_destagl")) & _
                                                                                        ", " & i & ")"
                                    ' Both phase and variant are stored: tti_faseterz gets nFase,
                                    ' tti_tctaglia the label and tti_tcindtagl the index i.
                                    lRow = lRow + Me.Execute(strSQL)
' Skips continue with the next article phase for the same index.
prossimofaselegno:
                                Next
                            End If
' The blank-label jump of the phased pass lands here. ts is then released before the next index
' rebuilds both queries.
prossimof_legno:
                            ts.Clear()
                            ts.Dispose()
                        Next
                    End If
                    'END LEGNI
                Next

            End If

            ' Reached after all warehouses. Per-article outcomes are reported only through strErr
            ' and the lRow count.
            Return True

        Catch ex As Exception

            ' GestError receives the exception together with strSQL, the last statement text built
            ' before the failure. Its result is rethrown as NTSException, so callers never get a
            ' False return from this method.
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSQL, Me.oApp.InfoError, "", False))

        End Try

    End Function

    ''' <summary>
    ''' Turns a comma-separated warehouse list into text for an SQL IN clause, and each element
    ''' reaches the query as the text of an Integer. For input 1, '5', the pieces become 1 and 5
    ''' before NTSCInt, and the output is 1, 5 when NTSCInt reads them as those numbers.
    ''' </summary>
    Private Function ListaCodiciMagazzino(ByVal strLista As String) As String
        ' Split on a comma always returns at least one element, so a list without commas gives a
        ' single code.
        Dim strCodici() As String = strLista.Split(","c)
        For n As Integer = 0 To strCodici.Length - 1
            ' Trim removes only leading and trailing spaces and single quotes, so a piece written
            ' as '12' with spaces around it reaches NTSCInt as 12. CStr then turns the Integer
            ' back into text.
            strCodici(n) = CStr(CLN__STD.NTSCInt(strCodici(n).Trim(" "c, "'"c)))
        Next
        ' The codes are joined with a comma and a space, in the order given. Repeated codes stay
        ' repeated, which an IN clause tolerates.
        Return String.Join(", ", strCodici)
    End Function
#End Region


#End Region

End Class
