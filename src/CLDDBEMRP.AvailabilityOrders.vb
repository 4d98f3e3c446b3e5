' Fills the zzdispsca work table, for one company, with the quantities still open on order lines.
' Each method handles one mo_tipork value ('H', 'O' or '$') and stamps its rows in ttd_tipo with
' 'C', 'B' or '$'. Each method first runs one INSERT ... SELECT for articles whose ar_codtagl is
' 0, reading the residual from movord. When bTCP is set, it then runs 24 more INSERTs, one per
' size slot of movordtc, for articles that have a size table; these also store the slot's tabtagl
' destination and the slot number. Every statement goes through Execute, and any failure is
' rethrown as an NTSException carrying the SQL text being built.
Imports System.Data.OleDb

Partial Public Class CLDDBEMRP
    Inherits CLDDBTRDB

    ''' <summary>
    ''' Adds the open 'H' lines to zzdispsca with ttd_tipo 'C'. nchkPrenotDisp chooses whether
    ''' reserved quantities are subtracted. The nchkOrdslpf pair chooses between confirmed and
    ''' unconfirmed lines. bOpSel with a non-empty strSQLWhereOp appends the caller's own condition.
    ''' The method returns True on success and throws on any failure, so it never returns False.
    ''' </summary>
    Overridable Function CreaDispSca8_5( _
                                    ByVal strDitta As String, _
                                    ByVal bTCP As Boolean, _
                                    ByVal nchkPrenotDisp As Integer, _
                                    ByVal nchkOrdslpf() As Integer, _
                                    ByVal bOpSel As Boolean, _
                                    ByVal strSQLWhereOp As String _
                                    ) As Boolean
        ' *********************************************************************************
        ' Creazione dispo scarico ODL/ODP
        ' *********************************************************************************
        Dim sSQL As String = ""
        ' n is only the size-slot counter of the bTCP loop; its value is also written into
        ' ttd_tcindtagl.
        Dim n As Integer = 0
        Try

            'imposto l'INSERT per gli articoli senza taglia
            sSQL = " INSERT INTO zzdispsca " & _
                            "(codditt, " & _
                            "ttd_codart, ttd_codmaga, ttd_datcons, ttd_tipork, ttd_anno, ttd_serie, ttd_numord, ttd_riga,  " & _
                            "ttd_progrol, ttd_lotto, " & _
                            "ttd_commeca, ttd_unmis, " & _
                            "ttd_colli, ttd_quant, ttd_ump, ttd_subcommeca, ttd_codclie, ttd_progrfp, ttd_progrfs, " & _
                            "ttd_tipo, " & _
                            "ttd_descr1, ttd_misura1, ttd_misura2, ttd_misura3, " & _
                            "ttd_faseterz, ttd_commecaord" & _
                            ") " & _
                " SELECT " & CStrSQL(strDitta) & ", " & _
                            "ko_codart, ko_magaz, ko_datcons, ko_tipork, ko_anno, ko_serie, ko_numord, ko_riga, 0, 0, mo_commeca, movord.mo_unmis, "
            ' With nchkPrenotDisp = 1 the residual is ordered minus fulfilled; any other value
            ' also subtracts the reserved part. For example, mo_quant 100, mo_quaeva 30 and
            ' mo_quapre 20 give 70 in the first case and 50 in the second, and colli are reduced
            ' the same way.
            If nchkPrenotDisp = 1 Then
                sSQL &= "movord.mo_colli - movord.mo_coleva, movord.mo_quant - movord.mo_quaeva, "
            Else
                sSQL &= "movord.mo_colli - movord.mo_coleva - movord.mo_colpre, movord.mo_quant - movord.mo_quaeva - movord.mo_quapre, "
            End If

            ' The zeros fill ttd_progrfp and ttd_progrfs, 'C' is the ttd_tipo tag, mo_fase lands
            ' in ttd_faseterz, and mo_commeca is written a second time into ttd_commecaord. These
            ' expressions must stay in exactly the order of the column list above.
            sSQL &= "movord.mo_ump, movord.mo_subcommeca, movord.mo_codclie, 0, 0, 'C', " & _
                            "anagra.an_descr1, movord.mo_misura1, movord.mo_misura2, movord.mo_misura3, " & _
                            "movord.mo_fase, mo_commeca "
            ' The inner joins keep a line only if its keyord row, testord header, artico article
            ' and anagra account all exist. keyord supplies the article, warehouse, delivery date
            ' and key fields, matched on the full line key including the company.
            sSQL &= "FROM anagra INNER JOIN (artico INNER JOIN " & _
                            "((movord INNER JOIN keyord ON " & _
                            "(movord.codditt = keyord.codditt) AND " & _
                            "(movord.mo_riga = keyord.ko_riga) AND " & _
                            "(movord.mo_numord = keyord.ko_numord) AND " & _
                            "(movord.mo_serie = keyord.ko_serie) AND " & _
                            "(movord.mo_anno = keyord.ko_anno) AND " & _
                            "(movord.mo_tipork = keyord.ko_tipork)) " & _
                            "INNER JOIN testord ON movord.codditt = testord.codditt AND movord.mo_tipork = testord.td_tipork AND movord.mo_anno = testord.td_anno AND movord.mo_serie = testord.td_serie AND movord.mo_numord = testord.td_numord) " & _
                            "ON artico.codditt = movord.codditt AND artico.ar_codart = movord.mo_codart) " & _
                            "ON anagra.codditt = keyord.codditt AND anagra.an_conto = keyord.ko_conto " & _
                    " WHERE movord.codditt = " & CStrSQL(strDitta) & " AND " & _
                        "mo_tipork = 'H' AND " & _
                        "mo_flevas <> 'S' AND mo_quant <> 0 "
            ' Lines flagged in mo_flevapre are dropped only when nchkPrenotDisp is exactly 0, so a
            ' value such as 2 subtracts reservations above but keeps these lines.
            If nchkPrenotDisp = 0 Then
                sSQL &= "AND mo_flevapre <> 'S' "
            End If
            ' The two flags act as a pair: only when exactly one is set is the selection narrowed
            ' to confirmed or to unconfirmed lines. Both set or both clear adds no filter. Both
            ' elements are read, so an array shorter than two raises an exception that the Catch
            ' below reports.
            If (nchkOrdslpf(0) = 1) And (nchkOrdslpf(1) = 0) Then
                sSQL &= "AND mo_confermato = 'S' "
            End If
            If (nchkOrdslpf(0) = 0) And (nchkOrdslpf(1) = 1) Then
                sSQL &= "AND mo_confermato <> 'S' "
            End If
            ' The caller's condition is appended as raw SQL after AND, so it must be a complete
            ' expression over the joined tables. It is ignored when bOpSel is False or the string
            ' is empty.
            If bOpSel And strSQLWhereOp <> "" Then
                sSQL &= "AND " & strSQLWhereOp & " "
            End If
            ' Limiting this query to ar_codtagl = 0, and the size queries to ar_codtagl <> 0,
            ' sends each article through exactly one of the two paths.
            sSQL &= " and artico.ar_codtagl = 0 "

            Me.Execute(sSQL)

            ' Without bTCP, articles that have a size table get no rows at all.
            If bTCP Then
                ' Format(n, "00") builds a two-digit suffix, so n = 3 reads mo_quant03,
                ' mo_quaeva03, mo_quapre03 and tb_dest03. Each slot is its own statement, so one
                ' order line can yield up to 24 rows.
                For n = 1 To 24
                    ' This column list adds ttd_tctaglia and ttd_tcindtagl at the end; the select
                    ' must supply them in the same order.
                    sSQL = " INSERT INTO zzdispsca " & _
                                "(codditt, " & _
                                "ttd_codart, ttd_codmaga, ttd_datcons, ttd_tipork, ttd_anno, ttd_serie, ttd_numord, ttd_riga,  " & _
                                "ttd_progrol, ttd_lotto, " & _
                                "ttd_commeca, ttd_unmis, " & _
                                "ttd_colli, ttd_quant, ttd_ump, ttd_subcommeca, ttd_codclie, ttd_progrfp, ttd_progrfs, " & _
                                "ttd_tipo, " & _
                                "ttd_descr1, ttd_misura1, ttd_misura2, ttd_misura3, " & _
                                "ttd_faseterz, ttd_commecaord, ttd_tctaglia, ttd_tcindtagl" & _
                                ") " & _
                    " SELECT " & CStrSQL(strDitta) & ", " & _
                                "ko_codart, ko_magaz, ko_datcons, ko_tipork, ko_anno, ko_serie, ko_numord, ko_riga, 0, 0, mo_commeca, movord.mo_unmis, "
                    ' For size rows ttd_colli is written as 0, and the quantity comes from the
                    ' slot's movordtc columns, under the same reservation rule as the non-size
                    ' query.
                    If nchkPrenotDisp = 1 Then
                        sSQL &= "0, movordtc.mo_quant" & Format(n, "00") & " - movordtc.mo_quaeva" & Format(n, "00") & ", "
                    Else
                        sSQL &= "0, movordtc.mo_quant" & Format(n, "00") & " - movordtc.mo_quaeva" & Format(n, "00") & " - movordtc.mo_quapre" & Format(n, "00") & ", "
                    End If

                    sSQL &= "movord.mo_ump, movord.mo_subcommeca, movord.mo_codclie, 0, 0, 'C', " & _
                                "anagra.an_descr1, movord.mo_misura1, movord.mo_misura2, movord.mo_misura3, " & _
                                "movord.mo_fase, mo_commeca, "

                    ' The slot's destination from tabtagl goes to ttd_tctaglia and the bare number
                    ' to ttd_tcindtagl, so n = 12 writes tb_dest12 and 12.
                    sSQL &= " tabtagl.tb_dest" & Format(n, "00") & " , " & n & " "

                    ' Uses the same joins as the non-size query, plus movordtc on the full line
                    ' key and tabtagl on the article's size code. A line missing either row
                    ' produces nothing here.
                    sSQL &= "FROM ((anagra INNER JOIN (artico INNER JOIN " & _
                        "((movord INNER JOIN keyord ON " & _
                        "(movord.codditt = keyord.codditt) AND " & _
                        "(movord.mo_riga = keyord.ko_riga) AND " & _
                        "(movord.mo_numord = keyord.ko_numord) AND " & _
                        "(movord.mo_serie = keyord.ko_serie) AND " & _
                        "(movord.mo_anno = keyord.ko_anno) AND " & _
                        "(movord.mo_tipork = keyord.ko_tipork)) " & _
                        "INNER JOIN testord ON movord.codditt = testord.codditt AND movord.mo_tipork = testord.td_tipork AND movord.mo_anno = testord.td_anno AND movord.mo_serie = testord.td_serie AND movord.mo_numord = testord.td_numord) " & _
                        "ON artico.codditt = movord.codditt AND artico.ar_codart = movord.mo_codart) " & _
                        "ON anagra.codditt = keyord.codditt AND anagra.an_conto = keyord.ko_conto ) " & _
                        " INNER JOIN movordtc ON (movord.mo_riga = movordtc.mo_riga) AND " & _
                        "(movord.mo_numord = movordtc.mo_numord) AND " & _
                        "(movord.mo_serie = movordtc.mo_serie) AND " & _
                        "(movord.mo_anno = movordtc.mo_anno) AND " & _
                        "(movord.mo_tipork = movordtc.mo_tipork) AND " & _
                        "(movord.codditt = movordtc.codditt) ) " & _
                        " INNER JOIN tabtagl ON artico.codditt = tabtagl.codditt AND artico.ar_codtagl = tabtagl.tb_codtagl "

                    ' The filters of the non-size query are rebuilt on every iteration; any change
                    ' to them must be repeated here to keep both paths selecting the same lines.
                    sSQL &= " WHERE movord.codditt = " & CStrSQL(strDitta) & " AND " & _
                    "movord.mo_tipork = 'H' AND " & _
                    "mo_flevas <> 'S' AND mo_quant <> 0 "
                    If nchkPrenotDisp = 0 Then
                        sSQL &= "AND mo_flevapre <> 'S' "
                    End If
                    If (nchkOrdslpf(0) = 1) And (nchkOrdslpf(1) = 0) Then
                        sSQL &= "AND mo_confermato = 'S' "
                    End If
                    If (nchkOrdslpf(0) = 0) And (nchkOrdslpf(1) = 1) Then
                        sSQL &= "AND mo_confermato <> 'S' "
                    End If
                    If bOpSel And strSQLWhereOp <> "" Then
                        sSQL &= "AND " & strSQLWhereOp & " "
                    End If
                    sSQL &= " and artico.ar_codtagl <> 0 "

                    ' A slot whose residual is zero is skipped, so unused sizes add no rows. The
                    ' expression mirrors the selected quantity: 10 ordered and 10 fulfilled in
                    ' slot 05 leaves no row for slot 05.
                    If nchkPrenotDisp = 1 Then
                        sSQL &= " and ( " & "movordtc.mo_quant" & Format(n, "00") & " - movordtc.mo_quaeva" & Format(n, "00") & " ) <> 0 "
                    Else
                        sSQL &= "and ( " & "movordtc.mo_quant" & Format(n, "00") & " - movordtc.mo_quaeva" & Format(n, "00") & " - movordtc.mo_quapre" & Format(n, "00") & " ) <>  0 "
                    End If

                    ' A failure in any slot ends the loop at once, and sSQL still holds that
                    ' slot's statement for the error report.
                    Me.Execute(sSQL)

                Next n
            End If

            Return True

        Catch ex As Exception

            ' GestError receives sSQL, which holds the statement being built or executed when the
            ' error occurred.
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError))

        End Try

    End Function

    ''' <summary>
    ''' Adds the open 'O' lines to zzdispsca with ttd_tipo 'B'. The nchkOrdmp pair selects confirmed
    ''' or unconfirmed lines just as nchkOrdslpf does for 'H', and there is no caller-supplied
    ''' condition.
    ''' </summary>
    Overridable Function CreaDispSca8_6( _
                                   ByVal strDitta As String, _
                                   ByVal bTCP As Boolean, _
                                   ByVal nchkPrenotDisp As Integer, _
                                   ByVal nchkOrdmp() As Integer _
                                   ) As Boolean
        ' *********************************************************************************
        ' Creazione dispo scarico ODL/ODP
        ' *********************************************************************************
        Dim sSQL As String = ""
        Dim n As Integer = 0
        Try

            sSQL = " INSERT INTO zzdispsca " & _
                            "(codditt, " & _
                            "ttd_codart, ttd_codmaga, ttd_datcons, ttd_tipork, ttd_anno, ttd_serie, ttd_numord, ttd_riga,  " & _
                            "ttd_progrol, ttd_lotto, " & _
                            "ttd_commeca, ttd_unmis, " & _
                            "ttd_colli, ttd_quant, ttd_ump, ttd_subcommeca, ttd_codclie, ttd_progrfp, ttd_progrfs, " & _
                            "ttd_tipo, " & _
                            "ttd_descr1, ttd_misura1, ttd_misura2, ttd_misura3, " & _
                            "ttd_faseterz, ttd_commecaord" & _
                            ") " & _
                " SELECT " & CStrSQL(strDitta) & ", " & _
                            "ko_codart, ko_magaz, ko_datcons, ko_tipork, ko_anno, ko_serie, ko_numord, ko_riga, 0, 0, mo_commeca, movord.mo_unmis, "
            ' Here the non-size residual always subtracts only the fulfilled part, whatever
            ' nchkPrenotDisp is, while the size queries below still honour it. With 100 ordered,
            ' 30 fulfilled and 20 reserved, this writes 70 even when nchkPrenotDisp is 0.
            sSQL &= "movord.mo_colli - movord.mo_coleva, movord.mo_quant - movord.mo_quaeva, "
            sSQL &= "movord.mo_ump, movord.mo_subcommeca, movord.mo_codclie, 0, 0, 'B', " & _
                            "anagra.an_descr1, movord.mo_misura1, movord.mo_misura2, movord.mo_misura3, " & _
                            "movord.mo_fase, mo_commeca "
            ' This join has no testord, so a non-size line is picked up without checking for a
            ' header. The size query below does join testord and drops lines that lack one.
            sSQL &= "FROM anagra INNER JOIN (artico INNER JOIN " & _
                            "(movord INNER JOIN keyord ON " & _
                            "(movord.codditt = keyord.codditt) AND " & _
                            "(movord.mo_riga = keyord.ko_riga) AND " & _
                            "(movord.mo_numord = keyord.ko_numord) AND " & _
                            "(movord.mo_serie = keyord.ko_serie) AND " & _
                            "(movord.mo_anno = keyord.ko_anno) AND " & _
                            "(movord.mo_tipork = keyord.ko_tipork)) " & _
                            "ON artico.codditt = movord.codditt AND artico.ar_codart = movord.mo_codart) " & _
                            "ON anagra.codditt = keyord.codditt AND anagra.an_conto = keyord.ko_conto " & _
                    "  WHERE movord.codditt = " & CStrSQL(strDitta) & " AND " & _
                        "movord.mo_tipork = 'O' AND " & _
                        "mo_flevas <> 'S' AND mo_quant <> 0 "
            ' With nchkPrenotDisp = 0, lines flagged in mo_flevapre are still excluded, even
            ' though their reserved quantity is not subtracted above.
            If nchkPrenotDisp = 0 Then
                sSQL &= "AND mo_flevapre <> 'S' "
            End If
            ' As in CreaDispSca8_5, a filter is added only when exactly one of the two flags is 1;
            ' nchkOrdmp must have at least two elements.
            If (nchkOrdmp(0) = 1) And (nchkOrdmp(1) = 0) Then
                sSQL &= "AND mo_confermato = 'S' "
            End If
            If (nchkOrdmp(0) = 0) And (nchkOrdmp(1) = 1) Then
                sSQL &= "AND mo_confermato <> 'S' "
            End If
            ' Only articles without a size table are handled here; the loop below covers the
            ' others.
            sSQL &= " and artico.ar_codtagl = 0 "

            Me.Execute(sSQL)

            If bTCP Then
                'Creaziona dispo scarico taglia ODL/ODP
                For n = 1 To 24
                    ' The same two extra columns, ttd_tctaglia and ttd_tcindtagl, close the column
                    ' list of each size insert.
                    sSQL = "INSERT INTO zzdispsca " & _
                                "(codditt, " & _
                                "ttd_codart, ttd_codmaga, ttd_datcons, ttd_tipork, ttd_anno, ttd_serie, ttd_numord, ttd_riga, " & _
                                "ttd_progrol, ttd_lotto, " & _
                                "ttd_commeca, ttd_unmis, " & _
                                "ttd_colli, ttd_quant, ttd_ump, ttd_subcommeca, ttd_codclie, ttd_progrfp, ttd_progrfs, " & _
                                "ttd_tipo, " & _
                                "ttd_descr1, ttd_misura1, ttd_misura2, ttd_misura3, " & _
                                "ttd_faseterz, ttd_commecaord, ttd_tctaglia, ttd_tcindtagl" & _
                                ") " & _
                    "SELECT " & CStrSQL(strDitta) & ", " & _
                                "ko_codart, ko_magaz, ko_datcons, ko_tipork, ko_anno, ko_serie, ko_numord, ko_riga, 0, 0, mo_commeca, movord.mo_unmis, "
                    ' n = 7 reads mo_quant07 and mo_quaeva07, and also mo_quapre07 unless
                    ' nchkPrenotDisp is 1.
                    If nchkPrenotDisp = 1 Then
                        sSQL &= "0, movordtc.mo_quant" & Format(n, "00") & " - movordtc.mo_quaeva" & Format(n, "00") & ", "
                    Else
                        sSQL &= "0, movordtc.mo_quant" & Format(n, "00") & " - movordtc.mo_quaeva" & Format(n, "00") & " - movordtc.mo_quapre" & Format(n, "00") & ", "
                    End If

                    sSQL &= "movord.mo_ump, movord.mo_subcommeca, movord.mo_codclie, 0, 0, 'B', " & _
                                "anagra.an_descr1, movord.mo_misura1, movord.mo_misura2, movord.mo_misura3, " & _
                                "movord.mo_fase, mo_commeca, "

                    ' Stores the slot's tabtagl destination and the slot index for this size row.
                    sSQL &= " tabtagl.tb_dest" & Format(n, "00") & " , " & n & " "
                    ' A size row needs matching keyord, testord, artico, anagra, movordtc and
                    ' tabtagl rows.
                    sSQL &= "FROM ((anagra INNER JOIN (artico INNER JOIN " & _
                                "((movord INNER JOIN keyord ON " & _
                                "(movord.codditt = keyord.codditt) AND " & _
                                "(movord.mo_riga = keyord.ko_riga) AND " & _
                                "(movord.mo_numord = keyord.ko_numord) AND " & _
                                "(movord.mo_serie = keyord.ko_serie) AND " & _
                                "(movord.mo_anno = keyord.ko_anno) AND " & _
                                "(movord.mo_tipork = keyord.ko_tipork)) " & _
                                "INNER JOIN testord ON movord.codditt = testord.codditt AND movord.mo_tipork = testord.td_tipork AND movord.mo_anno = testord.td_anno AND movord.mo_serie = testord.td_serie AND movord.mo_numord = testord.td_numord) " & _
                                "ON artico.codditt = movord.codditt AND artico.ar_codart = movord.mo_codart) " & _
                                "ON anagra.codditt = keyord.codditt AND anagra.an_conto = keyord.ko_conto ) " & _
                                " INNER JOIN movordtc ON (movord.mo_riga = movordtc.mo_riga) AND " & _
                                "(movord.mo_numord = movordtc.mo_numord) AND " & _
                                "(movord.mo_serie = movordtc.mo_serie) AND " & _
                                "(movord.mo_anno = movordtc.mo_anno) AND " & _
                                "(movord.mo_tipork = movordtc.mo_tipork) AND " & _
                                "(movord.codditt = movordtc.codditt) ) " & _
                                " INNER JOIN tabtagl ON artico.codditt = tabtagl.codditt AND artico.ar_codtagl = tabtagl.tb_codtagl "

                    sSQL &= " WHERE movord.codditt = " & CStrSQL(strDitta) & " AND " & _
                    "movord.mo_tipork = 'O' AND " & _
                    "mo_flevas <> 'S' AND mo_quant <> 0 "
                    If nchkPrenotDisp = 0 Then
                        sSQL &= "AND mo_flevapre <> 'S' "
                    End If
                    If (nchkOrdmp(0) = 1) And (nchkOrdmp(1) = 0) Then
                        sSQL &= "AND mo_confermato = 'S' "
                    End If
                    If (nchkOrdmp(0) = 0) And (nchkOrdmp(1) = 1) Then
                        sSQL &= "AND mo_confermato <> 'S' "
                    End If
                    sSQL &= " and artico.ar_codtagl <> 0 "

                    ' Slots with a zero residual, computed as in the selected column, insert
                    ' nothing.
                    If nchkPrenotDisp = 1 Then
                        sSQL &= " and ( " & "movordtc.mo_quant" & Format(n, "00") & " - movordtc.mo_quaeva" & Format(n, "00") & " ) <> 0 "
                    Else
                        sSQL &= " and ( " & "movordtc.mo_quant" & Format(n, "00") & " - movordtc.mo_quaeva" & Format(n, "00") & " - movordtc.mo_quapre" & Format(n, "00") & " ) <>  0 "
                    End If

                    ' Each slot is sent separately, so up to 24 statements run per call when bTCP
                    ' is set.
                    Me.Execute(sSQL)

                Next n
            End If

            Return True

        Catch ex As Exception

            ' The error report includes the SQL text held in sSQL at the moment of failure.
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError))

        End Try

    End Function

    ''' <summary>
    ''' Adds the open '$' lines to zzdispsca with ttd_tipo '$'. Selection uses only the company,
    ''' order type, open state and the reservation flag; there is no confirmation filter and no
    ''' caller condition.
    ''' </summary>
    Overridable Function CreaDispSca8_7( _
                                    ByVal strDitta As String, _
                                    ByVal bTCP As Boolean, _
                                    ByVal nchkPrenotDisp As Integer _
                                    ) As Boolean
        ' *********************************************************************************
        ' Creazione dispo scarico ODL/ODP
        ' *********************************************************************************
        Dim sSQL As String = ""
        Dim n As Integer = 0
        Try

            sSQL = " INSERT INTO zzdispsca " & _
                            "(codditt, " & _
                            "ttd_codart, ttd_codmaga, ttd_datcons, ttd_tipork, ttd_anno, ttd_serie, ttd_numord, ttd_riga,  " & _
                            "ttd_progrol, ttd_lotto, " & _
                            "ttd_commeca, ttd_unmis, " & _
                            "ttd_colli, ttd_quant, ttd_ump, ttd_subcommeca, ttd_codclie, ttd_progrfp, ttd_progrfs, " & _
                            "ttd_tipo, " & _
                            "ttd_descr1, ttd_misura1, ttd_misura2, ttd_misura3, " & _
                            "ttd_faseterz, ttd_commecaord" & _
                            ") " & _
                " SELECT " & CStrSQL(strDitta) & ", " & _
                            "ko_codart, ko_magaz, ko_datcons, ko_tipork, ko_anno, ko_serie, ko_numord, ko_riga, 0, 0, mo_commeca, movord.mo_unmis, "
            ' As in CreaDispSca8_6, the non-size residual ignores nchkPrenotDisp and never
            ' subtracts reserved quantities.
            sSQL &= "movord.mo_colli - movord.mo_coleva, movord.mo_quant - movord.mo_quaeva, "
            sSQL &= "movord.mo_ump, movord.mo_subcommeca, movord.mo_codclie, 0, 0, '$', " & _
                            "anagra.an_descr1, movord.mo_misura1, movord.mo_misura2, movord.mo_misura3, " & _
                            "movord.mo_fase, mo_commeca "
            ' Without testord in the join, only keyord, artico and anagra must match for a
            ' non-size line to be included.
            sSQL &= "FROM anagra INNER JOIN (artico INNER JOIN " & _
                            "(movord INNER JOIN keyord ON " & _
                            "(movord.codditt = keyord.codditt) AND " & _
                            "(movord.mo_riga = keyord.ko_riga) AND " & _
                            "(movord.mo_numord = keyord.ko_numord) AND " & _
                            "(movord.mo_serie = keyord.ko_serie) AND " & _
                            "(movord.mo_anno = keyord.ko_anno) AND " & _
                            "(movord.mo_tipork = keyord.ko_tipork)) " & _
                            "ON artico.codditt = movord.codditt AND artico.ar_codart = movord.mo_codart) " & _
                            "ON anagra.codditt = keyord.codditt AND anagra.an_conto = keyord.ko_conto " & _
                    " WHERE movord.codditt = " & CStrSQL(strDitta) & " AND " & _
                        "mo_tipork = '$' AND " & _
                        "mo_flevas <> 'S' AND mo_quant <> 0 "
            ' Lines flagged in mo_flevapre are excluded only when nchkPrenotDisp is exactly 0.
            If nchkPrenotDisp = 0 Then
                sSQL &= "AND mo_flevapre <> 'S' "
            End If
            sSQL &= " and artico.ar_codtagl = 0 "

            Me.Execute(sSQL)

            ' The size pass runs only with bTCP and covers articles whose ar_codtagl is not 0.
            If bTCP Then
                'Creaziona dispo scarico taglia ODL/ODP
                For n = 1 To 24
                    sSQL = "INSERT INTO zzdispsca " & _
                                "(codditt, " & _
                                "ttd_codart, ttd_codmaga, ttd_datcons, ttd_tipork, ttd_anno, ttd_serie, ttd_numord, ttd_riga, " & _
                                "ttd_progrol, ttd_lotto, " & _
                                "ttd_commeca, ttd_unmis, " & _
                                "ttd_colli, ttd_quant, ttd_ump, ttd_subcommeca, ttd_codclie, ttd_progrfp, ttd_progrfs, " & _
                                "ttd_tipo, " & _
                                "ttd_descr1, ttd_misura1, ttd_misura2, ttd_misura3, " & _
                                "ttd_faseterz, ttd_commecaord, ttd_tctaglia, ttd_tcindtagl" & _
                                ") " & _
                    "SELECT " & CStrSQL(strDitta) & ", " & _
                                "ko_codart, ko_magaz, ko_datcons, ko_tipork, ko_anno, ko_serie, ko_numord, ko_riga, 0, 0, mo_commeca, movord.mo_unmis, "
                    ' The per-slot quantity subtracts mo_quapre unless nchkPrenotDisp is 1, unlike
                    ' the non-size query above.
                    If nchkPrenotDisp = 1 Then
                        sSQL &= "0, movordtc.mo_quant" & Format(n, "00") & " - movordtc.mo_quaeva" & Format(n, "00") & ", "
                    Else
                        sSQL &= "0, movordtc.mo_quant" & Format(n, "00") & " - movordtc.mo_quaeva" & Format(n, "00") & " - movordtc.mo_quapre" & Format(n, "00") & ", "
                    End If

                    sSQL &= "movord.mo_ump, movord.mo_subcommeca, movord.mo_codclie, 0, 0, '$', " & _
                                "anagra.an_descr1, movord.mo_misura1, movord.mo_misura2, movord.mo_misura3, " & _
                                "movord.mo_fase, mo_commeca, "

                    ' Slot n's destination column and the literal n fill the last two inserted
                    ' columns.
                    sSQL &= " tabtagl.tb_dest" & Format(n, "00") & " , " & n & " "
                    sSQL &= "FROM ((anagra INNER JOIN (artico INNER JOIN " & _
                                "((movord INNER JOIN keyord ON " & _
                                "(movord.codditt = keyord.codditt) AND " & _
                                "(movord.mo_riga = keyord.ko_riga) AND " & _
                                "(movord.mo_numord = keyord.ko_numord) AND " & _
                                "(movord.mo_serie = keyord.ko_serie) AND " & _
                                "(movord.mo_anno = keyord.ko_anno) AND " & _
                                "(movord.mo_tipork = keyord.ko_tipork)) " & _
                                "INNER JOIN testord ON movord.codditt = testord.codditt AND movord.mo_tipork = testord.td_tipork AND movord.mo_anno = testord.td_anno AND movord.mo_serie = testord.td_serie AND movord.mo_numord = testord.td_numord) " & _
                                "ON artico.codditt = movord.codditt AND artico.ar_codart = movord.mo_codart) " & _
                                "ON anagra.codditt = keyord.codditt AND anagra.an_conto = keyord.ko_conto ) " & _
                                " INNER JOIN movordtc ON (movord.mo_riga = movordtc.mo_riga) AND " & _
                                "(movord.mo_numord = movordtc.mo_numord) AND " & _
                                "(movord.mo_serie = movordtc.mo_serie) AND " & _
                                "(movord.mo_anno = movordtc.mo_anno) AND " & _
                                "(movord.mo_tipork = movordtc.mo_tipork) AND " & _
                                "(movord.codditt = movordtc.codditt) ) " & _
                                " INNER JOIN tabtagl ON artico.codditt = tabtagl.codditt AND artico.ar_codtagl = tabtagl.tb_codtagl "

                    sSQL &= " WHERE movord.codditt = " & CStrSQL(strDitta) & " AND " & _
                    "movord.mo_tipork = '$' AND " & _
                    "mo_flevas <> 'S' AND mo_quant <> 0 "
                    If nchkPrenotDisp = 0 Then
                        sSQL &= "AND mo_flevapre <> 'S' "
                    End If
                    ' Together with the ar_codtagl = 0 query, this keeps each article in a single
                    ' path.
                    sSQL &= " and artico.ar_codtagl <> 0 "

                    ' Rows are written only for slots with a non-zero residual, using the same
                    ' expression as the selected quantity.
                    If nchkPrenotDisp = 1 Then
                        sSQL &= " and ( " & "movordtc.mo_quant" & Format(n, "00") & " - movordtc.mo_quaeva" & Format(n, "00") & " ) <> 0 "
                    Else
                        sSQL &= " and ( " & "movordtc.mo_quant" & Format(n, "00") & " - movordtc.mo_quaeva" & Format(n, "00") & " - movordtc.mo_quapre" & Format(n, "00") & " ) <>  0 "
                    End If

                    ' Slots are inserted one statement at a time, in order 01 to 24.
                    Me.Execute(sSQL)

                Next n
            End If

            Return True

        Catch ex As Exception

            ' Failures are wrapped in an NTSException built by GestError from the exception and
            ' the current SQL text.
            Throw New NTSException(GestError(ex, Me, sSQL, Me.oApp.InfoError))

        End Try

    End Function

End Class
