' Builds demand rows in zzdomind for the company strDitta from stock positions, with one method
' doing all the work in two passes. The first pass reads summed stock per article, phase and
' warehouse for articles with ar_codtagl 0. It resolves the reorder policy and stock limits from
' artmaga or from the article, then writes shortfall rows for negative availability, reorder-point
' rows when availability falls below the minimum, and per-job-order rows read from lotcpro. When
' bTcp is set, a second pass repeats the shortfall and reorder-point logic for size-coded
' articles, once per size index 1 to 24, using artprotc, articotc, artmatc and lotcprotc. Both
' passes share the local working variables, add inserted-row counts to lRow and warnings to
' strErr, and turn any exception into an NTSException.
Partial Public Class CLDDBEMRP
    Inherits CLDDBTRDB

    ''' <summary>
    ''' Returns True when both passes finish; a failure is thrown rather than reported, so False is
    ''' never returned. lRow is only added to, never reset, so the caller sets its starting value.
    ''' strErr likewise only grows, with vbCrLf-prefixed warnings for articles that are flagged or
    ''' skipped. boptTipofabimp must have at least two elements, since indexes 0 and 1 are read for
    ''' every row. When strH is not empty it is placed verbatim inside an IN list of warehouse
    ''' codes. nchkPrenotDisp = 1 measures availability as plain stock; any other value uses stock
    ''' minus reserved.
    ''' </summary>
    Public Overridable Function CreaDomind8_15(ByVal strDitta As String, ByVal bTcp As Boolean, ByVal bIncludiArtNoInventario As Boolean, ByVal bEscludiArtmaga As Boolean, ByVal boptTipofabimp As Boolean(), ByVal strH As String, ByVal nchkPrenotDisp As Integer, ByVal strDatelab As String, ByVal bNuovaGestROP As Boolean, ByVal lCommessaPredef As Integer, ByRef lRow As Integer, ByRef strErr As String) As Boolean

        ' xRs1 holds the outer rows of a pass, and xRs is reused for every per-row lookup. Each is
        ' cleared and disposed once its rows have been read, before the variable receives the next
        ' OpenRecordset result.
        Dim xRs1 As New DataTable
        Dim xRs As New DataTable
        Dim nRow As Integer
        Dim strCodart As String
        Dim nFase As Integer
        Dim nMagaz As Integer
        ' nScomin, nScomax, nMinord, nlotto and strPolicy are reassigned for every outer row
        ' before they are used, from artmaga or from the article, so no value carries over from
        ' the previous article.
        Dim nScomin As Decimal
        Dim nScomax As Decimal
        Dim nEsist As Decimal
        Dim strPolicy As String
        Dim nQtD As Decimal
        Dim nScorta As Decimal
        ' nordin is the gap up to the minimum stock and is passed to CalcolaLotto for policy M.
        ' nQtOrd is the quantity actually written on a reorder row.
        Dim nordin As Decimal
        Dim nMinord As Decimal
        Dim nQtOrd As Decimal
        ' bPrimo is True while policy and limits come from the article record. It becomes False
        ' only when an artmaga row supplies them, and that blocks the phase-based policy switch
        ' for the row.
        Dim bPrimo As Boolean
        Dim strSQL As String = ""
        Dim Ro As DataRow
        Dim c As Integer
        ' bCommessePresente and bACommesse are reset for each row in the job-order reorder block.
        ' The first records that lotcpro returned any group; the second records that one group was
        ' the default job order lCommessaPredef.
        Dim bCommessePresente As Boolean
        Dim bACommesse As Boolean
        Dim nlotto As Decimal
        Dim ks As Integer

        ' Everything runs inside one Try, so the first failing query, conversion or insert stops
        ' the whole run. This method does not remove rows already inserted before the failure.
        Try
            'INSERIMENTO FABBISOGNI CONSEGNA PER ARTICOLI SENZA
            'RIORDINO
            strSQL = " SELECT ap_codart, ap_fase, ap_magaz, " & _
                      "sum(ap_esist) as xap_esist, " & _
                      "sum(ap_prenot) as xap_prenot, " & _
                      "sum(ap_ordin) as xap_ordin, " & _
                      "max(ar_unmis) as xar_unmis, " & _
                      "max(ar_tipoopz) as xar_tipoopz, " & _
                      "max(ar_polriord) as xar_polriord, " & _
                      "max(ar_scomin) as xar_scomin, " & _
                      "max(ar_scomax) as xar_scomax, " & _
                      "max(ar_minord) as xar_minord, " & _
                      "max(tb_appscmin) as xtb_appscmin, " & _
                      "max(tb_applotti) as xtb_applotti, " & _
                      "max(ar_gescomm) as xar_gescomm, " & _
                      "max(ar_gesfasi) as xar_gesfasi, " & _
                      "max(ar_ultfase) as xar_ultfase, " & _
                      "max(ar_sublotto) as xar_sublotto " & _
                      "FROM ((artico INNER JOIN artpro ON artico.codditt = artpro.codditt " & _
                      "AND artico.ar_codart = artpro.ap_codart) " & _
                      "INNER JOIN tabmaga ON artpro.codditt = tabmaga.codditt " & _
                      "AND artpro.ap_magaz = tabmaga.tb_codmaga) " & _
                      " WHERE artico.codditt = " & CStrSQL(strDitta) & " " & _
                      "AND ar_consmrp = 'S' AND (ar_tipoopz = ' ' OR ar_tipoopz = 'O') " & _
                      "AND ar_codtagl = 0"
            ' The SQL policy filter is applied only when limits are taken at article level, and it
            ' is just a pre-filter. The phase switch further down can still turn N into G or M
            ' into F, and the check after the policy is resolved is the one that finally decides.
            ' When artmaga can override the policy, only that later check applies.
            If bEscludiArtmaga Then
                If boptTipofabimp(0) Then
                    'SOLO MATERIE PRIME ORDINARIE E IMPORTABILI
                    strSQL = strSQL & " AND (ar_polriord = 'N' OR ar_polriord = 'M') "
                End If
                If boptTipofabimp(1) Then
                    'PPF PPF E IMPORTABILI
                    strSQL = strSQL & " AND (ar_polriord = 'G' OR ar_polriord = 'F' or ar_polriord = 'O') "
                End If
            End If
            strSQL = strSQL & " GROUP BY ap_codart, ap_fase, ap_magaz "

            ' strH narrows the groups to the listed warehouses through HAVING. Because ap_magaz is
            ' a grouping column, this keeps the same groups a WHERE filter would. An empty strH
            ' keeps every warehouse.
            If strH <> "" Then
                strSQL = strSQL & " HAVING ap_magaz IN (" & strH & ")"
            End If
            strSQL = strSQL & " ORDER BY ap_codart, ap_fase, ap_magaz "
            ' Rows come back ordered by article, phase and warehouse, and the inserts for them are
            ' executed in that order.
            xRs1 = OpenRecordset(strSQL)


            If xRs1.Rows.Count > 0 Then

                ' Each row is one article/phase/warehouse combination. Every early exit from its
                ' handling jumps to NextRec, so a skipped row does not stop the rows after it.
                For nRow = 0 To xRs1.Rows.Count - 1

                    Ro = xRs1.Rows(nRow)


                    strCodart = NTSCStr(Ro("ap_codart"))
                    nFase = NTSCInt(Ro("ap_fase"))
                    nMagaz = NTSCInt(Ro("ap_magaz"))


                    ' A phase-managed article with ar_ultfase 0 only gets a warning, and
                    ' processing goes on. Because its last phase reads as 0, the phase switch
                    ' below treats every row whose phase is not 0 as an earlier phase.
                    If NTSCInt(Ro("xar_ultfase")) = 0 And NTSCStr(Ro("xar_gesfasi")) = "S" Then
                        strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strCodart & "' gestito a fasi, senza indicazione, sull'anagrafica, dell'ultima fase."
                    End If

                    ' bPrimo starts True for each row. With bEscludiArtmaga the article values are
                    ' used directly; otherwise artmaga is tried first and the article is only the
                    ' fallback.
                    bPrimo = True
                    'Politica scorte e lotto di riordino trasferiti 
                    'sul magazzino?
                    If bEscludiArtmaga Then
                        'sono trattati a livello articolo
                        strPolicy = NTSCStr(Ro("xar_polriord"))
                        nMinord = NTSCDec(Ro("xar_minord"))
                        nScomin = NTSCDec(Ro("xar_scomin"))
                        nScomax = NTSCDec(Ro("xar_scomax"))
                        nlotto = NTSCDec(Ro("xar_sublotto"))

                    Else
                        'trasferiti sul magazzino
                        strSQL = " SELECT am_scomin, am_scomax, am_minord, am_polriord, am_sublotto " & _
                                 "FROM artmaga WHERE codditt = " & _
                                 CStrSQL(strDitta) & _
                                 " AND am_codart = " & _
                                 CStrSQL(strCodart) & _
                                 " AND am_fase = " & nFase & " AND am_codmaga = " & _
                                 nMagaz

                        ' artmaga is read by article, phase and warehouse, and only its first row
                        ' is used. When no row exists, the article values taken from Ro are kept
                        ' and bPrimo stays True.
                        xRs = OpenRecordset(strSQL)
                        If xRs.Rows.Count = 0 Then
                            'Se politica è ancora N o M 
                            'vuol dire che non ho il mag/fase
                            'per cui recupero dati dall'articolo
                            strPolicy = NTSCStr(Ro("xar_polriord"))
                            nMinord = NTSCDec(Ro("xar_minord"))
                            nScomin = NTSCDec(Ro("xar_scomin"))
                            nScomax = NTSCDec(Ro("xar_scomax"))
                            nlotto = NTSCDec(Ro("xar_sublotto"))
                        Else
                            ' An artmaga row replaces the policy, minimum order, both stock limits
                            ' and the sublot all together. It also marks bPrimo False, so the
                            ' phase switch leaves this warehouse-level policy alone.
                            strPolicy = NTSCStr(xRs.Rows(0)("am_polriord"))
                            nMinord = NTSCDec(xRs.Rows(0)("am_minord"))
                            nScomin = NTSCDec(xRs.Rows(0)("am_scomin"))
                            nScomax = NTSCDec(xRs.Rows(0)("am_scomax"))
                            nlotto = NTSCDec(xRs.Rows(0)("am_sublotto"))
                            bPrimo = False

                        End If
                        ' The lookup table is released here, before xRs is reassigned by the
                        ' lotcpro queries further down for this same row.
                        xRs.Clear()
                        xRs.Dispose()
                    End If


                    ' Only for policies taken from the article: on a phase-managed article, a row
                    ' whose phase is not ar_ultfase has M changed to F and N changed to G.
                    ' Example: ar_ultfase 30, row phase 10, article policy N becomes G. That row
                    ' is then handled by the shortfall inserts and never by the reorder-point
                    ' inserts, which require N or M. Rows of the last phase keep N or M.
                    If NTSCStr(Ro("xar_gesfasi")) = "S" And nFase <> NTSCInt(Ro("xar_ultfase")) And bPrimo Then
                        'SE è GESTITO A FASI E SIAMO SU FASE PRECEDENTE 
                        'POLPUNR --> POLRIORD = G
                        'POLPFIR --> POLRIORD = F
                        If strPolicy = "M" Then
                            strPolicy = "F"
                        ElseIf strPolicy = "N" Then
                            strPolicy = "G"
                        End If
                    End If

                    ' This is the final policy filter. With option 0 only N and M go on, and with
                    ' option 1 only G, F and O go on. Any other row jumps to NextRec without
                    ' writing anything.
                    If boptTipofabimp(0) Then
                        If (strPolicy <> "N") And (strPolicy <> "M") Then GoTo NextRec
                    End If
                    If boptTipofabimp(1) Then
                        If (strPolicy <> "G") And (strPolicy <> "F") And _
                            (strPolicy <> "O") Then GoTo NextRec
                    End If

                    ' nEsist is the availability that every test below uses for this row. Example:
                    ' stock 12 and reserved 20 give -8 when nchkPrenotDisp is not 1; with
                    ' nchkPrenotDisp = 1 the value stays 12.
                    If nchkPrenotDisp = 1 Then
                        nEsist = NTSCDec(Ro("xap_esist"))
                    Else
                        nEsist = NTSCDec(Ro("xap_esist")) - _
                                    NTSCDec(Ro("xap_prenot"))
                    End If

                    ' The sign and minimum-stock tests that follow compare the value returned by
                    ' ArrDbl with 3, not the raw sum.
                    nEsist = ArrDbl(nEsist, 3)

                    'Generazione domanda indipendente da commessa solo se l'articolo non è gestito a commessa
                    If nEsist < 0 And (NTSCStr(Ro("xar_gescomm")) <> "S") And _
                        (strPolicy = "F" Or strPolicy = "G" Or strPolicy = "O" Or ((strPolicy = "M" Or strPolicy = "N") And NTSCStr(Ro("xtb_appscmin")) = "N")) Then
                        ' Shortfall row for a non-job-order article, with the negated availability
                        ' as quantity, so -8 gives 8 in both tti_colli and tti_quant. N and M
                        ' reach this insert only when the warehouse's tb_appscmin is 'N'; with 'S'
                        ' they go to the reorder-point insert instead. The row has job order 0,
                        ' tti_lotto 0, the row's phase in tti_faseterz, strDatelab as both dates,
                        ' and the article code as tti_coddb.
                        strSQL = "INSERT INTO zzdomind (codditt, " & _
                        "tti_codart, tti_codmaga, tti_datcons, tti_tipork, tti_anno, tti_serie, tti_numord, tti_riga, " & _
                        "tti_progrlp, tti_progrpv, tti_coddb, tti_tipoopz, " & _
                        "tti_unmis, tti_ump, tti_colli, tti_quant, tti_commeca, " & _
                        "tti_subcommeca, tti_lotto, tti_codclie, tti_datord, tti_faseterz) VALUES (" & _
                            CStrSQL(strDitta) & ", " & CStrSQL(strCodart) & ", " & _
                            nMagaz & ", " & CDataSQL(strDatelab) & _
                            ", " & "' ', 0, ' ', 0, 0, 0, 0, " & CStrSQL(strCodart) & ", '" & NTSCStr(Ro("xar_tipoopz")) & "', " & _
                            CStrSQL(Ro("xar_unmis")) & ", " & CStrSQL(Ro("xar_unmis")) & ", " & CDblSQL(nEsist * -1) & ", " & CDblSQL(nEsist * -1) & ", " & _
                            "0, ' '" & ", " & "0, " & "0, " & CDataSQL(strDatelab) & _
                            ", " & nFase & ")"
                        ' lRow grows by whatever Execute returns for the statement. Every insert
                        ' in this method adds to it the same way.
                        lRow = lRow + Me.Execute(strSQL)
                    End If

                    If bNuovaGestROP Then

                        ' Under the new reorder handling, a non-job-order article with ar_gesfasi
                        ' exactly 'N', availability zero or more and a shortfall-type policy still
                        ' gets a row, with quantity 0 and tti_faseterz 0. Together with the insert
                        ' above, such an article gets one row whatever the sign of nEsist.
                        If nEsist >= 0 And (NTSCStr(Ro("xar_gesfasi")) = "N") And (NTSCStr(Ro("xar_gescomm")) <> "S") And _
                            (strPolicy = "F" Or strPolicy = "G" Or strPolicy = "O" Or ((strPolicy = "M" Or strPolicy = "N") And NTSCStr(Ro("xtb_appscmin")) = "N")) Then
                            strSQL = "INSERT INTO zzdomind (codditt, " & _
                            "tti_codart, tti_codmaga, tti_datcons, tti_tipork, tti_anno, tti_serie, tti_numord, tti_riga, " & _
                            "tti_progrlp, tti_progrpv, tti_coddb, tti_tipoopz, " & _
                            "tti_unmis, tti_ump, tti_colli, tti_quant, tti_commeca, " & _
                            "tti_subcommeca, tti_lotto, tti_codclie, tti_datord, tti_faseterz) VALUES (" & _
                                CStrSQL(strDitta) & ", " & CStrSQL(strCodart) & ", " & _
                                nMagaz & ", " & CDataSQL(strDatelab) & _
                                ", " & "' ', 0, ' ', 0, 0, 0, 0, " & CStrSQL(strCodart) & ", '" & NTSCStr(Ro("xar_tipoopz")) & "', " & _
                                CStrSQL(Ro("xar_unmis")) & ", " & CStrSQL(Ro("xar_unmis")) & ", " & CDblSQL(0) & ", " & CDblSQL(0) & ", " & _
                                "0, ' '" & ", " & "0, " & "0, " & CDataSQL(strDatelab) & _
                                ", 0)"

                            lRow = lRow + Me.Execute(strSQL)

                        End If


                    End If


                    ' Job-order articles never reach the article-level shortfall insert; they are
                    ' read per job order from lotcpro, with the same policy test. The HAVING keeps
                    ' only job-order groups whose availability, measured the same way as nEsist,
                    ' sums below zero.
                    If NTSCStr(Ro("xar_gescomm")) = "S" And _
                    (strPolicy = "F" Or strPolicy = "G" Or strPolicy = "O" Or ((strPolicy = "M" Or strPolicy = "N") And NTSCStr(Ro("xtb_appscmin")) = "N")) Then

                        strSQL = "SELECT lotcpro.lp_commeca, "


                        If nchkPrenotDisp = 1 Then
                            strSQL = strSQL & "Sum(lotcpro.lp_esist) AS Esist "
                        Else
                            strSQL = strSQL & "Sum(lotcpro.lp_esist - lotcpro.lp_prenot) AS Esist "
                        End If

                        strSQL = strSQL & "FROM lotcpro WHERE codditt = " & _
                            CStrSQL(strDitta) & " AND lp_codart = " & CStrSQL(strCodart) & " AND lp_fase = " & nFase & _
                            " AND lp_magaz = " & nMagaz & " GROUP BY lp_commeca "


                        If nchkPrenotDisp = 1 Then
                            strSQL = strSQL & "HAVING Sum(lotcpro.lp_esist) < 0 "
                        Else
                            strSQL = strSQL & "HAVING Sum(lotcpro.lp_esist - lotcpro.lp_prenot) < 0 "
                        End If


                        xRs = OpenRecordset(strSQL)

                        For c = 0 To xRs.Rows.Count - 1
                            ' nQtD is tested again after ArrDbl with 3, so a group kept by the
                            ' HAVING is written only if that result is still below zero.
                            nQtD = ArrDbl(NTSCDec(xRs.Rows(c)("Esist")), 3)
                            If nQtD < 0 Then
                                If NTSCStr(Ro("xar_gescomm")) = "S" And NTSCInt(xRs.Rows(c)("lp_commeca")) = 0 Then
                                    strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strCodart & "' gestito a commessa su ordini/impegni/magazzino con giacenza negativa sulla commessa 0 (zero) in LOTCPRO."
                                End If

                                If NTSCStr(Ro("xar_gesfasi")) = "S" And nFase = 0 Then
                                    strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strCodart & "' gestito a fasi con giacenza negativa sulla fase 0 (zero) in LOTCPRO."
                                End If

                                ' Each negative group becomes one shortfall row with its own
                                ' lp_commeca. Example: job order 7 summing to -3 writes quantity 3
                                ' for job order 7. Groups on job order 0, or on phase 0 of a
                                ' phase-managed article, are still written, after the warnings
                                ' above are appended.
                                strSQL = "INSERT INTO zzdomind (codditt, " & _
                                "tti_codart, tti_codmaga, tti_datcons, tti_tipork, tti_anno, tti_serie, tti_numord, tti_riga, " & _
                                "tti_progrlp, tti_progrpv, tti_coddb, tti_tipoopz, " & _
                                "tti_unmis, tti_ump, tti_colli, tti_quant, tti_commeca, " & _
                                "tti_subcommeca, tti_lotto, tti_codclie, tti_datord, tti_faseterz) VALUES (" & _
                                    CStrSQL(strDitta) & ", " & CStrSQL(strCodart) & ", " & _
                                    nMagaz & ", " & CDataSQL(strDatelab) & _
                                    ", " & "' ', 0, ' ', 0, 0, 0, 0, " & CStrSQL(strCodart) & ", " & " '" & NTSCStr(Ro("xar_tipoopz")) & "', " & _
                                    CStrSQL(Ro("xar_unmis")) & ", " & CStrSQL(Ro("xar_unmis")) & ", " & CDblSQL(nQtD * -1) & ", " & CDblSQL(nQtD * -1) & ", " & _
                                    NTSCInt(xRs.Rows(c)("lp_commeca")) & ", " & "' ', 0, 0" & ", " & CDataSQL(strDatelab) & _
                                    ", " & nFase & ")"
                                lRow = lRow + Me.Execute(strSQL)

                            End If
                        Next
                        ' The lotcpro result is released before xRs is reused by the next lookup
                        ' for this row.
                        xRs.Clear()
                        xRs.Dispose()
                    End If


                    If bNuovaGestROP Then

                        ' Job-order- or phase-managed articles under the new reorder handling.
                        ' lotcpro is grouped by job order and phase, for this row's phase only.
                        If (NTSCStr(Ro("xar_gescomm")) = "S" Or NTSCStr(Ro("xar_gesfasi")) = "S") And _
                        (strPolicy = "F" Or strPolicy = "G" Or strPolicy = "O" Or ((strPolicy = "M" Or strPolicy = "N") And NTSCStr(Ro("xtb_appscmin")) = "N")) Then

                            strSQL = "SELECT lotcpro.lp_commeca, lotcpro.lp_fase, "


                            ' Availability is measured with the same rule as nEsist, so the
                            ' per-job-order rows agree with the article-level ones.
                            If nchkPrenotDisp = 1 Then
                                strSQL = strSQL & "Sum(lotcpro.lp_esist) AS Esist "
                            Else
                                strSQL = strSQL & "Sum(lotcpro.lp_esist - lotcpro.lp_prenot) AS Esist "
                            End If

                            ' The outer loop runs this once per phase row of the article and
                            ' warehouse, so each pass reads its own phase.
                            strSQL = strSQL & "FROM lotcpro WHERE codditt = " & _
                                CStrSQL(strDitta) & " AND lp_codart = " & CStrSQL(strCodart) & " AND lp_fase = " & nFase & " AND lp_magaz = " & nMagaz & _
                                " GROUP BY lp_commeca, lp_fase "


                            ' Mirror of the shortfall query above: only groups at zero or above
                            ' are kept. For a job-order article, the two queries together give
                            ' every job-order group of the phase one row, with its shortfall or
                            ' with 0. A phase-managed article that is not job-order managed gets
                            ' only these zero rows here, since the negative-group query requires
                            ' ar_gescomm 'S'.
                            If nchkPrenotDisp = 1 Then
                                strSQL = strSQL & "HAVING Sum(lotcpro.lp_esist) >= 0 "
                            Else
                                strSQL = strSQL & "HAVING Sum(lotcpro.lp_esist - lotcpro.lp_prenot) >= 0 "
                            End If


                            xRs = OpenRecordset(strSQL)

                            For c = 0 To xRs.Rows.Count - 1
                                nQtD = ArrDbl(NTSCDec(xRs.Rows(c)("Esist")), 3)
                                If nQtD >= 0 Then
                                    If NTSCStr(Ro("xar_gescomm")) = "S" And NTSCInt(xRs.Rows(c)("lp_commeca")) = 0 Then
                                        strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strCodart & "' gestito a commessa su ordini/impegni/magazzino con giacenza negativa sulla commessa 0 (zero) in LOTCPRO."
                                    End If

                                    If NTSCStr(Ro("xar_gesfasi")) = "S" And NTSCInt(xRs.Rows(c)("lp_fase")) = 0 Then
                                        strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strCodart & "' gestito a fasi con giacenza negativa sulla fase 0 (zero) in LOTCPRO."
                                    End If

                                    ' Zero-quantity row per group, carrying the group's job order
                                    ' and lp_fase. Because of the WHERE, lp_fase equals nFase in
                                    ' every group. tti_lotto is 0, as on the shortfall rows.
                                    strSQL = "INSERT INTO zzdomind (codditt, " & _
                                    "tti_codart, tti_codmaga, tti_datcons, tti_tipork, tti_anno, tti_serie, tti_numord, tti_riga, " & _
                                    "tti_progrlp, tti_progrpv, tti_coddb, tti_tipoopz, " & _
                                    "tti_unmis, tti_ump, tti_colli, tti_quant, tti_commeca, " & _
                                    "tti_subcommeca, tti_lotto, tti_codclie, tti_datord, tti_faseterz) VALUES (" & _
                                        CStrSQL(strDitta) & ", " & CStrSQL(strCodart) & ", " & _
                                        nMagaz & ", " & CDataSQL(strDatelab) & _
                                        ", " & "' ', 0, ' ', 0, 0, 0, 0, " & CStrSQL(strCodart) & ", " & " '" & NTSCStr(Ro("xar_tipoopz")) & "', " & _
                                        CStrSQL(Ro("xar_unmis")) & ", " & CStrSQL(Ro("xar_unmis")) & ", " & CDblSQL(0) & ", " & CDblSQL(0) & ", " & _
                                        NTSCInt(xRs.Rows(c)("lp_commeca")) & ", " & "' ', 0, 0" & ", " & CDataSQL(strDatelab) & _
                                        ", " & NTSCInt(xRs.Rows(c)("lp_fase")) & ")"

                                    lRow = lRow + Me.Execute(strSQL)

                                End If
                            Next
                            ' The grouped result is released before the reorder-point stage.
                            xRs.Clear()
                            xRs.Dispose()
                        End If

                    End If

                    'CONTROLLO ESISTENZA + IMPEGNI + RIORDINI < SCORTA MINIMA
                    '************************************************
                    'LOTTO DI RIORDINO
                    '************************************************


                    If bNuovaGestROP Then
                        ' With the new reorder handling, quantity on order counts as available,
                        ' but only from here on. The shortfall rows above still used stock without
                        ' orders. For example, stock 5, on order 20, minimum 15 gives 25, so no
                        ' reorder; without the flag, 5 < 15 triggers one. The "N" branch just below
                        ' subtracts this same adjusted nEsist.
                        nEsist = nEsist + NTSCDec(Ro("xap_ordin"))
                        nEsist = ArrDbl(nEsist, 3)

                    End If

                    'SE L'ARTICOLO NON E' GESTITO A COMMESSA E C'E' RIORDINO
                    'O APPROVVIGIONAMENTO
                    ' Se non sono state inserite le scorte
                    'min  (M) è possibile automatizzare l'inserimento
                    'del lotto rendendo obbligatoria la qta min

                    If nEsist < nScomin And (NTSCStr(Ro("xar_gescomm")) <> "S") And _
                        (strPolicy = "N" Or strPolicy = "M") And _
                        NTSCStr(Ro("xtb_appscmin")) = "S" Then
                        ' Reorder point for non-job-order N/M articles whose warehouse has
                        ' tb_appscmin 'S'. It fires only when nEsist is strictly below nScomin, so
                        ' availability equal to the minimum orders nothing. nordin is the gap to
                        ' the minimum; for example nScomin 10 and nEsist 4 give 6.
                        nordin = ArrDbl(nScomin - nEsist, 3)

                        ' Policy M hands the gap, the minimum order and the sublot to CalcolaLotto
                        ' and writes whatever it returns. Policy N refills to the maximum whatever
                        ' the gap is: nScomax 40 with nEsist 4 writes 36.
                        Select Case strPolicy
                            Case "M"
                                ' A missing minimum order for M, a missing maximum for N, or a
                                ' maximum not above the minimum each log a warning and jump to
                                ' NextRec. That jump also skips every remaining block for this
                                ' row, including the bNuovaGestROP ones further down.
                                If nMinord <= 0 Then
                                    strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strCodart & _
                                        "', fase " & nFase & ", magazzino " & nMagaz & _
                                        ": la politica di riordino è gestita 'A punto di riordino con lotto' e non è inserita la quantità minima ordinabile. Articolo scartato."
                                    GoTo NextRec
                                Else
                                    nQtOrd = CalcolaLotto(nordin, nMinord, nlotto)
                                End If
                            Case "N"
                                If nScomax <= 0 Then
                                    strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strCodart & _
                                        "', fase " & nFase & ", magazzino " & nMagaz & _
                                        ": la politica di riordino è gestita 'A punto di riordino ricost. scorte' e non è inserita la quantità di scorta massima. Articolo scartato."
                                    GoTo NextRec
                                ElseIf nScomax <= nScomin Then
                                    strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strCodart & _
                                        "', fase " & nFase & ", magazzino " & nMagaz & _
                                        ": la politica di riordino è gestita 'A punto di riordino ricost. scorte' e la scorta minima è ugulale o supera la scorta massima. Articolo scartato."
                                    GoTo NextRec
                                Else
                                    nQtOrd = nScomax - nEsist
                                End If

                        End Select

                        ' Reorder-point row with job order 0 and the row's phase. tti_lotto 1 sets
                        ' it apart from shortfall rows, which write 0.
                        strSQL = "INSERT INTO zzdomind (codditt, " & _
                        "tti_codart, tti_codmaga, tti_datcons, tti_tipork, tti_anno, tti_serie, tti_numord, tti_riga, " & _
                        "tti_progrlp, tti_progrpv, tti_coddb, tti_tipoopz, tti_unmis, " & _
                        "tti_ump, tti_colli, tti_quant, " & _
                        "tti_commeca, tti_subcommeca, tti_lotto, tti_codclie, tti_datord, tti_faseterz) VALUES (" & _
                        CStrSQL(strDitta) & ", " & CStrSQL(strCodart) & ", " & nMagaz & _
                        ", " & CDataSQL(strDatelab) & _
                        ", " & "' ', 0, ' ', 0, 0, 0, 0, " & CStrSQL(strCodart) & ", '" & NTSCStr(Ro("xar_tipoopz")) & "', " & _
                        CStrSQL(Ro("xar_unmis")) & ", " & CStrSQL(Ro("xar_unmis")) & ", " & CDblSQL(nQtOrd) & ", " & CDblSQL(nQtOrd) & ", " & _
                                    "0, ' '" & ", " & "1, " & _
                                    "0, " & CDataSQL(strDatelab) & _
                        ", " & nFase & ")"
                        lRow = lRow + Me.Execute(strSQL)

                    End If

                    If bNuovaGestROP Then

                        ' No reorder is needed under the new reorder handling. A non-phase,
                        ' non-job-order N/M article whose availability, already including on-order
                        ' quantity, is at or above the minimum gets a zero-quantity row with
                        ' tti_lotto 1. With the reorder-point insert above, such an article gets a
                        ' row for any nEsist, unless a configuration error skipped it. This insert
                        ' leaves tti_faseterz out of its column list.
                        If nEsist >= nScomin And NTSCStr(Ro("xar_gesfasi")) = "N" And NTSCStr(Ro("xar_gescomm")) <> "S" And _
                            (strPolicy = "N" Or strPolicy = "M") And NTSCStr(Ro("xtb_appscmin")) = "S" Then

                            strSQL = "INSERT INTO zzdomind (codditt, " & _
                            "tti_codart, tti_codmaga, tti_datcons, tti_tipork, tti_anno, tti_serie, tti_numord, tti_riga, " & _
                            "tti_progrlp, tti_progrpv, tti_coddb, tti_tipoopz, tti_unmis, " & _
                            "tti_ump, tti_colli, tti_quant, " & _
                            "tti_commeca, tti_subcommeca, tti_lotto, tti_codclie, tti_datord) VALUES (" & _
                            CStrSQL(strDitta) & ", " & CStrSQL(strCodart) & ", " & nMagaz & _
                            ", " & CDataSQL(strDatelab) & _
                            ", " & "' ', 0, ' ', 0, 0, 0, 0, " & CStrSQL(strCodart) & ", '" & NTSCStr(Ro("xar_tipoopz")) & "', " & _
                            CStrSQL(Ro("xar_unmis")) & ", " & CStrSQL(Ro("xar_unmis")) & ", " & CDblSQL(0) & ", " & CDblSQL(0) & ", " & _
                                        "0, ' '" & ", " & "1, " & _
                                        "0, " & CDataSQL(strDatelab) & _
                            ")"

                            lRow = lRow + Me.Execute(strSQL)

                        End If

                    End If

                    ' Job-order reorder point. lotcpro is read per job order with no HAVING, so
                    ' groups at every level are seen. Esist follows the nEsist rule, and EsistORD
                    ' adds lp_ordin on top of it.
                    If NTSCStr(Ro("xar_gescomm")) = "S" And _
                        (strPolicy = "N" Or strPolicy = "M") And NTSCStr(Ro("xtb_appscmin")) = "S" Then
                        strSQL = "SELECT lotcpro.lp_commeca, "

                        If nchkPrenotDisp = 1 Then
                            strSQL = strSQL & "Sum(lotcpro.lp_esist) AS Esist, " & _
                                              "Sum(lotcpro.lp_esist + lotcpro.lp_ordin) AS EsistORD "
                        Else
                            strSQL = strSQL & "Sum(lotcpro.lp_esist - lotcpro.lp_prenot)" & _
                                            " AS Esist, " & _
                                              "Sum(lotcpro.lp_esist - lotcpro.lp_prenot + lotcpro.lp_ordin) AS EsistORD "
                        End If

                        strSQL = strSQL & "FROM lotcpro WHERE codditt = " & _
                               CStrSQL(strDitta) & " AND lp_codart = " & CStrSQL(strCodart) & " AND lp_fase = " & _
                               nFase & " AND lp_magaz = " & nMagaz & _
                               " GROUP BY lp_commeca "

                        xRs = OpenRecordset(strSQL)

                        bCommessePresente = False
                        bACommesse = False

                        ' Any returned group sets bCommessePresente. The warnings for job order 0
                        ' and phase 0 are appended before each group is classified.
                        For c = 0 To xRs.Rows.Count - 1
                            bCommessePresente = True
                            nQtD = ArrDbl(NTSCDec(xRs.Rows(c)("Esist")), 3)
                            nScorta = ArrDbl(NTSCDec(xRs.Rows(c)("EsistORD")), 3)

                            If NTSCStr(Ro("xar_gescomm")) = "S" And NTSCInt(xRs.Rows(c)("lp_commeca")) = 0 Then
                                strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strCodart & "' gestito a commessa su ordini/impegni/magazzino con giacenza negativa sulla commessa 0 (zero) in LOTCPRO."
                            End If

                            If NTSCStr(Ro("xar_gesfasi")) = "S" And nFase = 0 Then
                                strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strCodart & "' gestito a fasi con giacenza negativa sulla fase 0 (zero) in LOTCPRO."
                            End If

                            ' Only the default job order is compared with the minimum stock. With
                            ' bNuovaGestROP its on-order quantity counts too, because nQtD takes
                            ' EsistORD. Example: Esist 4, EsistORD 14, nScomin 10 means no reorder
                            ' with the flag and a gap of 6 without it. When lCommessaPredef is 0
                            ' or less, no group matches and every group goes to the Else branch.
                            If NTSCStr(Ro("xar_gescomm")) = "S" And lCommessaPredef > 0 And NTSCInt(xRs.Rows(c)("lp_commeca")) = lCommessaPredef Then
                                bACommesse = True
                                If bNuovaGestROP Then
                                    nQtD = nScorta
                                End If
                                If nQtD < nScomin Then
                                    nordin = ArrDbl(nScomin - nQtD, 3)


                                    ' Same policy rules as the article-level reorder point,
                                    ' applied to the default job order's nQtD. A configuration
                                    ' error here also jumps to NextRec and abandons any remaining
                                    ' groups of the row.
                                    Select Case strPolicy
                                        Case "M"
                                            If nMinord <= 0 Then
                                                strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strCodart & _
                                                    "', fase " & nFase & ", magazzino " & nMagaz & _
                                                    ": la politica di riordino è gestita 'A punto di riordino con lotto' e non è inserita la quantità minima ordinabile. Articolo scartato."
                                                GoTo NextRec
                                            Else
                                                nQtOrd = CalcolaLotto(nordin, nMinord, nlotto)
                                            End If
                                        Case "N"
                                            If nScomax <= 0 Then
                                                strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strCodart & _
                                                    "', fase " & nFase & ", magazzino " & nMagaz & _
                                                    ": la politica di riordino è gestita 'A punto di riordino ricost. scorte' e non è inserita la quantità di scorta massima. Articolo scartato."
                                                GoTo NextRec
                                            ElseIf nScomax <= nScomin Then
                                                strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strCodart & _
                                                    "', fase " & nFase & ", magazzino " & nMagaz & _
                                                    ": la politica di riordino è gestita 'A punto di riordino ricost. scorte' e la scorta minima è ugulale o supera la scorta massima. Articolo scartato."
                                                GoTo NextRec
                                            Else
                                                nQtOrd = nScomax - nQtD
                                            End If

                                    End Select


                                    ' The reorder row is booked on lCommessaPredef with tti_lotto
                                    ' 1. Policy N writes nScomax minus nQtD, so with the flag the
                                    ' on-order quantity also lowers the refill: nScomax 40 and
                                    ' EsistORD 5 give 35.
                                    strSQL = "INSERT INTO zzdomind (codditt, " & _
                                    "tti_codart, tti_codmaga, tti_datcons, tti_tipork, tti_anno, tti_serie, tti_numord, tti_riga, " & _
                                    "tti_progrlp, tti_progrpv, tti_coddb, tti_tipoopz, tti_unmis, " & _
                                    "tti_ump, tti_colli, tti_quant, " & _
                                    "tti_commeca, tti_subcommeca, tti_lotto, tti_codclie, tti_datord, tti_faseterz) VALUES (" & _
                                    CStrSQL(strDitta) & ", " & CStrSQL(strCodart) & ", " & nMagaz & _
                                    ", " & CDataSQL(strDatelab) & _
                                    ", " & "' ', 0, ' ', 0, 0, 0, 0, " & CStrSQL(strCodart) & ", '" & NTSCStr(Ro("xar_tipoopz")) & "', " & _
                                    CStrSQL(Ro("xar_unmis")) & ", " & CStrSQL(Ro("xar_unmis")) & ", " & CDblSQL(nQtOrd) & ", " & CDblSQL(nQtOrd) & ", " & _
                                    lCommessaPredef & ", " & "' ', 1, " & _
                                    "0, " & CDataSQL(strDatelab) & _
                                    ", " & nFase & ")"

                                    lRow = lRow + Me.Execute(strSQL)

                                End If


                            Else 'l'articolo è gestito a commessa ma giac. neg sulla commessa 0 (zero)
                                ' Every other job order, including 0, gets a row only when its
                                ' availability is negative. The row has the negated quantity, its
                                ' own job order and tti_lotto 0. A non-default group that is below
                                ' the minimum but not negative gets nothing.
                                If nQtD < 0 Then
                                    strSQL = "INSERT INTO zzdomind (codditt, " & _
                                    "tti_codart, tti_codmaga, tti_datcons, tti_tipork, tti_anno, tti_serie, tti_numord, tti_riga, " & _
                                    "tti_progrlp, tti_progrpv, tti_coddb, tti_tipoopz, tti_unmis, " & _
                                    "tti_ump, tti_colli, tti_quant, " & _
                                    "tti_commeca, tti_subcommeca, tti_lotto, tti_codclie, tti_datord, tti_faseterz) VALUES (" & _
                                    CStrSQL(strDitta) & ",  " & CStrSQL(strCodart) & ", " & nMagaz & _
                                    ", " & CDataSQL(strDatelab) & _
                                    ", " & "' ', 0, ' ', 0, 0, 0, 0, " & CStrSQL(strCodart) & ",  '" & NTSCStr(Ro("xar_tipoopz")) & "', " & _
                                    CStrSQL(Ro("xar_unmis")) & ", " & CStrSQL(Ro("xar_unmis")) & ", " & CDblSQL(nQtD * -1) & ", " & CDblSQL(nQtD * -1) & ", " & _
                                    NTSCInt(xRs.Rows(c)("lp_commeca")) & ", " & "' ', 0, " & _
                                    "0, " & CDataSQL(strDatelab) & _
                                    ", " & nFase & ")"

                                    lRow = lRow + Me.Execute(strSQL)
                                End If
                            End If

                        Next
                        ' The grouped result is released before the default-job-order fallback,
                        ' which needs no query.
                        xRs.Clear()
                        xRs.Dispose()
                        ' When lotcpro had groups for the article but none on the default job
                        ' order, that job order is treated as holding nothing. nQtD 0 makes the
                        ' gap equal to nScomin, so with nScomin 10 and nScomax 40 policy N orders
                        ' 40, and M passes 10 to CalcolaLotto. If nScomin is 0 or less, nothing is
                        ' ordered. With no groups at all, bCommessePresente is False and no
                        ' default order is made.
                        If bCommessePresente And Not (bACommesse) And NTSCStr(Ro("xar_gescomm")) = "S" And lCommessaPredef > 0 Then
                            nQtD = 0
                            nScorta = 0
                            If nQtD < nScomin Then
                                nordin = ArrDbl(nScomin - nQtD, 3)

                                Select Case strPolicy
                                    Case "M"
                                        If nMinord <= 0 Then
                                            strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strCodart & _
                                                "', fase " & nFase & ", magazzino " & nMagaz & _
                                                ": la politica di riordino è gestita 'A punto di riordino con lotto' e non è inserita la quantità minima ordinabile. Articolo scartato."
                                            GoTo NextRec
                                        Else
                                            nQtOrd = CalcolaLotto(nordin, nMinord, nlotto)
                                        End If
                                    Case "N"
                                        If nScomax <= 0 Then
                                            strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strCodart & _
                                                "', fase " & nFase & ", magazzino " & nMagaz & _
                                                ": la politica di riordino è gestita 'A punto di riordino ricost. scorte' e non è inserita la quantità di scorta massima. Articolo scartato."
                                            GoTo NextRec
                                        ElseIf nScomax <= nScomin Then
                                            strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strCodart & _
                                                "', fase " & nFase & ", magazzino " & nMagaz & _
                                                ": la politica di riordino è gestita 'A punto di riordino ricost. scorte' e la scorta minima è ugulale o supera la scorta massima. Articolo scartato."
                                            GoTo NextRec
                                        Else
                                            nQtOrd = nScomax - nQtD
                                        End If

                                End Select

                                ' Same row shape as the matched-group reorder insert:
                                ' lCommessaPredef as job order, tti_lotto 1, and the row's phase.
                                strSQL = "INSERT INTO zzdomind (codditt, " & _
                                "tti_codart, tti_codmaga, tti_datcons, tti_tipork, tti_anno, tti_serie, tti_numord, tti_riga, " & _
                                "tti_progrlp, tti_progrpv, tti_coddb, tti_tipoopz, tti_unmis, " & _
                                "tti_ump, tti_colli, tti_quant, " & _
                                "tti_commeca, tti_subcommeca, tti_lotto, tti_codclie, tti_datord, tti_faseterz) VALUES (" & _
                                CStrSQL(strDitta) & ", " & CStrSQL(strCodart) & ", " & nMagaz & _
                                ", " & CDataSQL(strDatelab) & _
                                ", " & "' ', 0, ' ', 0, 0, 0, 0, " & CStrSQL(strCodart) & ", '" & NTSCStr(Ro("xar_tipoopz")) & "', " & _
                                CStrSQL(Ro("xar_unmis")) & ", " & CStrSQL(Ro("xar_unmis")) & ", " & CDblSQL(nQtOrd) & ", " & CDblSQL(nQtOrd) & ", " & _
                                lCommessaPredef & ", " & "' ', 1, " & _
                                "0, " & CDataSQL(strDatelab) & _
                                ", " & nFase & ")"

                                lRow = lRow + Me.Execute(strSQL)

                            End If

                        End If
                    End If

                    If bNuovaGestROP Then

                        ' Under the new reorder handling, every job-order group of the article
                        ' in this phase and warehouse is looked at. No reorder quantity is computed
                        ' here; only zero-quantity rows are written.
                        If (NTSCStr(Ro("xar_gescomm")) = "S" Or NTSCStr(Ro("xar_gesfasi")) = "S") And _
                        (strPolicy = "N" Or strPolicy = "M") And NTSCStr(Ro("xtb_appscmin")) = "S" Then

                            ' Grouping by job order and phase, although the WHERE fixes the phase,
                            ' so lp_fase equals nFase in every group and is written back as
                            ' tti_faseterz.
                            strSQL = "SELECT lotcpro.lp_commeca, lotcpro.lp_fase, "


                            ' Esist and EsistORD are built exactly as in the job-order reorder
                            ' query above, so the two blocks compare the same figures.
                            If nchkPrenotDisp = 1 Then
                                strSQL = strSQL & "Sum(lotcpro.lp_esist) AS Esist, " & _
                                                  "Sum(lotcpro.lp_esist + lotcpro.lp_ordin) AS EsistORD "
                            Else
                                strSQL = strSQL & "Sum(lotcpro.lp_esist - lotcpro.lp_prenot) AS Esist, " & _
                                                  "Sum(lotcpro.lp_esist - lotcpro.lp_prenot + lotcpro.lp_ordin) AS EsistORD "
                            End If

                            strSQL = strSQL & "FROM lotcpro WHERE codditt = " & _
                                CStrSQL(strDitta) & " AND lp_codart = " & CStrSQL(strCodart) & " AND lp_fase = " & nFase & " AND lp_magaz = " & nMagaz & _
                                " GROUP BY lp_commeca, lp_fase "

                            xRs = OpenRecordset(strSQL)

                            For c = 0 To xRs.Rows.Count - 1

                                nQtD = ArrDbl(NTSCDec(xRs.Rows(c)("Esist")), 3)
                                nScorta = ArrDbl(NTSCDec(xRs.Rows(c)("EsistORD")), 3)


                                If NTSCStr(Ro("xar_gescomm")) = "S" And NTSCInt(xRs.Rows(c)("lp_commeca")) = 0 Then
                                    strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strCodart & "' gestito a commessa su ordini/impegni/magazzino con giacenza negativa sulla commessa 0 (zero) in LOTCPRO."
                                End If

                                If NTSCStr(Ro("xar_gesfasi")) = "S" And NTSCInt(xRs.Rows(c)("lp_fase")) = 0 Then
                                    strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strCodart & "' gestito a fasi con giacenza negativa sulla fase 0 (zero) in LOTCPRO."
                                End If


                                ' A group counts as the target when it is the default job order of
                                ' a job-order article, or, for a phase-managed article with
                                ' ar_ultfase set, when its phase is the last phase. A target whose
                                ' availability including orders (nScorta) is at or above nScomin
                                ' gets a zero row on lCommessaPredef with tti_lotto 1, even when
                                ' the match came from the phase test. A target below the minimum
                                ' gets nothing in this block.
                                If (NTSCStr(Ro("xar_gescomm")) = "S" And lCommessaPredef > 0 And NTSCInt(xRs.Rows(c)("lp_commeca")) = lCommessaPredef) Or (NTSCStr(Ro("xar_gesfasi")) = "S" And NTSCInt(Ro("xar_ultfase")) > 0 And NTSCInt(xRs.Rows(c)("lp_fase")) = NTSCInt(Ro("xar_ultfase"))) Then

                                    If nScorta >= nScomin Then

                                        strSQL = "INSERT INTO zzdomind (codditt, " & _
                                        "tti_codart, tti_codmaga, tti_datcons, tti_tipork, tti_anno, tti_serie, tti_numord, tti_riga, " & _
                                        "tti_progrlp, tti_progrpv, tti_coddb, tti_tipoopz, " & _
                                        "tti_unmis, tti_ump, tti_colli, tti_quant, tti_commeca, " & _
                                        "tti_subcommeca, tti_lotto, tti_codclie, tti_datord, tti_faseterz) VALUES (" & _
                                            CStrSQL(strDitta) & ", " & CStrSQL(strCodart) & ", " & _
                                            nMagaz & ", " & CDataSQL(strDatelab) & _
                                            ", " & "' ', 0, ' ', 0, 0, 0, 0, " & CStrSQL(strCodart) & ", '" & NTSCStr(Ro("xar_tipoopz")) & "', " & _
                                            CStrSQL(Ro("xar_unmis")) & ", " & CStrSQL(Ro("xar_unmis")) & ", " & CDblSQL(0) & ", " & CDblSQL(0) & ", " & _
                                            lCommessaPredef & ", " & "' ', 1, 0, " & _
                                            CDataSQL(strDatelab) & ", " & NTSCInt(xRs.Rows(c)("lp_fase")) & ")"

                                        lRow = lRow + Me.Execute(strSQL)

                                    End If

                                Else

                                    ' Groups that are not the target and stand at zero or above
                                    ' get a zero row with their own job order and tti_lotto 0.
                                    ' Negative groups that are not the target get nothing here.
                                    If nQtD >= 0 Then

                                        strSQL = "INSERT INTO zzdomind (codditt, " & _
                                        "tti_codart, tti_codmaga, tti_datcons, tti_tipork, tti_anno, tti_serie, tti_numord, tti_riga, " & _
                                        "tti_progrlp, tti_progrpv, tti_coddb, tti_tipoopz, tti_unmis, " & _
                                        "tti_ump, tti_colli, tti_quant, " & _
                                        "tti_commeca, tti_subcommeca, tti_lotto, tti_codclie, tti_datord, tti_faseterz) VALUES (" & _
                                        CStrSQL(strDitta) & ",  " & CStrSQL(strCodart) & ", " & nMagaz & _
                                        ", " & CDataSQL(strDatelab) & _
                                        ", " & "' ', 0, ' ', 0, 0, 0, 0, " & CStrSQL(strCodart) & ",  '" & NTSCStr(Ro("xar_tipoopz")) & "', " & _
                                        CStrSQL(Ro("xar_unmis")) & ", " & CStrSQL(Ro("xar_unmis")) & ", " & CDblSQL(0) & ", " & CDblSQL(0) & ", " & _
                                        NTSCInt(xRs.Rows(c)("lp_commeca")) & ", " & "' ', 0, 0" & ", " & _
                                        CDataSQL(strDatelab) & ", " & NTSCInt(xRs.Rows(c)("lp_fase")) & ")"

                                        lRow = lRow + Me.Execute(strSQL)
                                    End If

                                End If

                            Next

                            xRs.Clear()
                            xRs.Dispose()

                        End If

                    End If

                    ' The reference is cleared only on the normal path; jumps to NextRec bypass
                    ' this line, and Ro is reassigned at the start of the next iteration anyway.
                    Ro = Nothing
' Target of every skip in the first pass. It sits just before Next, so a skipped row continues
' with the next article/phase/warehouse row.
NextRec:


                Next

            End If

            ' The first-pass result is released before the size-coded pass reassigns xRs1.
            xRs1.Clear()
            xRs1.Dispose()

            'INSERIMENTO FABBISOGNI CONSEGNA PER ARTICOLI SENZA
            'RIORDINO CON TAGLIA/COLORE
            If bTcp Then
                ' For size-coded articles, the full query is rebuilt and run once for each size
                ' index 1 to 24, with Format(ks, "00") giving the column suffixes 01 to 24. An
                ' article/phase/warehouse therefore comes back once per index. Every row written
                ' for it carries tb_destNN in tti_tctaglia and ks in tti_tcindtagl.
                For ks = 1 To 24

                    ' Stock, reserved and on-order come from the per-index artprotc columns, and
                    ' the minimum, maximum and minimum order from the per-index articotc columns.
                    ' They are aliased to the first-pass names so the row handling reads the same
                    ' fields. Policy and sublot stay at article level, and ar_codtagl <> 0 keeps
                    ' these articles apart from the first pass.
                    strSQL = " SELECT apt_codart, apt_fase, apt_magaz, " & _
                              "sum(apt_esist" & Format(ks, "00") & ") as xap_esist, " & _
                              "sum(apt_prenot" & Format(ks, "00") & ") as xap_prenot, " & _
                              "sum(apt_ordin" & Format(ks, "00") & ") as xap_ordin, " & _
                              "max(ar_unmis) as xar_unmis, " & _
                              "max(ar_tipoopz) as xar_tipoopz, " & _
                              "max(ar_polriord) as xar_polriord, " & _
                              "max(art_sm" & Format(ks, "00") & ") as xar_scomin, " & _
                              "max(art_sx" & Format(ks, "00") & ") as xar_scomax, " & _
                              "max(art_mo" & Format(ks, "00") & ") as xar_minord, " & _
                              "max(tb_appscmin) as xtb_appscmin, " & _
                              "max(tb_applotti) as xtb_applotti, " & _
                              "max(ar_gescomm) as xar_gescomm, " & _
                              "max(ar_gesfasi) as xar_gesfasi, " & _
                              "max(ar_ultfase) as xar_ultfase, " & _
                              "max(ar_sublotto) as xar_sublotto, " & _
                              "max(tb_dest" & Format(ks, "00") & ") as xtb_destagl " & _
                              " FROM ((((artico INNER JOIN artprotc ON artico.codditt = artprotc.codditt " & _
                              "AND artico.ar_codart = artprotc.apt_codart) " & _
                              "INNER JOIN tabmaga ON artprotc.codditt = tabmaga.codditt " & _
                              "AND artprotc.apt_magaz = tabmaga.tb_codmaga)) " & _
                              "INNER JOIN articotc ON artico.codditt = articotc.codditt " & _
                              "AND artico.ar_codart = articotc.art_codart) " & _
                              "INNER JOIN tabtagl ON artico.codditt = tabtagl.codditt " & _
                              "AND artico.ar_codtagl = tabtagl.tb_codtagl " & _
                              "WHERE artico.codditt = " & CStrSQL(strDitta) & " " & _
                              "AND (ar_consmrp = 'S') AND (ar_tipoopz = ' ' OR ar_tipoopz = 'O') " & _
                              "AND ar_codtagl <> 0"
                    ' Same SQL pre-filter as the first pass; the check after the policy is
                    ' resolved still decides.
                    If bEscludiArtmaga Then
                        If boptTipofabimp(0) Then
                            'SOLO MATERIE PRIME ORDINARIE E IMPORTABILI
                            strSQL = strSQL & " AND (ar_polriord = 'N' OR ar_polriord = 'M') "
                        End If
                        If boptTipofabimp(1) Then
                            'PPF PPF E IMPORTABILI
                            strSQL = strSQL & " AND (ar_polriord = 'G' OR ar_polriord = 'F' or ar_polriord = 'O') "
                        End If
                    End If

                    strSQL = strSQL & " GROUP BY apt_codart, apt_fase, apt_magaz "

                    ' Same warehouse restriction through HAVING as in the first pass.
                    If strH <> "" Then
                        strSQL = strSQL & " HAVING apt_magaz IN (" & strH & ")"
                    End If

                    strSQL = strSQL & " ORDER BY apt_codart, apt_fase, apt_magaz "

                    xRs1 = OpenRecordset(strSQL)

                    If xRs1.Rows.Count > 0 Then

                        For nRow = 0 To xRs1.Rows.Count - 1
                            Ro = xRs1.Rows(nRow)
                            ' The fields are read from the apt_ columns; from here on, each row
                            ' follows the first-pass steps for the current size index.
                            strCodart = NTSCStr(Ro("apt_codart"))
                            nFase = NTSCInt(Ro("apt_fase"))
                            nMagaz = NTSCInt(Ro("apt_magaz"))


                            ' Same warning as the first pass: with ar_ultfase 0, every phase other
                            ' than 0 counts as an earlier phase in the switch below.
                            If NTSCInt(Ro("xar_ultfase")) = 0 And NTSCStr(Ro("xar_gesfasi")) = "S" Then
                                strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strCodart & "' gestito a fasi, senza indicazione, sull'anagrafica, dell'ultima fase."
                            End If

                            ' bPrimo starts True for each row and turns False only when artmaga
                            ' supplies the limits.
                            bPrimo = True
                            'Politica scorte e lotto di riordino trasferiti 
                            'sul magazzino?
                            If bEscludiArtmaga Then
                                'sono trattati a livello articolo
                                strPolicy = NTSCStr(Ro("xar_polriord"))
                                nMinord = NTSCDec(Ro("xar_minord"))
                                nScomin = NTSCDec(Ro("xar_scomin"))
                                nScomax = NTSCDec(Ro("xar_scomax"))
                                nlotto = NTSCDec(Ro("xar_sublotto"))

                            Else
                                'trasferiti sul magazzino
                                strSQL = " SELECT amt_sm" & Format(ks, "00") & " As am_scomin, amt_sx" & _
                                              Format(ks, "00") & " as am_scomax, amt_mo" & _
                                              Format(ks, "00") & " as am_minord, am_polriord, am_sublotto " & _
                                         "FROM artmaga " & _
                                         "LEFT JOIN artmatc " & _
                                         "ON artmaga.codditt = artmatc.codditt " & _
                                         "AND artmaga.am_codart = artmatc.amt_codart " & _
                                         "AND artmaga.am_fase = artmatc.amt_fase " & _
                                         "AND artmaga.am_codmaga = artmatc.amt_codmaga WHERE " & _
                                         "artmaga.codditt = " & CStrSQL(strDitta) & _
                                         " AND am_codart = " & CStrSQL(strCodart) & _
                                         " AND am_fase = " & nFase & " AND am_codmaga = " & _
                                         nMagaz

                                ' The per-index limits come from artmatc through a left join on
                                ' artmaga. An artmaga row with no matching artmatc row still
                                ' returns policy and sublot, with the per-index columns empty.
                                xRs = OpenRecordset(strSQL)

                                ' With no artmaga row at all, the article's per-index values from
                                ' articotc are used and bPrimo stays True.
                                If xRs.Rows.Count = 0 Then
                                    'Se politica è ancora N o M 
                                    'vuol dire che non ho il mag/fase
                                    'per cui recupero dati dall'articolo
                                    strPolicy = NTSCStr(Ro("xar_polriord"))
                                    nMinord = NTSCDec(Ro("xar_minord"))
                                    nScomin = NTSCDec(Ro("xar_scomin"))
                                    nScomax = NTSCDec(Ro("xar_scomax"))
                                    nlotto = NTSCDec(Ro("xar_sublotto"))
                                Else
                                    strPolicy = NTSCStr(xRs.Rows(0)("am_polriord"))
                                    ' An empty per-size minimum order from the left join sets the
                                    ' minimum order and both stock limits to 0, so policy M gets
                                    ' no reorder row.
                                    nMinord = NTSCDec(IIf(NTSCStr(xRs.Rows(0)("am_minord")) = "", 0, xRs.Rows(0)("am_minord")))
                                    nScomin = NTSCDec(IIf(NTSCStr(xRs.Rows(0)("am_minord")) = "", 0, xRs.Rows(0)("am_scomin")))
                                    nScomax = NTSCDec(IIf(NTSCStr(xRs.Rows(0)("am_minord")) = "", 0, xRs.Rows(0)("am_scomax")))
                                    nlotto = NTSCDec(xRs.Rows(0)("am_sublotto"))
                                    bPrimo = False

                                End If
                                ' The lookup is released before xRs is reused for the lotcprotc
                                ' queries of this row.
                                xRs.Clear()
                                xRs.Dispose()
                            End If


                            ' Same phase switch as the first pass: only article-level policies on
                            ' earlier phases turn M into F and N into G.
                            If NTSCStr(Ro("xar_gesfasi")) = "S" And nFase <> NTSCInt(Ro("xar_ultfase")) And bPrimo Then
                                'SE è GESTITO A FASI E SIAMO SU FASE PRECEDENTE 
                                'POLPUNR --> POLRIORD = G
                                'POLPFIR --> POLRIORD = F
                                If strPolicy = "M" Then
                                    strPolicy = "F"
                                ElseIf strPolicy = "N" Then
                                    strPolicy = "G"
                                End If
                            End If

                            ' Final policy filter; rejected rows jump to NextRecTC and write
                            ' nothing for this size index.
                            If boptTipofabimp(0) Then
                                If (strPolicy <> "N") And (strPolicy <> "M") Then GoTo NextRecTC
                            End If
                            If boptTipofabimp(1) Then
                                If (strPolicy <> "G") And (strPolicy <> "F") And _
                                (strPolicy <> "O") Then GoTo NextRecTC
                            End If

                            ' Availability for this index follows the same nchkPrenotDisp rule.
                            ' This pass has no bNuovaGestROP handling, so on-order quantity never
                            ' enters nEsist here.
                            If nchkPrenotDisp = 1 Then
                                nEsist = NTSCDec(Ro("xap_esist"))
                            Else
                                nEsist = NTSCDec(Ro("xap_esist")) - _
                                            NTSCDec(Ro("xap_prenot"))
                            End If

                            nEsist = ArrDbl(nEsist, 3)


                            If nEsist < 0 And (NTSCStr(Ro("xar_gescomm")) <> "S") And _
                                (strPolicy = "F" Or strPolicy = "G" Or strPolicy = "O" Or ((strPolicy = "M" Or strPolicy = "N") And NTSCStr(Ro("xtb_appscmin")) = "N")) Then

                                ' Shortfall row for a non-job-order size-coded article, built like
                                ' the first-pass one and extended with tti_tctaglia and
                                ' tti_tcindtagl. Example: ks 3 and availability -2 write quantity
                                ' 2 with index 3.
                                strSQL = "INSERT INTO zzdomind (codditt, " & _
                                "tti_codart, tti_codmaga, tti_datcons, tti_tipork, tti_anno, tti_serie, tti_numord, tti_riga, " & _
                                "tti_progrlp, tti_progrpv, tti_coddb, tti_tipoopz, " & _
                                "tti_unmis, tti_ump, tti_colli, tti_quant, tti_commeca, " & _
                                "tti_subcommeca, tti_lotto, tti_codclie, tti_datord, tti_faseterz, tti_tctaglia, tti_tcindtagl) VALUES (" & _
                                    CStrSQL(strDitta) & ", " & CStrSQL(strCodart) & ", " & _
                                    nMagaz & ", " & CDataSQL(strDatelab) & _
                                    ", " & "' ', 0, ' ', 0, 0, 0, 0, " & CStrSQL(strCodart) & ", '" & NTSCStr(Ro("xar_tipoopz")) & "', " & _
                                    CStrSQL(Ro("xar_unmis")) & ", " & CStrSQL(Ro("xar_unmis")) & ", " & CDblSQL(nEsist * -1) & ", " & CDblSQL(nEsist * -1) & ", " & _
                                    "0, ' '" & ", " & "0, " & "0, " & CDataSQL(strDatelab) & _
                                    ", " & nFase & ", " & CStrSQL(Ro("xtb_destagl")) & ", " & ks & ")"
                                lRow = lRow + Me.Execute(strSQL)
                            End If


                            ' Job-order shortfall for this size index, read from lotcprotc with
                            ' the same policy test and the same negative-only HAVING as the first
                            ' pass.
                            If NTSCStr(Ro("xar_gescomm")) = "S" And _
                                  (strPolicy = "F" Or strPolicy = "G" Or strPolicy = "O" Or ((strPolicy = "M" Or strPolicy = "N") And NTSCStr(Ro("xtb_appscmin")) = "N")) Then

                                strSQL = "SELECT lotcprotc.apt_commeca, "


                                If nchkPrenotDisp = 1 Then
                                    strSQL = strSQL & "Sum(lotcprotc.apt_esist" & Format(ks, "00") & ") AS Esist "
                                Else
                                    strSQL = strSQL & "Sum(lotcprotc.apt_esist" & Format(ks, "00") & " - lotcprotc.apt_prenot" & Format(ks, "00") & ") AS Esist "
                                End If

                                strSQL = strSQL & "FROM lotcprotc WHERE codditt = " & _
                                    CStrSQL(strDitta) & " AND apt_codart = " & CStrSQL(strCodart) & " AND apt_fase = " & nFase & _
                                    " AND apt_magaz = " & nMagaz & " GROUP BY apt_commeca "


                                If nchkPrenotDisp = 1 Then
                                    strSQL = strSQL & "HAVING Sum(lotcprotc.apt_esist" & Format(ks, "00") & ") < 0 "
                                Else
                                    strSQL = strSQL & "HAVING Sum(lotcprotc.apt_esist" & Format(ks, "00") & " - lotcprotc.apt_prenot" & Format(ks, "00") & ") < 0 "
                                End If


                                xRs = OpenRecordset(strSQL)

                                ' Each negative group writes one row with its own apt_commeca,
                                ' negated quantity, tti_lotto 0 and this index. Warnings are
                                ' appended for job order 0 and phase 0 but do not stop the insert.
                                For c = 0 To xRs.Rows.Count - 1
                                    nQtD = ArrDbl(NTSCDec(xRs.Rows(c)("Esist")), 3)
                                    If nQtD < 0 Then
                                        If NTSCStr(Ro("xar_gescomm")) = "S" And NTSCInt(xRs.Rows(c)("apt_commeca")) = 0 Then
                                            strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strCodart & "' gestito a commessa su ordini/impegni/magazzino con giacenza negativa sulla commessa 0 (zero) in LOTCPRO."
                                        End If

                                        If NTSCStr(Ro("xar_gesfasi")) = "S" And nFase = 0 Then
                                            strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strCodart & "' gestito a fasi con giacenza negativa sulla fase 0 (zero) in LOTCPRO."
                                        End If

                                        strSQL = "INSERT INTO zzdomind (codditt, " & _
                                        "tti_codart, tti_codmaga, tti_datcons, tti_tipork, tti_anno, tti_serie, tti_numord, tti_riga, " & _
                                        "tti_progrlp, tti_progrpv, tti_coddb, tti_tipoopz, " & _
                                        "tti_unmis, tti_ump, tti_colli, tti_quant, tti_commeca, " & _
                                        "tti_subcommeca, tti_lotto, tti_codclie, tti_datord, tti_faseterz, tti_tctaglia, tti_tcindtagl) VALUES (" & _
                                            CStrSQL(strDitta) & ", " & CStrSQL(strCodart) & ", " & _
                                            nMagaz & ", " & CDataSQL(strDatelab) & _
                                            ", " & "' ', 0, ' ', 0, 0, 0, 0, " & CStrSQL(strCodart) & ", " & " '" & NTSCStr(Ro("xar_tipoopz")) & "', " & _
                                            CStrSQL(Ro("xar_unmis")) & ", " & CStrSQL(Ro("xar_unmis")) & ", " & CDblSQL(nQtD * -1) & ", " & CDblSQL(nQtD * -1) & ", " & _
                                            NTSCInt(xRs.Rows(c)("apt_commeca")) & ", " & "' ', 0, 0" & ", " & CDataSQL(strDatelab) & _
                                            ", " & nFase & ", " & CStrSQL(Ro("xtb_destagl")) & ", " & ks & ")"
                                        lRow = lRow + Me.Execute(strSQL)

                                    End If
                                Next
                                ' The grouped result is released before xRs is reused by the
                                ' reorder-point query.
                                xRs.Clear()
                                xRs.Dispose()
                            End If

                            ' Reorder point for this size index. Because nEsist never includes
                            ' orders here, an index with stock 5, on order 20 and minimum 15 still
                            ' orders. The policy rules and the NextRecTC skips follow the first
                            ' pass.
                            If nEsist < nScomin And (NTSCStr(Ro("xar_gescomm")) <> "S") And _
                              (strPolicy = "N" Or strPolicy = "M") And _
                               NTSCStr(Ro("xtb_appscmin")) = "S" Then
                                nordin = ArrDbl(nScomin - nEsist, 3)

                                Select Case strPolicy

                                    Case "M"
                                        If nMinord <= 0 Then
                                            strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strCodart & _
                                                "', fase " & nFase & ", magazzino " & nMagaz & _
                                                ": la politica di riordino è gestita 'A punto di riordino con lotto' e non è inserita la quantità minima ordinabile. Articolo scartato."
                                            GoTo NextRecTC
                                        Else
                                            nQtOrd = CalcolaLotto(nordin, nMinord, nlotto)

                                        End If
                                    Case "N"
                                        If nScomax <= 0 Then
                                            strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strCodart & _
                                                "', fase " & nFase & ", magazzino " & nMagaz & _
                                                ": la politica di riordino è gestita 'A punto di riordino ricost. scorte' e non è inserita la quantità di scorta massima. Articolo scartato."
                                            GoTo NextRecTC
                                        ElseIf nScomax <= nScomin Then
                                            strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strCodart & _
                                                "', fase " & nFase & ", magazzino " & nMagaz & _
                                                ": la politica di riordino è gestita 'A punto di riordino ricost. scorte' e la scorta minima è ugulale o supera la scorta massima. Articolo scartato."
                                            GoTo NextRecTC
                                        Else
                                            nQtOrd = nScomax - nEsist
                                        End If

                                End Select


                                ' Reorder row for the size index with job order 0, tti_lotto 1,
                                ' the row's phase, tb_destNN and ks.
                                strSQL = "INSERT INTO zzdomind (codditt, " & _
                                "tti_codart, tti_codmaga, tti_datcons, tti_tipork, tti_anno, tti_serie, tti_numord, tti_riga, " & _
                                "tti_progrlp, tti_progrpv, tti_coddb, tti_tipoopz, tti_unmis, " & _
                                "tti_ump, tti_colli, tti_quant, " & _
                                "tti_commeca, tti_subcommeca, tti_lotto, tti_codclie, tti_datord, tti_faseterz, tti_tctaglia, tti_tcindtagl) VALUES (" & _
                                CStrSQL(strDitta) & ", " & CStrSQL(strCodart) & ", " & nMagaz & _
                                ", " & CDataSQL(strDatelab) & _
                                ", " & "' ', 0, ' ', 0, 0, 0, 0, " & CStrSQL(strCodart) & ", '" & NTSCStr(Ro("xar_tipoopz")) & "', " & _
                                CStrSQL(Ro("xar_unmis")) & ", " & CStrSQL(Ro("xar_unmis")) & ", " & CDblSQL(nQtOrd) & ", " & CDblSQL(nQtOrd) & ", " & _
                                        "0, ' '" & ", " & "1, " & _
                                        "0, " & CDataSQL(strDatelab) & _
                                ", " & nFase & ", " & CStrSQL(Ro("xtb_destagl")) & ", " & ks & ")"

                                lRow = lRow + Me.Execute(strSQL)
                            End If


                            ' Job-order reorder point for this index. Unlike the first pass, there
                            ' is no default-job-order fallback: when no group matches
                            ' lCommessaPredef, no reorder row is written for it. The comparison
                            ' with the minimum uses Esist, without on-order quantity.
                            If NTSCStr(Ro("xar_gescomm")) = "S" And _
                                (strPolicy = "N" Or strPolicy = "M") And NTSCStr(Ro("xtb_appscmin")) = "S" Then
                                strSQL = "SELECT lotcprotc.apt_commeca, "

                                If nchkPrenotDisp = 1 Then
                                    strSQL = strSQL & "Sum(lotcprotc.apt_esist" & Format(ks, "00") & ") AS Esist, " & _
                                                      "Sum(lotcprotc.apt_esist" & Format(ks, "00") & " + lotcprotc.apt_ordin" & Format(ks, "00") & ") AS EsistORD "
                                Else
                                    strSQL = strSQL & "Sum(lotcprotc.apt_esist" & Format(ks, "00") & " - lotcprotc.apt_prenot" & Format(ks, "00") & ") AS Esist, " & _
                                                      "Sum(lotcprotc.apt_esist" & Format(ks, "00") & " - lotcprotc.apt_prenot" & Format(ks, "00") & " + lotcprotc.apt_ordin" & Format(ks, "00") & ") AS EsistORD "
                                End If

                                strSQL = strSQL & "FROM lotcprotc WHERE codditt = " & _
                                       CStrSQL(strDitta) & " AND apt_codart = " & CStrSQL(strCodart) & " AND apt_fase = " & _
                                       nFase & " AND apt_magaz = " & nMagaz & _
                                       " GROUP BY apt_commeca"

                                xRs = OpenRecordset(strSQL)

                                For c = 0 To xRs.Rows.Count - 1
                                    nQtD = ArrDbl(NTSCDec(xRs.Rows(c)("Esist")), 3)
                                    nScorta = ArrDbl(NTSCDec(xRs.Rows(c)("EsistORD")), 3)


                                    If NTSCStr(Ro("xar_gescomm")) = "S" And NTSCInt(xRs.Rows(c)("apt_commeca")) = 0 Then
                                        strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strCodart & "' gestito a commessa su ordini/impegni/magazzino con giacenza negativa sulla commessa 0 (zero) in LOTCPRO."
                                    End If

                                    If NTSCStr(Ro("xar_gesfasi")) = "S" And nFase = 0 Then
                                        strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strCodart & "' gestito a fasi con giacenza negativa sulla fase 0 (zero) in LOTCPRO."
                                    End If


                                    ' Only the default job order is compared with nScomin.
                                    ' Example: nQtD 3, nScomin 10 and nScomax 25 under policy N
                                    ' give 22, booked on lCommessaPredef with tti_lotto 1.
                                    If NTSCStr(Ro("xar_gescomm")) = "S" And lCommessaPredef > 0 And NTSCInt(xRs.Rows(c)("apt_commeca")) = lCommessaPredef Then

                                        If nQtD < nScomin Then
                                            nordin = ArrDbl(nScomin - nQtD, 3)

                                            Select Case strPolicy
                                                Case "M"
                                                    If nMinord <= 0 Then
                                                        strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strCodart & _
                                                            "', fase " & nFase & ", magazzino " & nMagaz & _
                                                            ": la politica di riordino è gestita 'A punto di riordino con lotto' e non è inserita la quantità minima ordinabile. Articolo scartato."
                                                        GoTo NextRecTC
                                                    Else
                                                        nQtOrd = CalcolaLotto(nordin, nMinord, nlotto)
                                                    End If
                                                Case "N"
                                                    If nScomax <= 0 Then
                                                        strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strCodart & _
                                                            "', fase " & nFase & ", magazzino " & nMagaz & _
                                                            ": la politica di riordino è gestita 'A punto di riordino ricost. scorte' e non è inserita la quantità di scorta massima. Articolo scartato."
                                                        GoTo NextRecTC
                                                    ElseIf nScomax <= nScomin Then
                                                        strErr = strErr & vbCrLf & "Determinazione fabbisogni impliciti: articolo '" & strCodart & _
                                                            "', fase " & nFase & ", magazzino " & nMagaz & _
                                                            ": la politica di riordino è gestita 'A punto di riordino ricost. scorte' e la scorta minima è ugulale o supera la scorta massima. Articolo scartato."
                                                        GoTo NextRecTC
                                                    Else
                                                        nQtOrd = nScomax - nQtD
                                                    End If

                                            End Select

                                            strSQL = "INSERT INTO zzdomind (codditt, " & _
                                            "tti_codart, tti_codmaga, tti_datcons, tti_tipork, tti_anno, tti_serie, tti_numord, tti_riga, " & _
                                            "tti_progrlp, tti_progrpv, tti_coddb, tti_tipoopz, tti_unmis, " & _
                                            "tti_ump, tti_colli, tti_quant, " & _
                                            "tti_commeca, tti_subcommeca, tti_lotto, tti_codclie, tti_datord, tti_faseterz, tti_tctaglia, tti_tcindtagl) VALUES (" & _
                                            CStrSQL(strDitta) & ", " & CStrSQL(strCodart) & ", " & nMagaz & _
                                            ", " & CDataSQL(strDatelab) & _
                                            ", " & "' ', 0, ' ', 0, 0, 0, 0, " & CStrSQL(strCodart) & ", '" & NTSCStr(Ro("xar_tipoopz")) & "', " & _
                                            CStrSQL(Ro("xar_unmis")) & ", " & CStrSQL(Ro("xar_unmis")) & ", " & CDblSQL(nQtOrd) & ", " & CDblSQL(nQtOrd) & ", " & _
                                            lCommessaPredef & ", " & "' ', 1, " & _
                                            "0, " & CDataSQL(strDatelab) & _
                                            ", " & nFase & ", " & CStrSQL(Ro("xtb_destagl")) & ", " & ks & ")"

                                            lRow = lRow + Me.Execute(strSQL)

                                        End If

                                    Else 'l'articolo è gestito a commessa, senza commessa 0 (zero), ma giac.neg. sulla commessa 0 (zero)
                                        ' Every other job order gets a row only when its
                                        ' availability is negative, with the negated quantity, its
                                        ' own job order and tti_lotto 0.
                                        If nQtD < 0 Then

                                            strSQL = "INSERT INTO zzdomind (codditt, " & _
                                            "tti_codart, tti_codmaga, tti_datcons, tti_tipork, tti_anno, tti_serie, tti_numord, tti_riga, " & _
                                            "tti_progrlp, tti_progrpv, tti_coddb, tti_tipoopz, tti_unmis, " & _
                                            "tti_ump, tti_colli, tti_quant, " & _
                                            "tti_commeca, tti_subcommeca, tti_lotto, tti_codclie, tti_datord, tti_faseterz, tti_tctaglia, tti_tcindtagl) VALUES (" & _
                                            CStrSQL(strDitta) & ",  " & CStrSQL(strCodart) & ", " & nMagaz & _
                                            ", " & CDataSQL(strDatelab) & _
                                            ", " & "' ', 0, ' ', 0, 0, 0, 0, " & CStrSQL(strCodart) & ",  '" & NTSCStr(Ro("xar_tipoopz")) & "', " & _
                                            CStrSQL(Ro("xar_unmis")) & ", " & CStrSQL(Ro("xar_unmis")) & ", " & CDblSQL(nQtD * -1) & ", " & CDblSQL(nQtD * -1) & ", " & _
                                            NTSCInt(xRs.Rows(c)("apt_commeca")) & ", " & "' ', 0, " & _
                                            "0, " & CDataSQL(strDatelab) & _
                                            ", " & nFase & ", " & CStrSQL(Ro("xtb_destagl")) & ", " & ks & ")"

                                            lRow = lRow + Me.Execute(strSQL)
                                        End If

                                    End If

                                Next
                                ' The grouped result is released before the next outer row reuses
                                ' xRs.
                                xRs.Clear()
                                xRs.Dispose()
                            End If

                            Ro = Nothing
' Skip target in the size pass. It sits before the inner Next, so a skipped row moves on to the
' next row of the same size index.
NextRecTC:


                        Next

                    End If

                    ' xRs1 is released inside the ks loop, so each of the 24 result sets is freed
                    ' before the next index's query runs.
                    xRs1.Clear()
                    xRs1.Dispose()

                Next
            End If

            ' Reached only after the first pass and, when bTcp is set, all 24 size indexes have
            ' run without an exception.
            Return True
        Catch Err As Exception
            ' Any exception is handed to GestError together with the last statement placed in
            ' strSQL, and is rethrown as NTSException, so the caller never gets a partial return
            ' value.
            Throw New NTSException(GestError(Err, Me, strSQL, oApp.InfoError, "", False))

        End Try
    End Function


End Class
