''' <summary>Job 8: demand from orders, lists, tasks and proposals in zzdomind, then its cleaning steps.</summary>
Public Class DemandTests
    Inherits DbTest

    ''' <summary>
    ''' Processing date as a dd/MM/yyyy string, passed to 8_3, 8_6 and 8_20. The task without a
    ''' deadline is expected on 03-01, which is this date.
    ''' </summary>
    Private Const DATELAB As String = "01/03/2026"

    ' Rows of the main run, in the order written: type|article|warehouse|delivery|job order|phase|first phase|quantity|size.
    Private Shared ReadOnly RIGHE_BASE As String() = {
        "R|A|1|03-01|5|0|0|50|", "R|T|1|03-02|0|0|0|5|S",
        "V|A|1|03-03|5|0|0|50|", "V|T|1|03-04|0|0|0|5|S",
        " |A|1|03-11|5|0|0|4|", " |T|1|03-11|0|0|0|6|S",
        " |A|8|03-20|5|3|0|9|", " |A|8|03-01|5|3|0|8|",
        "#|A|1|03-06|5|0|0|50|",
        "Y|A|1|03-07|5|0|10|50|", "Y|T|1|03-08|0|0|0|5|S",
        "X|A|1|03-09|5|0|0|50|", "X|T|1|03-10|0|0|0|5|S",
        "Y|A|1|03-12|5|0|20|12|", "Y|T|1|03-13|0|0|20|7|S",
        "X|A|1|03-14|5|0|0|15|"}

    ''' <summary>One order line of its own order (number nNum, delivered on 03-nNum): 100 ordered, 30 delivered, 20 booked;
    ''' article T has sizes 1 (10, 2, 3) and 2 (3, 1, 2); 'Y' and 'X' lines get their keyord row.</summary>
    Private Sub Riga(ByVal strTipork As String, ByVal nNum As Integer, ByVal strArt As String, ByVal nComm As Integer, _
                     Optional ByVal nMagaz2 As Integer = 0, Optional ByVal nNumOr As Integer = 0)
        ' The order number doubles as the day of March, so order 7 delivers on 03-07, as in the
        ' "Y|A|1|03-07…" row of RIGHE_BASE.
        Dim dData As New Date(2026, 3, nNum)
        Ins("testord", "codditt", DITTA, "td_tipork", strTipork, "td_anno", 2026, "td_serie", "A", "td_numord", nNum, "td_conto", 100, "td_datord", dData)
        ' 100 ordered, 30 delivered and 20 booked: with booking out the row is 100 - 30 - 20 = 50,
        ' with booking in it is 100 - 30 = 70. mo_tiporkor is "H" only when a parent order number
        ' is given, which ties the 'Y' lines to order H 5.
        Ins("movord", "codditt", DITTA, "mo_tipork", strTipork, "mo_anno", 2026, "mo_serie", "A", "mo_numord", nNum, "mo_riga", 1, "mo_codart", strArt, _
            "mo_magaz", 1, "mo_magaz2", nMagaz2, "mo_datcons", dData, "mo_quant", 100, "mo_quaeva", 30, "mo_quapre", 20, "mo_colli", 10, "mo_coleva", 3, _
            "mo_colpre", 2, "mo_commeca", nComm, "mo_tiporkor", If(nNumOr > 0, "H", " "), "mo_annoor", 2026, "mo_serieor", "A", "mo_numordor", nNumOr, "mo_rigaor", 1)
        ' Size 1 is 10 - 2 - 3 = 5 and size 2 is 3 - 1 - 2 = 0, so the main run writes only the
        ' size labelled "S", with 5. With booking in, it also writes "M", with 2.
        If strArt = "T" Then Ins("movordtc", "codditt", DITTA, "mo_tipork", strTipork, "mo_anno", 2026, "mo_serie", "A", "mo_numord", nNum, "mo_riga", 1, _
            "mo_quant01", 10, "mo_quaeva01", 2, "mo_quapre01", 3, "mo_quant02", 3, "mo_quaeva02", 1, "mo_quapre02", 2)
        ' Only 'Y' and 'X' lines get a keyord row, keyed like the order line and marked committed
        ' in warehouse 1.
        If strTipork = "Y" Or strTipork = "X" Then Ins("keyord", "codditt", DITTA, "ko_tipork", strTipork, "ko_anno", 2026, "ko_serie", "A", "ko_numord", nNum, _
            "ko_riga", 1, "ko_codart", strArt, "ko_conto", 100, "ko_datcons", dData, "ko_impeg", 1, "ko_magaz", 1)
    End Sub

    ''' <summary>
    ''' One ordlist proposal in warehouse 1 for customer 100. For article T, the whole quantity goes
    ''' to size 1.
    ''' </summary>
    Private Sub Lista(ByVal nProgr As Integer, ByVal strTipork As String, ByVal strArt As String, ByVal nDay As Integer, ByVal nQuant As Integer, _
                      ByVal nComm As Integer, Optional ByVal nOlProgr As Integer = 0)
        ' nOlProgr points the proposal at the zzattivit phases written in Fonti. Proposals 2 and 3
        ' use it and expect first phase 20.
        Ins("ordlist", "codditt", DITTA, "ol_progr", nProgr, "ol_tipork", strTipork, "ol_codart", strArt, "ol_magaz", 1, "ol_datcons", New Date(2026, 3, nDay), _
            "ol_quant", nQuant, "ol_commeca", nComm, "ol_conto", 100, "ol_olprogr", nOlProgr)
        If strArt = "T" Then Ins("ordlisttc", "codditt", DITTA, "ol_progr", nProgr, "ol_quant01", nQuant)
    End Sub

    ''' <summary>One source of each kind, for article A (job order 5) and, where sizes are read, sized article T (job order 0).</summary>
    Private Sub Fonti()
        ' Last phase 3 of article A is the phase of the two expected task rows " |A|8|…|5|3|…".
        Ins("artico", "codditt", DITTA, "ar_codart", "A", "ar_consmrp", "S", "ar_ultfase", 3)
        Ins("artico", "codditt", DITTA, "ar_codart", "T", "ar_consmrp", "S", "ar_codtagl", 1)
        ' Size 1 is labelled "S" and size 2 "M". These labels are the last field of the sized
        ' rows.
        Ins("tabtagl", "codditt", DITTA, "tb_codtagl", 1, "tb_dest01", "S", "tb_dest02", "M")
        ' Account 100 is every order's customer. Its description is checked on the 'X' row at the
        ' end of the first test.
        Ins("anagra", "codditt", DITTA, "an_conto", 100, "an_descr1", "Rossi")
        Riga("R", 1, "A", 5) : Riga("R", 2, "T", 0)
        Riga("V", 3, "A", 5) : Riga("V", 4, "T", 0)
        ' Order H 5 is the parent named by nNumOr of the 'Y' lines. No expected row has type H or
        ' article P.
        Riga("H", 5, "P", 5)
        ' A '#' line is read like the others and expected as "#|A|1|03-06|5|0|0|50|".
        Riga("#", 6, "A", 5)
        Riga("Y", 7, "A", 5, nNumOr:=5) : Riga("Y", 8, "T", 0, nNumOr:=5)
        ' The 'X' lines carry a second warehouse, 2, yet their expected rows stay in warehouse 1.
        Riga("X", 9, "A", 5, nMagaz2:=2) : Riga("X", 10, "T", 0, nMagaz2:=2)
        For Each nFase In {20, 10}
            Ins("attivit", "codditt", DITTA, "at_tipork", "H", "at_anno", 2026, "at_serie", "A", "at_numord", 7, "at_riga", 1, "at_fase", nFase)
        Next
        ' Two production list lines, both due 03-11: A with 4 on job order 5, and sized T with 6.
        ' Both are expected with a blank type.
        Ins("listprod", "codditt", DITTA, "lp_progr", 1, "lp_codart", "A", "lp_codmaga", 1, "lp_datcons", New Date(2026, 3, 11), "lp_quant", 4, "lp_commeca", 5, "lp_codlpro", 1)
        Ins("listprod", "codditt", DITTA, "lp_progr", 2, "lp_codart", "T", "lp_codmaga", 1, "lp_datcons", New Date(2026, 3, 11), "lp_quant", 6, "lp_codlpro", 1)
        Ins("listprodtc", "codditt", DITTA, "lpt_progr", 2, "lpt_quant01", 6)
        ' Proposal 1, variant 1, on job order 5. The tasks below point to it through tsk_prevnum
        ' and tsk_varid.
        Ins("prevent", "codditt", DITTA, "pre_varid", 1, "pre_prevnum", 1, "pre_commeca", 5, "pre_stato", "3")
        ' Task 1 has a deadline of 03-20 and 9 remaining. Task 2 has no deadline (DBNull) and 8
        ' remaining, and is expected on 03-01.
        For Each oTask In {(1, CObj(New Date(2026, 3, 20)), 9), (2, CObj(DBNull.Value), 8)}
            Ins("tasks", "codditt", DITTA, "tsk_commeca", 5, "tsk_taskid", oTask.Item1, "tsk_codart", "A", "tsk_darave", "D", "tsk_deadline", oTask.Item2, _
                "tsk_flevas", "C", "tsk_gestcost", "3", "tsk_prevnum", 1, "tsk_remqta", oTask.Item3, "tsk_tipotask", "5", "tsk_varid", 1)
        Next
        ' Proposal of type H on article P, which adds no expected row.
        Lista(1, "H", "P", 5, 1, 5)
        Lista(2, "Y", "A", 12, 12, 5, 1) : Lista(3, "Y", "T", 13, 7, 0, 1)
        Lista(4, "X", "A", 14, 15, 5)
        ' Phases 30 and 20 of proposal 1. The rows from proposals 2 and 3 expect 20, the lower
        ' one.
        For Each nFase In {30, 20}
            Ins("zzattivit", "codditt", DITTA, "at_progr", 1, "at_fase", nFase)
        Next
    End Sub

    ''' <summary>Loads the demand as a caller does, 8_1 to 8_14 with the size passes; returns lRow.</summary>
    Private Function Carica(ByVal nPrenotfabb As Integer, ByVal nPrenotDisp As Integer, ByVal lDa As Integer, ByVal lA As Integer, ByVal strFiltro As String) As Integer
        ' lRow is passed by reference through the steps and holds the running count of written
        ' rows, which the function returns.
        Dim lRow As Integer = 0
        ' Selection is on only when the caller gives filter text.
        Dim bSel As Boolean = strFiltro <> ""
        ' Each step must succeed. The steps run in the fixed sequence a caller uses, because
        ' RIGHE_BASE follows the order in which rows are written.
        Assert.True(oCld.CreaDomind8_1(DITTA))
        Assert.True(oCld.CreaDomind8_2(DITTA, True, False, lDa, lA, nPrenotfabb, bSel, strFiltro, nPrenotDisp, lRow))
        Assert.True(oCld.CreaDomind8_3(DITTA, True, False, lDa, lA, nPrenotfabb, bSel, strFiltro, nPrenotDisp, False, DATELAB, lRow))
        Assert.True(oCld.CreaDomind8_4(DITTA, True, False, lDa, lA, 0, 999, lRow))
        Assert.True(oCld.CreaDomind8_5(DITTA, False, lDa, lA, 0, False, lRow))
        ' Warehouse 8 passed here is where the task rows are expected.
        Assert.True(oCld.CreaDomind8_6(DITTA, 8, False, DATELAB, lDa, lA, 0, False, lRow))
        Assert.True(oCld.CreaDomind8_7(DITTA, 8))
        Assert.True(oCld.CreaDomind8_8(DITTA, nPrenotfabb, False, lDa, lA, lRow))
        Assert.True(oCld.CreaDomind8_9(DITTA, True, lDa, lA, nPrenotDisp, bSel, strFiltro, {0, 0}, True, lRow))
        Assert.True(oCld.CreaDomind8_10(DITTA))
        Assert.True(oCld.CreaDomind8_11(DITTA, True, lDa, lA, nPrenotDisp, True, {0, 0}, lRow))
        Assert.True(oCld.CreaDomind8_12(DITTA, True, lDa, lA, {1, 1}, True, lRow))
        Assert.True(oCld.CreaDomind8_13(DITTA))
        Assert.True(oCld.CreaDomind8_14(DITTA, True, lDa, lA, True, {1, 1}, lRow))
        Return lRow
    End Function

    ''' <summary>The non-zero rows of zzdomind in the order written, as in RIGHE_BASE.</summary>
    Private Function Righe() As String()
        ' Builds the same pipe-separated text as RIGHE_BASE. The quantity is cast to an integer so
        ' 50 prints without decimals. CONCAT_WS skips NULLs, so the trailing '|' of unsized rows
        ' shows an empty size value rather than NULL.
        Return Leggi("SELECT CONCAT_WS('|', tti_tipork, tti_codart, tti_codmaga, DATE_FORMAT(tti_datcons, '%m-%d'), tti_commeca, tti_faseterz, tti_fase1, " & _
                     "CAST(tti_quant AS SIGNED), tti_tctaglia) FROM zzdomind WHERE tti_quant <> 0 ORDER BY tti_progr").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray()
    End Function

    <Fact>
    Public Sub EverySourceWritesItsDemandRows()
        Fonti()

        ' Job orders 0 to 999999 cover every source, and no filter or booking option is applied.
        Dim lRow As Integer = Carica(0, 0, 0, 999999, "")

        ' Assert.Equal on arrays is order-sensitive, so the write order is checked as well.
        Assert.Equal(RIGHE_BASE, Righe())
        ' The sized production list line writes all 24 sizes, 23 of them zero; lRow counts every row.
        Assert.Equal(39, lRow)
        ' The table count must match lRow: 16 non-zero rows plus 23 zero size rows.
        Assert.Equal(39, CInt(Valore("SELECT COUNT(*) FROM zzdomind")))
        ' The 'X' order row (progrol 0), not the proposal row, gets the customer description from
        ' anagra.
        Assert.Equal("Rossi", CStr(Valore("SELECT tti_descr1 FROM zzdomind WHERE tti_tipork = 'X' AND tti_progrol = 0 AND tti_codart = 'A'")))
    End Sub

    <Fact>
    Public Sub BookedQuantitiesCountOnlyWhenTheOptionsSaySo()
        Fonti()
        ' Marks the booking of the 'Y' line of article A as closed.
        Esegui("UPDATE movord SET mo_flevapre = 'S' WHERE mo_tipork = 'Y' AND mo_codart = 'A'")

        ' Booked quantities out: a line whose booking is closed gives no commitment.
        Carica(0, 0, 0, 999999, "")
        ' With booking out, the closed 'Y' line of order 7 writes no row.
        Assert.DoesNotContain("Y|A|1|03-07|5|0|10|50|", Righe())

        ' Booked quantities in: 100 - 30 = 70, size 1 10 - 2 = 8, size 2 3 - 1 = 2 now counts.
        Carica(1, 1, 0, 999999, "")
        ' Sized rows now split into size "S" (8) and "M" (2). Rows from lists, tasks and proposals
        ' keep their quantities.
        Assert.Equal({"R|A|1|03-01|5|0|0|70|", "R|T|1|03-02|0|0|0|8|S", "R|T|1|03-02|0|0|0|2|M",
                      "V|A|1|03-03|5|0|0|70|", "V|T|1|03-04|0|0|0|8|S", "V|T|1|03-04|0|0|0|2|M",
                      " |A|1|03-11|5|0|0|4|", " |T|1|03-11|0|0|0|6|S",
                      " |A|8|03-20|5|3|0|9|", " |A|8|03-01|5|3|0|8|",
                      "#|A|1|03-06|5|0|0|70|",
                      "Y|A|1|03-07|5|0|10|70|", "Y|T|1|03-08|0|0|0|8|S", "Y|T|1|03-08|0|0|0|2|M",
                      "X|A|1|03-09|5|0|0|70|", "X|T|1|03-10|0|0|0|8|S", "X|T|1|03-10|0|0|0|2|M",
                      "Y|A|1|03-12|5|0|20|12|", "Y|T|1|03-13|0|0|20|7|S",
                      "X|A|1|03-14|5|0|0|15|"}, Righe())
    End Sub

    <Fact>
    Public Sub TheJobOrderRangeKeepsOnlyItsJobOrders()
        Fonti()

        ' A range from 5 to 5 selects job order 5 alone.
        Carica(0, 0, 5, 5, "")

        ' The job order is the fifth field. Every article T row has job order 0 and drops out,
        ' while all other rows stay.
        Assert.Equal(RIGHE_BASE.Where(Function(s) s.Split("|"c)(4) = "5"), Righe())
    End Sub

    <Fact>
    Public Sub TheCallersFilterTextNarrowsOrdersAndCommitments()
        Fonti()

        ' The filter names a movord column, so it only makes sense for steps that read movord.
        Carica(0, 0, 0, 999999, "movord.mo_codart = 'T'")

        ' Customer orders, sales orders and production commitments keep article T only; the other sources are untouched.
        Dim aTolte As String() = {"R|A|1|03-01|5|0|0|50|", "V|A|1|03-03|5|0|0|50|", "Y|A|1|03-07|5|0|10|50|"}
        ' The 'X' order row of article A stays, so the filter is not applied to that source.
        Assert.Equal(RIGHE_BASE.Where(Function(s) Not aTolte.Contains(s)), Righe())
    End Sub

    ' ---- Cleaning steps, on zzdomind rows as the loading leaves them ----

    Private Function Dom(ByVal strArt As String, ByVal nMaga As Integer, ByVal strTipork As String, ByVal dData As Date, ByVal nQuant As Integer, _
                         Optional ByVal nComm As Integer = 0, Optional ByVal nFase As Integer = 0, Optional ByVal strDitta As String = DITTA) As Integer
        ' Every test row has coddb equal to the article and an order date equal to delivery. That
        ' makes later changes to either field visible through Vedi.
        Ins("zzdomind", "codditt", strDitta, "tti_codart", strArt, "tti_coddb", strArt, "tti_codmaga", nMaga, "tti_tipork", strTipork, "tti_datcons", dData, _
            "tti_datord", dData, "tti_quant", nQuant, "tti_commeca", nComm, "tti_faseterz", nFase)
        ' MAX over the whole table works because rows are inserted one at a time and each insert
        ' gets a higher progr.
        Return CInt(Valore("SELECT MAX(tti_progr) FROM zzdomind"))
    End Function

    Private Function Vedi(ByVal nProgr As Integer) As String
        ' Returns article|warehouse|delivery|order date|job order|phase|coddb.
        Return CStr(Valore("SELECT CONCAT_WS('|', tti_codart, tti_codmaga, DATE_FORMAT(tti_datcons, '%m-%d'), DATE_FORMAT(tti_datord, '%m-%d'), tti_commeca, " & _
                           "tti_faseterz, tti_coddb) FROM zzdomind WHERE tti_progr = @p0", nProgr))
    End Function

    ''' <summary>What a caller does with the rows of 8_26/8_27: moves each to the first day of its month through 8_26_1.</summary>
    Private Sub Raggruppa(ByVal dtt As DataTable)
        ' A missing warehouse grouping period is passed as "". The target date is the first day of
        ' the row's month, as dd/MM/yyyy, so 17/04/2026 becomes 01/04/2026.
        For Each dr As DataRow In dtt.Rows
            Assert.True(oCld.CreaDomind8_26_1(DITTA, If(IsDBNull(dr("am_perragg")), "", CStr(dr("am_perragg"))), CStr(dr("ar_perragg")), _
                                              "01/" & CDate(dr("tti_datcons")).ToString("MM/yyyy"), CInt(dr("tti_progr"))))
        Next
    End Sub

    <Fact>
    Public Sub CleaningStepsTidyTheDemand()
        ' Warehouse 9 is not in MRP. Its row disappears in 8_17/8_18, taking the count from 6 to 4
        ' together with the zero row.
        Ins("tabmaga", "codditt", DITTA, "tb_codmaga", 9, "tb_consmrp", "N")
        ' Warehouse 2 has substitute warehouse 3, so row nA ends in warehouse 3.
        Ins("tabmaga", "codditt", DITTA, "tb_codmaga", 2, "tb_consmrp", "S", "tb_magass", 3)
        ' A manages neither job orders nor phases, so nA loses job order 7 and phase 4. It takes
        ' coddb "DBA" and a fence of 10 days.
        Ins("artico", "codditt", DITTA, "ar_codart", "A", "ar_gescomm", "N", "ar_gesfasi", "N", "ar_coddb", "DBA", "ar_fpfence", 10, "ar_perragg", "G")
        Ins("artico", "codditt", DITTA, "ar_codart", "B", "ar_gescomm", "N", "ar_gesfasi", "N", "ar_perragg", "M")
        Ins("artico", "codditt", DITTA, "ar_codart", "F", "ar_gescomm", "S", "ar_gesfasi", "S", "ar_perragg", "G")
        ' O is expected to stay unchanged and to produce the "'O' fittizio" message.
        Ins("artico", "codditt", DITTA, "ar_codart", "O", "ar_gescomm", "S", "ar_gesfasi", "N", "ar_perragg", "G", "ar_tipoopz", "S")
        Ins("artfasi", "codditt", DITTA, "af_codart", "F", "af_fase", 10)
        ' A per-warehouse grouping period "M" for F phase 10 in warehouse 1. 8_27 returns F's row,
        ' not 8_26.
        Ins("artmaga", "codditt", DITTA, "am_codart", "F", "am_fase", 10, "am_codmaga", 1, "am_perragg", "M")
        Dom("A", 9, "R", New Date(2026, 2, 10), 5)
        Dom("A", 1, "R", New Date(2026, 3, 20), 0)
        Dim nA As Integer = Dom("A", 2, "R", New Date(2026, 2, 20), 5, 7, 4)
        Dim nB As Integer = Dom("B", 1, "V", New Date(2026, 4, 17), 3)
        ' A 'Y' row dated 02-25, before the 05/03/2026 passed to 8_20. It ends with order date
        ' 03-05 and, after grouping, delivery 03-01.
        Dim nF As Integer = Dom("F", 1, "Y", New Date(2026, 2, 25), 2, 9, 10)
        Dim nO As Integer = Dom("O", 1, "R", New Date(2026, 4, 10), 1)
        ' Starts at the six rows inserted above; 8_17/8_18 lower it as they delete.
        Dim lRow As Integer = 6
        Dim strErr As String = ""
        Dim dtt As DataTable = Nothing

        Assert.True(oCld.CreaDomind8_17(DITTA, lRow))
        Assert.True(oCld.CreaDomind8_18(DITTA, False, lRow))
        Assert.Equal(4, lRow)
        Assert.True(oCld.CreaDomind8_19(DITTA, False))
        Assert.True(oCld.CreaDomind8_20(DITTA, 0, DATELAB, 1, 0, "05/03/2026"))
        Assert.True(oCld.CreaDomind8_21(DITTA))
        Assert.True(oCld.CreaDomind8_22(DITTA, True))
        Assert.True(oCld.CreaDomind8_23(DITTA, strErr))
        ' strErr collects the messages of 8_23 and 8_24, one per CRLF-terminated line.
        Assert.True(oCld.CreaDomind8_24(DITTA, 5, strErr))
        ' The caller moves 'R' rows inside the fence to its end, and grouped rows to the first day of their month.
        Assert.True(oCld.CreaDomind8_25(DITTA, dtt))
        ' Only nA is inside the fence. The caller moves it to 1 March + 10 days = 11 March.
        Assert.Equal({nA}, dtt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("tti_progr"))))
        Assert.Equal(10, CInt(dtt.Rows(0)("ar_fpfence")))
        Assert.True(oCld.CreaDomind8_25_1(DITTA, "11/03/2026", nA))
        Assert.True(oCld.CreaDomind8_26(DITTA, dtt))
        ' Sorted before comparing because the row order of 8_26 is not asserted.
        Assert.Equal({nA, nB, nO}, dtt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("tti_progr"))).OrderBy(Function(n) n))
        ' A and O have period "G" and keep their dates. B has period "M" and goes from 04-17 to
        ' 04-01.
        Raggruppa(dtt)
        Assert.True(oCld.CreaDomind8_27(DITTA, dtt))
        Assert.Equal({nF}, dtt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("tti_progr"))))
        ' F uses the warehouse period "M", so 03-05 becomes 03-01.
        Raggruppa(dtt)

        Assert.Equal(4, CInt(Valore("SELECT COUNT(*) FROM zzdomind")))
        Assert.Equal("A|3|03-11|02-20|0|0|DBA", Vedi(nA))
        Assert.Equal("B|1|04-01|04-17|0|0|B", Vedi(nB))
        Assert.Equal("F|1|03-01|03-05|9|10|F", Vedi(nF))
        Assert.Equal("O|1|04-10|04-10|0|0|O", Vedi(nO))
        Assert.Contains("'O' fittizio", strErr)
        Assert.Contains("'F', commessa 9.", strErr)
        ' Exactly two messages: splitting on CRLF leaves one extra empty piece.
        Assert.Equal(2, strErr.Split(vbCrLf).Length - 1)
    End Sub

    <Fact>
    Public Sub IgnoringCommitmentDatesLeavesOtherCompaniesAlone()
        ' The same 'Y'/'X' row for another company shows that 8_20 only touches DITTA.
        Dim nY As Integer = Dom("F", 1, "Y", New Date(2026, 4, 20), 2)
        Dim nX As Integer = Dom("F", 1, "X", New Date(2026, 4, 20), 2, strDitta:="D2")

        Assert.True(oCld.CreaDomind8_20(DITTA, 0, DATELAB, 0, 1, "05/03/2026"))

        ' With these flags the row moves to DATELAB's 03-01 in both dates, while the D2 row keeps
        ' 04-20.
        Assert.Equal("F|1|03-01|03-01|0|0|F", Vedi(nY))
        Assert.Equal("F|1|04-20|04-20|0|0|F", Vedi(nX))
    End Sub

    <Fact>
    Public Sub PhasesAreClearedOnlyForTheCompanysRows()
        For Each strDitta In {DITTA, "D2"}
            Ins("artico", "codditt", strDitta, "ar_codart", "F", "ar_gescomm", "S", "ar_gesfasi", "S")
        Next
        Dim nF As Integer = Dom("F", 1, "R", New Date(2026, 4, 20), 2, 9, 10)
        Dim nAltra As Integer = Dom("F", 1, "R", New Date(2026, 4, 20), 2, 9, 10, "D2")

        ' Without bModLEX the phase goes on phase-managed articles too, but only in the company run.
        Assert.True(oCld.CreaDomind8_22(DITTA, False))

        ' The phase is cleared but job order 9 stays.
        Assert.Equal("F|1|04-20|04-20|9|0|F", Vedi(nF))
        Assert.Equal("F|1|04-20|04-20|9|10|F", Vedi(nAltra))
    End Sub

    <Fact>
    Public Sub ZeroDemandIsRemovedOnlyForTheCompany()
        ' Zero rows in both companies; lRow starts at 1 for the one DITTA row.
        Dom("F", 1, "R", New Date(2026, 4, 20), 0)
        Dim nAltra As Integer = Dom("F", 1, "R", New Date(2026, 4, 20), 0, strDitta:="D2")
        Dim lRow As Integer = 1

        Assert.True(oCld.CreaDomind8_18(DITTA, False, lRow))

        Assert.Equal(0, lRow)
        ' Only the other company's zero row remains.
        Assert.Equal({nAltra}, Leggi("SELECT tti_progr FROM zzdomind").Rows.Cast(Of DataRow).Select(Function(r) CInt(r("tti_progr"))))
    End Sub

End Class
