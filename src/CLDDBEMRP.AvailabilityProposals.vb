' Fills the work table zzdispsca with availability rows for one company and then adjusts those
' rows. The four insert methods each read one source and tag its rows with a ttd_tipo letter: open
' transfer order lines from keyord/movord get 'D', and ordlist proposals of types 'H', 'O' and 'X'
' get 'F', 'E' and 'G'. Articles without a size table get one row per source record; when bTCP is
' True, articles with a size table get one row per size index from 1 to 24. The two UPDATE methods
' change only rows already in zzdispsca, so they affect only rows inserted before they run. Every
' failure is rethrown as NTSException together with the SQL text being run.
Option Strict Off
Option Explicit On

Partial Public Class CLDDBEMRP
    Inherits CLDDBTRDB

#Region " DISPOSIZIONE A SCALA "
    ''' <summary>
    ''' Copies the undelivered part of transfer order lines (mo_tipork 'X') into zzdispsca as
    ''' ttd_tipo 'D' rows, keyed by the real year, series, number and line of the order. nchkImptra
    ''' must have at least two elements. A shorter array raises an index error, which the Catch
    ''' wraps just like a SQL failure.
    ''' </summary>
    Public Overridable Function CreaDispSca8_8(ByVal strDitta As String, ByVal bTCP As Boolean, ByVal nchkImptra() As Integer) As Boolean

        Dim I As Integer = 0
        ' strSql is declared outside the Try so the Catch can pass the statement that was being
        ' built or run to GestError.
        Dim strSql As String = ""

        Try
            ' --------------------------
            '      ORDINE DI TRASFERIMENTO
            ' --------------------------
            strSql = " INSERT INTO zzdispsca (codditt, ttd_codart, ttd_codmaga, ttd_datcons, " &
                            "ttd_tipork, ttd_anno, ttd_serie, ttd_numord, ttd_riga, " &
                            " ttd_progrol, ttd_lotto, ttd_commeca, " &
                            "ttd_unmis, ttd_colli, ttd_quant, ttd_ump, " &
                            "ttd_subcommeca, ttd_codclie, ttd_progrfp, ttd_progrfs, " &
                            "ttd_tipo, ttd_descr1, " &
                            "ttd_misura1, ttd_misura2, ttd_misura3, ttd_faseterz, ttd_commecaord) " &
                            " SELECT " & CLN__STD.CStrSQL(strDitta) & ", ko_codart, ko_magaz, ko_datcons, " &
                            "ko_tipork, ko_anno, ko_serie, ko_numord, ko_riga, " &
                            "0, 0, mo_commeca, " &
                            "movord.mo_unmis, "
            ' Stores the residual, not the ordered amount: with mo_quant 10 and mo_quaeva 4,
            ' ttd_quant becomes 6. Packages (colli) are reduced the same way with mo_coleva.
            strSql = strSql &
                            "movord.mo_colli - movord.mo_coleva, "
            strSql = strSql &
                            "movord.mo_quant - movord.mo_quaeva, "
            strSql = strSql &
                            "movord.mo_ump, movord.mo_subcommeca, movord.mo_codclie, 0, 0, 'D', anagra.an_descr1, movord.mo_misura1, movord.mo_misura2, movord.mo_misura3, movord.mo_fase, mo_commeca "
            ' Every join is INNER, so an order line is skipped if it has no article row or no
            ' anagra row for keyord.ko_conto. The filters keep only lines with no evasion flag
            ' 'S', a nonzero ordered quantity, a nonzero second warehouse and ko_ordin 1.
            strSql = strSql &
                            "FROM anagra INNER JOIN (artico INNER JOIN (movord INNER JOIN keyord ON " &
                            "(movord.codditt = keyord.codditt) AND (movord.mo_riga = keyord.ko_riga) AND " &
                            "(movord.mo_numord = keyord.ko_numord) AND " &
                            "(movord.mo_serie = keyord.ko_serie) AND (movord.mo_anno = keyord.ko_anno) AND " &
                            "(movord.mo_tipork = keyord.ko_tipork)) ON " &
                            "artico.codditt = movord.codditt AND artico.ar_codart = movord.mo_codart) ON " &
                            "anagra.codditt = keyord.codditt AND anagra.an_conto = keyord.ko_conto " &
                            " WHERE movord.codditt = " & CLN__STD.CStrSQL(strDitta) &
                            " AND mo_tipork = 'X'" &
                            " AND mo_flevas <> 'S'" &
                            " AND mo_quant <> 0" &
                            " AND mo_magaz2 <> 0" &
                            " AND ko_ordin = 1 "
            ' Only a (1,0) or (0,1) pair adds a condition on mo_confermato. Both (1,1) and (0,0)
            ' add nothing, so both select confirmed and unconfirmed lines alike.
            If nchkImptra(0) = 1 And nchkImptra(1) = 0 Then '        - solo definitivi:    	 	[ ] 
                strSql = strSql &
                         "AND mo_confermato = 'S' "
            End If
            If nchkImptra(0) = 0 And nchkImptra(1) = 1 Then '   - solo previsionali:  		[ ] 
                strSql = strSql &
                         "AND mo_confermato <> 'S' "
            End If
            ' This statement is limited to articles without a size table. Those with one are
            ' inserted only in the bTCP loop, so when bTCP is False they never reach zzdispsca.
            strSql = strSql & " and artico.ar_codtagl = 0 "
            Me.Execute(strSql)

            ' ------------------
            '' se è utilizzato lo sviluppo taglie 
            If bTCP = True Then
                ' One INSERT per size index. Each run reads that index's pair of columns from
                ' movordtc and that index's column from tabtagl.
                For I = 1 To 24
                    strSql = "INSERT INTO zzdispsca (codditt, ttd_codart, ttd_codmaga, ttd_datcons, " &
                                    "ttd_tipork, ttd_anno, ttd_serie, ttd_numord, ttd_riga, " &
                                    "ttd_progrol, ttd_lotto, ttd_commeca, " &
                                    "ttd_unmis, ttd_colli, ttd_quant, ttd_ump, " &
                                    "ttd_subcommeca, ttd_codclie, ttd_progrfp, ttd_progrfs, " &
                                    "ttd_tipo, ttd_descr1, " &
                                    "ttd_misura1, ttd_misura2, ttd_misura3, ttd_faseterz, ttd_commecaord, " &
                                    "ttd_tctaglia, ttd_tcindtagl) " &
                                    "SELECT " & CLN__STD.CStrSQL(strDitta) & ", ko_codart, ko_magaz, ko_datcons, " &
                                    "ko_tipork, ko_anno, ko_serie, ko_numord, ko_riga, " &
                                    "0, 0, mo_commeca, " &
                                    "movord.mo_unmis, "
                    ' Format pads the index to two digits: for I = 3 the expression is
                    ' movordtc.mo_quant03 - movordtc.mo_quaeva03. ttd_colli is set to 0 because
                    ' size rows carry quantity only.
                    strSql = strSql & "0, movordtc.mo_quant" & Format(I, "00") & " - movordtc.mo_quaeva" & Format(I, "00") & ", "
                    strSql = strSql & "movord.mo_ump, movord.mo_subcommeca, movord.mo_codclie, 0, 0, 'D', anagra.an_descr1, movord.mo_misura1, movord.mo_misura2, movord.mo_misura3, movord.mo_fase, mo_commeca, "
                    ' ttd_tctaglia takes the tb_destNN value for this index, and ttd_tcindtagl
                    ' stores the index itself, 1 to 24.
                    strSql = strSql & " tabtagl.tb_dest" & Format(I, "00") & " , " & I & " "

                    ' Unlike the non-size statement, this one also requires a testord header, a
                    ' movordtc size row and a tabtagl row for the article's ar_codtagl. A line
                    ' missing any of these produces no size rows.
                    strSql = strSql &
                                    "FROM ((anagra INNER JOIN (artico INNER JOIN ((movord INNER JOIN keyord ON " &
                                    "(movord.codditt = keyord.codditt) AND (movord.mo_riga = keyord.ko_riga) AND " &
                                    "(movord.mo_numord = keyord.ko_numord) AND " &
                                    "(movord.mo_serie = keyord.ko_serie) AND (movord.mo_anno = keyord.ko_anno) AND " &
                                    "(movord.mo_tipork = keyord.ko_tipork)) INNER JOIN " &
                                    "testord ON movord.codditt = testord.codditt AND " &
                                    "movord.mo_tipork = testord.td_tipork AND " &
                                    "movord.mo_anno = testord.td_anno AND " &
                                    "movord.mo_serie = testord.td_serie AND " &
                                    "movord.mo_numord = testord.td_numord) ON " &
                                    "artico.codditt = movord.codditt AND artico.ar_codart = movord.mo_codart) ON " &
                                    "anagra.codditt = keyord.codditt AND anagra.an_conto = keyord.ko_conto )  " &
                                    "INNER JOIN movordtc ON (movord.mo_riga = movordtc.mo_riga) AND " &
                                    "(movord.mo_numord = movordtc.mo_numord) AND " &
                                    "(movord.mo_serie = movordtc.mo_serie) AND " &
                                    "(movord.mo_anno = movordtc.mo_anno) AND " &
                                    "(movord.mo_tipork = movordtc.mo_tipork) AND (movord.codditt = movordtc.codditt) )  " &
                                    "INNER JOIN tabtagl ON artico.codditt = tabtagl.codditt AND artico.ar_codtagl = tabtagl.tb_codtagl  " &
                                    "WHERE movord.codditt = " & CLN__STD.CStrSQL(strDitta) &
                                    " AND movord.mo_tipork = 'X'" &
                                    " AND mo_flevas <> 'S'" &
                                    " AND mo_quant <> 0" &
                                    " AND mo_magaz2 <> 0" &
                                    " AND ko_ordin = 1 "

                    ' The same flag pair as above decides the mo_confermato condition for every
                    ' size pass.
                    If nchkImptra(0) = 1 And nchkImptra(1) = 0 Then '        - solo definitivi:    	 	[ ] 
                        strSql = strSql & "AND mo_confermato = 'S' "
                    End If
                    If nchkImptra(0) = 0 And nchkImptra(1) = 1 Then '   - solo previsionali:  		[ ] 
                        strSql = strSql & "AND mo_confermato <> 'S' "
                    End If

                    strSql = strSql & " and artico.ar_codtagl <> 0 "
                    ' Sizes whose residual is zero for this index are skipped, so a line yields
                    ' rows only for the sizes still to be delivered.
                    strSql = strSql & " and ( movordtc.mo_quant" & Format(I, "00") & " - movordtc.mo_quaeva" & Format(I, "00") & " ) <> 0 "

                    Me.Execute(strSql)
                Next I
            End If

            ' Returns True whenever no statement failed. A failure never returns False, because it
            ' always leaves through the Catch.
            Return True
        Catch ex As Exception
            ' GestError receives the failing SQL text, which is the last statement assigned to
            ' strSql.
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSql, oApp.InfoError))
        End Try
    End Function
    ''' <summary>
    ''' Loads production proposals (ol_tipork 'H') as type 'F' rows with their full quantity.
    ''' Proposals carry no order number, so year, series, number and line are 0 or blank, and
    ''' ttd_progrol holds ol_progr to identify them.
    ''' </summary>
    Public Overridable Function CreaDispSca8_9(ByVal strDitta As String, ByVal bTCP As Boolean, ByVal nchkPropslpf() As Integer) As Boolean

        Dim I As Integer = 0
        Dim strSql As String = ""

        Try
            ' -------------------------------
            '  PROPOSTE Vend + Comp + Stock + Cons
            ' -------------------------------
            strSql = " INSERT INTO zzdispsca (codditt, ttd_codart, ttd_codmaga, ttd_datcons, " &
                            "ttd_tipork, ttd_anno, ttd_serie, ttd_numord, ttd_riga, " &
                            " ttd_progrol, ttd_lotto, ttd_commeca, " &
                            "ttd_unmis, ttd_colli, ttd_quant, ttd_ump, " &
                            "ttd_subcommeca, ttd_codclie, ttd_progrfp, ttd_progrfs, " &
                            "ttd_tipo, ttd_descr1, " &
                            "ttd_misura1, ttd_misura2, ttd_misura3, ttd_faseterz, ttd_commecaord)  " &
                            "SELECT " & CLN__STD.CStrSQL(strDitta) & ", ordlist.ol_codart, ordlist.ol_magaz, " &
                            "ordlist.ol_datcons, ordlist.ol_tipork, 0, ' ', " &
                            "0, 0, ordlist.ol_progr, 0, ordlist.ol_commeca, " &
                            "ordlist.ol_unmis, ordlist.ol_colli, ordlist.ol_quant, ordlist.ol_ump, " &
                            "ordlist.ol_subcommeca, ordlist.ol_codclie, 0, 0, 'F', anagra.an_descr1, ordlist.ol_misura1, ordlist.ol_misura2, ordlist.ol_misura3, ordlist.ol_fase, ordlist.ol_commeca  "
            ' anagra is LEFT JOINed, so a proposal with no matching account is still inserted, and
            ' its ttd_descr1 is NULL.
            strSql = strSql &
                            "FROM (ordlist INNER JOIN artico ON ordlist.codditt = artico.codditt AND " &
                            "ordlist.ol_codart = artico.ar_codart) " &
                            "LEFT JOIN anagra ON ordlist.codditt = anagra.codditt AND " &
                            "ordlist.ol_conto = anagra.an_conto " &
                            "WHERE ordlist.codditt = " & CLN__STD.CStrSQL(strDitta) &
                            " AND ol_tipork = 'H' "
            ' (1,0) keeps states S, P, Q and R; (0,1) keeps only the blank state; (1,1) keeps
            ' everything except T. (0,0) adds no condition, so closed 'T' proposals are included
            ' too.
            If nchkPropslpf(0) = 1 And nchkPropslpf(1) = 0 Then '     - solo propCompr()/propLotto:		[ ] 
                strSql = strSql &
                         "AND (ordlist.ol_stato = 'S' or ordlist.ol_stato = 'P' or ordlist.ol_stato = 'Q' or ordlist.ol_stato = 'R' ) "
            End If
            If nchkPropslpf(0) = 0 And nchkPropslpf(1) = 1 Then '     - solo proposte confermate:  	[ ] 
                strSql = strSql &
                         "AND ordlist.ol_stato = ' ' "
            End If
            If nchkPropslpf(0) = 1 And nchkPropslpf(1) = 1 Then '     - non proposte Chiuse (Tutto Meno T):  	[ ] 
                strSql = strSql &
                         "AND ordlist.ol_stato <> 'T' "
            End If
            ' Articles with a size table are excluded here and handled only by the bTCP loop
            ' below.
            strSql = strSql & " AND artico.ar_codtagl = 0 "
            Me.Execute(strSql)
            '' se è utilizzato lo sviluppo taglie 
            If bTCP = True Then
                ' One INSERT per size index. Quantity comes from ordlisttc.ol_quantNN and packages
                ' are forced to 0.
                For I = 1 To 24
                    ' Same column layout as the non-size statement, plus ttd_tctaglia from
                    ' tabtagl.tb_destNN and ttd_tcindtagl set to the index. For I = 12 this reads
                    ' ol_quant12 and tb_dest12.
                    strSql = "INSERT INTO zzdispsca (codditt, ttd_codart, ttd_codmaga, ttd_datcons, " &
                                    "ttd_tipork, ttd_anno, ttd_serie, ttd_numord, ttd_riga, " &
                                    "ttd_progrol, ttd_lotto, ttd_commeca, " &
                                    "ttd_unmis, ttd_colli, ttd_quant, ttd_ump, " &
                                    "ttd_subcommeca, ttd_codclie, ttd_progrfp, ttd_progrfs, " &
                                    "ttd_tipo, ttd_descr1, " &
                                    "ttd_misura1, ttd_misura2, ttd_misura3, ttd_faseterz, ttd_commecaord, " &
                                    "ttd_tctaglia, ttd_tcindtagl) " &
                                    "SELECT " & CLN__STD.CStrSQL(strDitta) & ", ordlist.ol_codart, ordlist.ol_magaz, " &
                                    "ordlist.ol_datcons, ordlist.ol_tipork, 0, ' ', " &
                                    "0, 0, ordlist.ol_progr, 0, ordlist.ol_commeca, " &
                                    "ordlist.ol_unmis, 0, ordlisttc.ol_quant" & Format(I, "00") & ", " &
                                    "ordlist.ol_ump, ordlist.ol_subcommeca, ordlist.ol_codclie, 0, 0, 'F', anagra.an_descr1, ordlist.ol_misura1, ordlist.ol_misura2, ordlist.ol_misura3, ordlist.ol_fase, ordlist.ol_commeca, " &
                                    "tabtagl.tb_dest" & Format(I, "00") & " , " & I & " "
                    ' ordlisttc and tabtagl are INNER JOINed, so a proposal needs a size row and
                    ' its article needs a matching size table to produce anything.
                    strSql = strSql &
                                    "FROM (((ordlist INNER JOIN artico ON ordlist.codditt = artico.codditt AND " &
                                    "ordlist.ol_codart = artico.ar_codart) " &
                                    "LEFT JOIN anagra ON ordlist.codditt = anagra.codditt AND " &
                                    "ordlist.ol_conto = anagra.an_conto ) " &
                                    "INNER JOIN ordlisttc ON ordlist.codditt = ordlisttc.codditt AND " &
                                    "ordlist.ol_progr = ordlisttc.ol_progr )  " &
                                    "INNER JOIN tabtagl ON artico.codditt = tabtagl.codditt AND " &
                                    "artico.ar_codtagl = tabtagl.tb_codtagl  " &
                                    "WHERE ordlist.codditt = " & CLN__STD.CStrSQL(strDitta) &
                                    " AND ol_tipork = 'H' "

                    If nchkPropslpf(0) = 1 And nchkPropslpf(1) = 0 Then '     - solo propCompr()/propLotto:		[ ] 
                        strSql = strSql &
                                "AND (ordlist.ol_stato = 'S' or ordlist.ol_stato = 'P' or ordlist.ol_stato = 'Q' or ordlist.ol_stato = 'R' ) "
                    End If
                    If nchkPropslpf(0) = 0 And nchkPropslpf(1) = 1 Then '     - solo proposte confermate:  	[ ] 
                        strSql = strSql &
                                "AND ordlist.ol_stato = ' ' "
                    End If
                    If nchkPropslpf(0) = 1 And nchkPropslpf(1) = 1 Then '     - non proposte Chiuse (Tutto Meno T):  	[ ] 
                        strSql = strSql &
                                "AND ordlist.ol_stato <> 'T' "
                    End If
                    ' No condition drops zero quantities for this index. Each proposal that passes
                    ' the joins therefore yields a row for every index 1 to 24, zero quantities
                    ' included.
                    strSql = strSql & " AND artico.ar_codtagl <> 0 "
                    Me.Execute(strSql)
                Next I
            End If
            ' Returns True only after the base insert and, when bTCP is set, all 24 size inserts
            ' have succeeded.
            Return True
        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSql, oApp.InfoError))
        End Try
    End Function
    ''' <summary>
    ''' Same construction as CreaDispSca8_9, but it reads ordlist rows of type 'O' and tags them
    ''' ttd_tipo 'E'. Order key fields are 0 or blank and ttd_progrol carries ol_progr. nchkPropmp
    ''' needs two elements.
    ''' </summary>
    Public Overridable Function CreaDispSca8_10(ByVal strDitta As String, ByVal bTCP As Boolean, ByVal nchkPropmp() As Integer) As Boolean

        Dim I As Integer = 0
        Dim strSql As String = ""

        Try
            ' ------------------------
            '      PROPOSTE MANUALE
            ' ------------------------
            strSql = " INSERT INTO zzdispsca (codditt, ttd_codart, ttd_codmaga, ttd_datcons, " &
                           "ttd_tipork, ttd_anno, ttd_serie, ttd_numord, ttd_riga, " &
                           " ttd_progrol, ttd_lotto, ttd_commeca, " &
                           "ttd_unmis, ttd_colli, ttd_quant, ttd_ump, " &
                           "ttd_subcommeca, ttd_codclie, ttd_progrfp, ttd_progrfs, " &
                           "ttd_tipo, ttd_descr1, " &
                           "ttd_misura1, ttd_misura2, ttd_misura3, ttd_faseterz, ttd_commecaord)  " &
                           "SELECT " & CLN__STD.CStrSQL(strDitta) & ", ordlist.ol_codart, ordlist.ol_magaz, " &
                           "ordlist.ol_datcons, ordlist.ol_tipork, 0, ' ', " &
                           "0, 0, ordlist.ol_progr, 0, ordlist.ol_commeca, " &
                           "ordlist.ol_unmis, ordlist.ol_colli, ordlist.ol_quant, ordlist.ol_ump, " &
                           "ordlist.ol_subcommeca, ordlist.ol_codclie, 0, 0, 'E', anagra.an_descr1, ordlist.ol_misura1, ordlist.ol_misura2, ordlist.ol_misura3, ordlist.ol_fase, ordlist.ol_commeca  "
            ' anagra is LEFT JOINed, so proposals with no matching account are still inserted,
            ' with a NULL description.
            strSql = strSql &
                            "FROM (ordlist INNER JOIN artico ON ordlist.codditt = artico.codditt AND " &
                            "ordlist.ol_codart = artico.ar_codart) " &
                            "LEFT JOIN anagra ON ordlist.codditt = anagra.codditt AND " &
                            "ordlist.ol_conto = anagra.an_conto " &
                            "WHERE ordlist.codditt = " & CLN__STD.CStrSQL(strDitta) &
                            " AND ol_tipork = 'O' "
            ' (1,0) keeps states S, P, Q and R; (0,1) keeps only the blank state; (1,1) excludes
            ' T. (0,0) adds no condition and includes every state.
            If nchkPropmp(0) = 1 And nchkPropmp(1) = 0 Then '      - solo propManuale confermate:		[ ] 
                strSql = strSql &
                         "AND (ordlist.ol_stato = 'S' or ordlist.ol_stato = 'P' or ordlist.ol_stato = 'Q' or ordlist.ol_stato = 'R' ) "
            End If
            If nchkPropmp(0) = 0 And nchkPropmp(1) = 1 Then '      - solo propManuale non confermate:	[ ] 
                strSql = strSql &
                         "AND ordlist.ol_stato = ' ' "
            End If
            If nchkPropmp(0) = 1 And nchkPropmp(1) = 1 Then '      - non propManuale Chiuse (Tutto Meno T):  	[ ] 
                strSql = strSql &
                         "AND ordlist.ol_stato <> 'T' "
            End If
            ' Only articles without a size table. Size articles are inserted only when bTCP is
            ' True.
            strSql = strSql & " AND artico.ar_codtagl = 0 "
            Me.Execute(strSql)
            ' se è utilizzato lo sviluppo taglie 
            If bTCP = True Then
                ' One INSERT per size index 1 to 24, with the index padded to two digits in the
                ' column names, for example ol_quant07.
                For I = 1 To 24
                    strSql = "INSERT INTO zzdispsca (codditt, ttd_codart, ttd_codmaga, ttd_datcons, " &
                                   "ttd_tipork, ttd_anno, ttd_serie, ttd_numord, ttd_riga, " &
                                   "ttd_progrol, ttd_lotto, ttd_commeca, " &
                                   "ttd_unmis, ttd_colli, ttd_quant, ttd_ump, " &
                                   "ttd_subcommeca, ttd_codclie, ttd_progrfp, ttd_progrfs, " &
                                   "ttd_tipo, ttd_descr1, " &
                                   "ttd_misura1, ttd_misura2, ttd_misura3, ttd_faseterz, ttd_commecaord, " &
                                   "ttd_tctaglia, ttd_tcindtagl) " &
                                   "SELECT " & CLN__STD.CStrSQL(strDitta) & ", ordlist.ol_codart, ordlist.ol_magaz, " &
                                   "ordlist.ol_datcons, ordlist.ol_tipork, 0, ' ', " &
                                   "0, 0, ordlist.ol_progr, 0, ordlist.ol_commeca, " &
                                   "ordlist.ol_unmis, 0, ordlisttc.ol_quant" & Format(I, "00") & ", " &
                                   "ordlist.ol_ump, ordlist.ol_subcommeca, ordlist.ol_codclie, 0, 0, 'E', anagra.an_descr1, ordlist.ol_misura1, ordlist.ol_misura2, ordlist.ol_misura3, ordlist.ol_fase, ordlist.ol_commeca, " &
                                   "tabtagl.tb_dest" & Format(I, "00") & " , " & I & " "
                    ' The INNER JOINs to ordlisttc and tabtagl drop proposals that lack a size row
                    ' or whose article has no size table entry.
                    strSql = strSql &
                                    "FROM (((ordlist INNER JOIN artico ON ordlist.codditt = artico.codditt AND " &
                                    "ordlist.ol_codart = artico.ar_codart) " &
                                    "LEFT JOIN anagra ON ordlist.codditt = anagra.codditt AND " &
                                    "ordlist.ol_conto = anagra.an_conto ) " &
                                    "INNER JOIN ordlisttc ON ordlist.codditt = ordlisttc.codditt AND " &
                                    "ordlist.ol_progr = ordlisttc.ol_progr )  " &
                                    "INNER JOIN tabtagl ON artico.codditt = tabtagl.codditt AND " &
                                    "artico.ar_codtagl = tabtagl.tb_codtagl  " &
                                    "WHERE ordlist.codditt = " & CLN__STD.CStrSQL(strDitta) &
                                    " AND ol_tipork = 'O' "
                    ' The state filter repeats the one on the non-size statement for each size
                    ' pass.
                    If nchkPropmp(0) = 1 And nchkPropmp(1) = 0 Then '      - solo propManuale confermate:		[ ] 
                        strSql = strSql &
                                 "AND (ordlist.ol_stato = 'S' or ordlist.ol_stato = 'P' or ordlist.ol_stato = 'Q' or ordlist.ol_stato = 'R' ) "
                    End If
                    If nchkPropmp(0) = 0 And nchkPropmp(1) = 1 Then '      - solo propManuale non confermate:	[ ] 
                        strSql = strSql &
                                 "AND ordlist.ol_stato = ' ' "
                    End If
                    If nchkPropmp(0) = 1 And nchkPropmp(1) = 1 Then '      - non propManuale Chiuse (Tutto Meno T):  	[ ] 
                        strSql = strSql &
                                 "AND ordlist.ol_stato <> 'T' "
                    End If
                    ' As in the other proposal loops, zero size quantities are not filtered out.
                    strSql = strSql & " AND artico.ar_codtagl <> 0 "
                    Me.Execute(strSql)
                Next I
            End If
            ' Reached only when every statement ran without throwing.
            Return True
        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSql, oApp.InfoError))
        End Try
    End Function
    ''' <summary>
    ''' Same construction as the other proposal methods, but it reads ordlist rows of type 'X' and
    ''' tags them ttd_tipo 'G'. Its warehouse is ol_magaz2 rather than ol_magaz, so these rows are
    ''' placed on the second warehouse of the proposal.
    ''' </summary>
    Public Overridable Function CreaDispSca8_11(ByVal strDitta As String, ByVal bTCP As Boolean, ByVal nchkProptra() As Integer) As Boolean

        Dim I As Integer = 0
        Dim strSql As String = ""

        Try
            ' ----------------------
            '         PROPOSTE TRASFERIMENTO
            ' ----------------------
            strSql = "INSERT INTO zzdispsca (codditt, ttd_codart, ttd_codmaga, ttd_datcons, " &
                            "ttd_tipork, ttd_anno, ttd_serie, ttd_numord, ttd_riga, " &
                            "ttd_progrol, ttd_lotto, ttd_commeca, " &
                            "ttd_unmis, ttd_colli, ttd_quant, ttd_ump, " &
                            "ttd_subcommeca, ttd_codclie, ttd_progrfp, ttd_progrfs, " &
                            "ttd_tipo, ttd_descr1, " &
                            "ttd_misura1, ttd_misura2, ttd_misura3, ttd_faseterz, ttd_commecaord) " &
                            "SELECT " & CLN__STD.CStrSQL(strDitta) & ", ordlist.ol_codart, ordlist.ol_magaz2, " &
                            "ordlist.ol_datcons, ordlist.ol_tipork, 0, ' ', " &
                            "0, 0, ordlist.ol_progr, 0, ordlist.ol_commeca, " &
                            "ordlist.ol_unmis, ordlist.ol_colli, ordlist.ol_quant, ordlist.ol_ump, " &
                            "ordlist.ol_subcommeca, ordlist.ol_codclie, 0, 0, 'G', anagra.an_descr1, ordlist.ol_misura1, ordlist.ol_misura2, ordlist.ol_misura3, ordlist.ol_fase, ordlist.ol_commeca "
            ' anagra is LEFT JOINed, so a missing account does not drop the proposal.
            strSql = strSql &
                            "FROM (ordlist INNER JOIN artico ON ordlist.codditt = artico.codditt AND " &
                            "ordlist.ol_codart = artico.ar_codart) " &
                            "LEFT JOIN anagra ON ordlist.codditt = anagra.codditt AND " &
                            "ordlist.ol_conto = anagra.an_conto " &
                            "WHERE ordlist.codditt = " & CLN__STD.CStrSQL(strDitta) &
                            " AND ol_tipork = 'X' "
            ' (1,0) keeps states S, P, Q and R; (0,1) keeps only the blank state; (1,1) excludes
            ' T. (0,0) adds no condition.
            If nchkProptra(0) = 1 And nchkProptra(1) = 0 Then '      - solo propTrasf confermate:	[ ] 
                strSql = strSql &
                         "AND (ordlist.ol_stato = 'S' or ordlist.ol_stato = 'P' or ordlist.ol_stato = 'Q' or ordlist.ol_stato = 'R' ) "
            End If
            If nchkProptra(0) = 0 And nchkProptra(1) = 1 Then '      - solo propTrasf non confermate:	[ ] 
                strSql = strSql &
                         "AND ordlist.ol_stato = ' ' "
            End If
            If nchkProptra(0) = 1 And nchkProptra(1) = 1 Then '      - non propTrasf Chiuse (Tutto Meno T):  	[ ] 
                strSql = strSql &
                         "AND ordlist.ol_stato <> 'T' "
            End If
            ' Only articles without a size table; size articles go through the bTCP loop.
            strSql = strSql & " AND artico.ar_codtagl = 0 "
            Me.Execute(strSql)
            ' se è utilizzato lo sviluppo taglie 
            If bTCP = True Then
                ' One INSERT per size index, 1 to 24.
                For I = 1 To 24
                    ' As in the non-size statement, ttd_codmaga is taken from ol_magaz2. Packages
                    ' are 0 and quantity comes from ordlisttc.ol_quantNN.
                    strSql = "INSERT INTO zzdispsca (codditt, ttd_codart, ttd_codmaga, ttd_datcons, " &
                                    "ttd_tipork, ttd_anno, ttd_serie, ttd_numord, ttd_riga, " &
                                    "ttd_progrol, ttd_lotto, ttd_commeca, " &
                                    "ttd_unmis, ttd_colli, ttd_quant, ttd_ump, " &
                                    "ttd_subcommeca, ttd_codclie, ttd_progrfp, ttd_progrfs, " &
                                    "ttd_tipo, ttd_descr1, " &
                                    "ttd_misura1, ttd_misura2, ttd_misura3, ttd_faseterz, ttd_commecaord, " &
                                    "ttd_tctaglia, ttd_tcindtagl) " &
                                    "SELECT " & CLN__STD.CStrSQL(strDitta) & ", ordlist.ol_codart, ordlist.ol_magaz2, " &
                                    "ordlist.ol_datcons, ordlist.ol_tipork, 0, ' ', " &
                                    "0, 0, ordlist.ol_progr, 0, ordlist.ol_commeca, " &
                                    "ordlist.ol_unmis, 0, ordlisttc.ol_quant" & Format(I, "00") & ", " &
                                    "ordlist.ol_ump, ordlist.ol_subcommeca, ordlist.ol_codclie, 0, 0, 'G', anagra.an_descr1, ordlist.ol_misura1, ordlist.ol_misura2, ordlist.ol_misura3, ordlist.ol_fase, ordlist.ol_commeca, " &
                                    "tabtagl.tb_dest" & Format(I, "00") & " , " & I & " "
                    ' ordlisttc and tabtagl are INNER JOINed. Proposals without size data or
                    ' without a matching size table produce no size rows.
                    strSql = strSql &
                                    "FROM (((ordlist INNER JOIN artico ON ordlist.codditt = artico.codditt AND " &
                                    "ordlist.ol_codart = artico.ar_codart) " &
                                    "LEFT JOIN anagra ON ordlist.codditt = anagra.codditt AND " &
                                    "ordlist.ol_conto = anagra.an_conto ) " &
                                    "INNER JOIN ordlisttc ON ordlist.codditt = ordlisttc.codditt AND " &
                                    "ordlist.ol_progr = ordlisttc.ol_progr )  " &
                                    "INNER JOIN tabtagl ON artico.codditt = tabtagl.codditt AND " &
                                    "artico.ar_codtagl = tabtagl.tb_codtagl  " &
                                    "WHERE ordlist.codditt = " & CLN__STD.CStrSQL(strDitta) &
                                    " AND ol_tipork = 'X' "
                    ' The state filter on each size pass matches the non-size statement.
                    If nchkProptra(0) = 1 And nchkProptra(1) = 0 Then '      - solo propTrasf confermate:	[ ] 
                        strSql = strSql &
                                 "AND (ordlist.ol_stato = 'S' or ordlist.ol_stato = 'P' or ordlist.ol_stato = 'Q' or ordlist.ol_stato = 'R' ) "
                    End If
                    If nchkProptra(0) = 0 And nchkProptra(1) = 1 Then '      - solo propTrasf non confermate:	[ ] 
                        strSql = strSql &
                                 "AND ordlist.ol_stato = ' ' "
                    End If
                    If nchkProptra(0) = 1 And nchkProptra(1) = 1 Then '      - non propTrasf Chiuse (Tutto Meno T):  	[ ] 
                        strSql = strSql &
                                 "AND ordlist.ol_stato <> 'T' "
                    End If
                    ' Zero quantities per size are not excluded, so every index produces a row for
                    ' each matched proposal.
                    strSql = strSql & " AND artico.ar_codtagl <> 0 "
                    Me.Execute(strSql)
                Next I
            End If

            ' Returns True when all inserts succeeded; any error leaves through the Catch instead.
            Return True
        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSql, oApp.InfoError))
        End Try
    End Function
    ''' <summary>
    ''' Replaces each row's warehouse with the alternative warehouse tb_magass that tabmaga defines
    ''' for it. Rows whose warehouse has tb_magass 0, or has no tabmaga row, keep their warehouse.
    ''' The UPDATE ... FROM ... JOIN form is SQL Server syntax.
    ''' </summary>
    Public Overridable Function CreaDispSca8_12(ByVal strDitta As String) As Boolean

        Dim strSql As String = ""

        Try
            ' inizio ad aggiornare la tabella di disposizione per l'immissione dei magazzini alternativi
            strSql = "UPDATE zzdispsca "
            ' A single pass with no chaining: if warehouse 5 has tb_magass 9 and warehouse 9 has
            ' tb_magass 12, a row on 5 ends on 9, not 12. The company filter sits on
            ' tabmaga.codditt, and the join ties it to zzdispsca.codditt.
            strSql = strSql & "SET ttd_codmaga = tb_magass " &
                "FROM zzdispsca" &
                " INNER JOIN tabmaga ON tabmaga.codditt = zzdispsca.codditt" &
                " AND tabmaga.tb_codmaga = zzdispsca.ttd_codmaga " &
                "WHERE tabmaga.codditt = " & CLN__STD.CStrSQL(strDitta) &
                " AND tb_magass <> 0 "
            ' Affects only rows already in zzdispsca, so it changes only rows that earlier inserts
            ' placed there.
            Me.Execute(strSql)

            ' Returns True once the single UPDATE has run.
            Return True
        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSql, oApp.InfoError))
        End Try
    End Function
    ''' <summary>
    ''' Clears job-order and phase fields on zzdispsca rows according to how the article manages
    ''' them. Each UPDATE joins artico on company and article code, so rows whose article has no
    ''' artico row are left untouched.
    ''' </summary>
    Public Overridable Function CreaDispSca8_13(ByVal strDitta As String, ByVal bModLex As Boolean) As Boolean

        Dim strSql As String = ""

        Try
            ' ttd_commeca and ttd_subcommeca survive only when ar_gescomm is 'S'. Any other value,
            ' including 'O', resets them to 0 and blank.
            strSql = " UPDATE zzdispsca " &
                " SET ttd_commeca = 0, ttd_subcommeca = ' ' " &
                " FROM zzdispsca " &
                "INNER JOIN artico ON artico.codditt = zzdispsca.codditt AND artico.ar_codart = zzdispsca.ttd_codart " &
                " WHERE artico.codditt = " & CLN__STD.CStrSQL(strDitta) &
                " AND artico.ar_gescomm <> 'S'"
            Me.Execute(strSql)

            ' ttd_commecaord survives only when ar_gescomm is 'O'. An article with 'S' therefore
            ' keeps ttd_commeca but loses ttd_commecaord, and any other value clears both.
            strSql = " UPDATE zzdispsca " &
                " SET ttd_commecaord = 0 " &
                " FROM zzdispsca " &
                "INNER JOIN artico ON artico.codditt = zzdispsca.codditt AND artico.ar_codart = zzdispsca.ttd_codart " &
                " WHERE artico.codditt = " & CLN__STD.CStrSQL(strDitta) &
                " AND artico.ar_gescomm <> 'O'"
            Me.Execute(strSql)

            ' Phases are cleared for ar_gesfasi 'N' in every case. For 'S' they are cleared only
            ' when bModLex is False. Any other ar_gesfasi value keeps ttd_faseterz.
            strSql = " UPDATE zzdispsca " &
                " SET ttd_faseterz = 0 " &
                " FROM zzdispsca " &
                "INNER JOIN artico ON artico.codditt = zzdispsca.codditt AND artico.ar_codart = zzdispsca.ttd_codart " &
                " WHERE artico.codditt = " & CLN__STD.CStrSQL(strDitta) &
                " AND (artico.ar_gesfasi = 'N' OR (artico.ar_gesfasi = 'S' AND " & IIf(Not bModLex, "1=1", "1=0").ToString() & "))"
            ' IIf makes the 'S' branch "1=1" when bModLex is False and "1=0" when it is True. With
            ' bModLex True, an 'S' article keeps its phase, for example 20, while an 'N' article
            ' is still reset to 0.
            Me.Execute(strSql)

            ' Returns True after all three updates. A failure in a later statement leaves the
            ' earlier ones already applied.
            Return True
        Catch ex As Exception
            Throw New NTSException(CLN__STD.GestError(ex, Me, strSql, oApp.InfoError))
        End Try
    End Function
#End Region

End Class
