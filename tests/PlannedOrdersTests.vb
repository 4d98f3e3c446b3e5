''' <summary>Job 14: building planned orders in the work tables.</summary>
Public Class PlannedOrdersTests
    Inherits DbTest

    ''' <summary>
    ''' Instance ids for the four work tables; the closing assertions filter ttzzatt, ttzzass and
    ''' ttorlisttc by instid, so every call that writes or reads one of these tables passes that
    ''' table's constant.
    ''' </summary>
    Private Const II_ZZATT As Integer = 11, II_ZZASS As Integer = 12, II_ORLIST As Integer = 13, II_ORLISTTC As Integer = 14
    ''' <summary>
    ''' TrovaProposta and InsertTTOrlist both use this delivery date, so the proposal written in the
    ''' first test is found again by the second lookup.
    ''' </summary>
    Private ReadOnly dtCons As New Date(2026, 3, 2)

    Private Function Righe(ByVal dtt As DataTable, ByVal strColonna As String) As String
        ' Joins one column over all rows, in row order, with commas; Convert.ToString turns DBNull
        ' into an empty string, and an empty table gives "", which is how "no proposal" is
        ' asserted.
        Return String.Join(",", dtt.Rows.Cast(Of DataRow).Select(Function(r) Convert.ToString(r(strColonna))))
    End Function

    ''' <summary>Finds the proposal of type 'H' for P, phase 10, warehouse 1 on dtCons.</summary>
    Private Function TrovaProposta() As String
        Dim dtt As DataTable = Nothing
        ' The result is handed back through the ByRef table; the assert only checks that the call
        ' succeeded, and the caller judges the rows.
        Assert.True(oCld.TrattaMP5_SL5_2(DITTA, II_ORLIST, "H", "P", 10, dtCons, 1, 0, "PZ", "PZ", 0, 0, 0, 0, " ", False, False, dtt))
        Return Righe(dtt, "ol_progr")
    End Function

    <Fact>
    Public Sub AProposalIsWrittenThenGrownByTheNextRequirement()
        Ins("artico", "codditt", DITTA, "ar_codart", "P", "ar_forn", 100, "ar_gesfasi", "S", "ar_umpdapra", "S", "ar_unmis2", "CF", "ar_codtagl", 1)
        Ins("articotc", "codditt", DITTA, "art_codart", "P", "art_mo01", 5)
        Ins("artfasi", "codditt", DITTA, "af_codart", "P", "af_fase", 10, "af_rrfence", 3)
        Ins("tasks", "codditt", DITTA, "tsk_commeca", 7, "tsk_taskid", 2, "tsk_tipotask", "P")
        For Each oForn In {(100, 60), (200, 40), (300, 0)}
            Ins("anagra", "codditt", DITTA, "an_conto", oForn.Item1)
            Ins("codarfo", "codditt", DITTA, "caf_codart", "P", "caf_conto", oForn.Item1, "caf_percrip", oForn.Item2)
        Next
        ' A row of another article with progr 40: TrattaSL5A_1 must report 40, and the row written
        ' for P must get a higher progr.
        Ins("zzdispsca", "codditt", DITTA, "ttd_progr", 40, "ttd_codart", "Q")

        ' The data a proposal needs: article (with its sizes), phase, task and suppliers.
        Dim dtt As DataTable = Nothing
        Assert.True(oCld.TrattaMP5_1(DITTA, "P", dtt))
        ' The invariant culture makes the decimal art_mo01 print as 5.000000 whatever the
        ' machine's culture, so one row is shown to carry both artico and articotc columns.
        Assert.Equal("S 100 CF 5.000000", String.Join(" ", {"ar_umpdapra", "ar_forn", "ar_unmis2", "art_mo01"}.Select(Function(c) Convert.ToString(dtt.Rows(0)(c), Globalization.CultureInfo.InvariantCulture))))
        Assert.True(oCld.TrattaMP5_2(DITTA, "P", 10, dtt))
        Assert.Equal("3", Righe(dtt, "af_rrfence"))
        Assert.True(oCld.TrattaMP5_SL5_1(DITTA, 7, 2, dtt))
        Assert.Equal("P", Righe(dtt, "tsk_tipotask"))
        Assert.True(oCld.TrattaMP5_3(DITTA, "P", dtt))
        Assert.Equal("100,200", Righe(dtt, "caf_conto"))

        ' No proposal with this key yet: one is written with its size, phase, resource and supply rows.
        Assert.Equal("", TrovaProposta())
        ' With only the row of Q in zzdispsca, the progr reported here is 40.
        Assert.True(oCld.TrattaSL5A_1(DITTA, dtt))
        Assert.Equal("40", Righe(dtt, "Progr"))
        Assert.True(oCld.InsertTTOrlist(DITTA, II_ORLIST, 1, "H", 100, "P", 1, 0, 1, dtCons, dtCons, "PZ", "PZ", 0, 4, 0, " ", 0, 0, 0, 0, 0, 0, 10, 0, "N", "", "S", 1))
        Assert.True(oCld.InsertTTOrlistTC(1, DITTA, II_ORLISTTC, 1, 4))
        Assert.True(oCld.InsertTTZZAtt(DITTA, II_ZZATT, 1, 10, "P", 0, 0, 1, 2, dtCons, 0, 0, " ", 4, 0, dtCons, "", 0, "", 0, 0, ""))
        Assert.True(oCld.InsertTTZZAss(DITTA, II_ZZASS, 1, 10, 5, 0, 0, 0, 0, 0, 0, 0, 0, 0))
        Assert.True(oCld.InsertZZDispSca(DITTA, 0, "P", 1, dtCons, "H", 0, "", 0, 0, 1, 0, 0, 0, 0, "PZ", "PZ", 0, 4, " ", 0, 0, 0, "I", "", "", 0, 0, 0, _
                                         "01/03/2026", 0, 0, 0, 0, 10, "S", 1))
        Assert.True(oCld.LeggiProgrZZDispsca(DITTA, "('I','K')", 1, 1, dtt))
        Assert.Equal(1, dtt.Rows.Count)
        Dim lProgrDS As Integer = CInt(dtt.Rows(0)("ttd_progr"))
        Assert.True(lProgrDS > 40)
        ' The 55 passed here is the ol_codlavo the final check expects on the proposal.
        Assert.True(oCld.TrattaSL5B_1(DITTA, II_ORLIST, 1, 55))

        ' The next requirement finds it and adds to each row.
        Assert.Equal("1", TrovaProposta())
        ' Each of the three rows written with 4 gets 6 more, so ttorlist, ttorlisttc and zzdispsca
        ' all end at 10.
        Assert.True(oCld.AddQuantTTOrlist(DITTA, II_ORLIST, 1, 0, 6))
        Assert.True(oCld.AddQuantTTOrlistTC(1, DITTA, II_ORLISTTC, 1, 6))
        Assert.True(oCld.AddQuantZZDispSca(DITTA, lProgrDS, 0, 6))
        ' One phase row exists for proposal 1, phase 10.
        Assert.True(oCld.TrattaFase5_1(DITTA, II_ZZATT, 1, 10, dtt))
        Assert.Equal("1", Righe(dtt, "Totale"))
        Assert.True(oCld.TrattaFase5_2(DITTA, II_ZZATT, 1, 10, 6))
        ' The second overload of TrattaFase5_2 takes a quantity of 0 and an extra argument of 3.
        Assert.True(oCld.TrattaFase5_2(DITTA, II_ZZATT, 1, 10, 0, 3))

        ' ROUND and DATE make the text independent of the decimal scale and time part stored;
        ' CONCAT_WS joins the columns with spaces.
        Assert.Equal("H P 10 10 2026-03-02 55 S 1", Colonna("SELECT CONCAT_WS(' ', ol_tipork, ol_codart, ol_fase, ROUND(ol_quant), DATE(ol_datcons), ol_codlavo, ol_tctaglia, ol_tcindtagl) FROM ttorlist"))
        Assert.Equal("10 0", Colonna("SELECT CONCAT_WS(' ', ROUND(ol_quant01), ROUND(ol_quant02)) FROM ttorlisttc WHERE instid = @p0 AND ol_progr = 1", II_ORLISTTC))
        Assert.Equal("10 10 5 C H", Colonna("SELECT CONCAT_WS(' ', at_fase, ROUND(at_qtapr), ROUND(at_tempesepr), at_flevas, at_sutipork) FROM ttzzatt WHERE instid = @p0", II_ZZATT))
        Assert.Equal("10 5 100", Colonna("SELECT CONCAT_WS(' ', as_fase, as_codcent, ROUND(as_percent)) FROM ttzzass WHERE instid = @p0", II_ZZASS))
        Assert.Equal("P I 1 10 10 S 1 2026-03-01", Colonna("SELECT CONCAT_WS(' ', ttd_codart, ttd_tipo, ttd_progrol, ROUND(ttd_quant), ttd_faseterz, ttd_tctaglia, ttd_tcindtagl, DATE(ttd_datord)) FROM zzdispsca WHERE ttd_progr = @p0", lProgrDS))
    End Sub

    <Fact>
    Public Sub QuantitiesAreReplacedByTypeOfProposal()
        ' ol_olprogr 5 is the link to the original order, which only the 'Y' update replaces.
        Ins("ttorlist", "codditt", DITTA, "instid", II_ORLIST, "ol_progr", 1, "ol_quant", 4, "ol_olprogr", 5)
        ' One zzdispsca row per type, all of proposal 1 with quantity 4, so the final check shows
        ' which types each call touched.
        For Each strTipo In {"H", "J", "I", "K", "T", "A"}
            Ins("zzdispsca", "codditt", DITTA, "ttd_progrol", 1, "ttd_tipo", strTipo, "ttd_quant", 4)
        Next
        ' Phase 10 has quantity 4 and time 10; phase 20 has quantity 0 and time 3, the case where
        ' the time is not rescaled.
        Ins("ttzzatt", "codditt", DITTA, "instid", II_ZZATT, "at_progr", 1, "at_fase", 10, "at_qtapr", 4, "at_tempesepr", 10)
        Ins("ttzzatt", "codditt", DITTA, "instid", II_ZZATT, "at_progr", 1, "at_fase", 20, "at_qtapr", 0, "at_tempesepr", 3)
        Dim strOrlist As String = "SELECT CONCAT_WS(' ', ROUND(ol_quant), ol_olprogr) FROM ttorlist"

        ' 'O' and 'H' leave the link to the original order, 'Y' replaces it.
        Assert.True(oCld.UpdateQuantTTOrlist(DITTA, II_ORLIST, 1, 0, 8, 9, "O"))
        Assert.Equal("8 5", Colonna(strOrlist))
        Assert.True(oCld.UpdateQuantTTOrlist(DITTA, II_ORLIST, 1, 0, 7, 9, "H"))
        Assert.Equal("7 5", Colonna(strOrlist))
        Assert.True(oCld.UpdateQuantTTOrlist(DITTA, II_ORLIST, 1, 0, 6, 9, "Y"))
        Assert.Equal("6 9", Colonna(strOrlist))

        ' Each type touches its own supply rows.
        Assert.True(oCld.UpdateQuantZZDispSca(DITTA, 1, 0, 8, "O"))
        Assert.True(oCld.UpdateQuantZZDispSca(DITTA, 1, 0, 7, "H"))
        Assert.True(oCld.UpdateQuantZZDispSca(DITTA, 1, 0, 6, "Y"))
        ' The expected text shows 'O' updating 'H' and 'J' rows, 'H' updating 'I' and 'K', and 'Y'
        ' updating 'T'; the 'H' row keeps the 8 of the 'O' call, and 'A' keeps 4.
        Assert.Equal("H 8,J 8,I 7,K 7,T 6,A 4", Colonna("SELECT CONCAT_WS(' ', ttd_tipo, ROUND(ttd_quant)) FROM zzdispsca ORDER BY ttd_progr"))

        ' The phase time follows the new quantity, except where the old quantity was 0.
        Assert.True(oCld.UpdateTTZZAtt(DITTA, II_ZZATT, 1, 6))
        ' Phase 10: time 10 at quantity 4 becomes 10 × 6 / 4 = 15 at quantity 6; phase 20 had
        ' quantity 0 and keeps time 3.
        Assert.Equal("10 6 15,20 6 3", Colonna("SELECT CONCAT_WS(' ', at_fase, ROUND(at_qtapr), ROUND(at_tempesepr)) FROM ttzzatt ORDER BY at_fase"))
    End Sub

    <Fact>
    Public Sub AParentIsExplodedIntoItsVariants()
        ' Three variants of root P; two share first variant R, and one of those has second variant
        ' M.
        For Each oArt In {("P-R-S", "R", "S"), ("P-R-M", "R", "M"), ("P-B-S", "B", "S")}
            Ins("artico", "codditt", DITTA, "ar_codart", oArt.Item1, "ar_codroot", "P", "ar_codvar1", oArt.Item2, "ar_codvar2", oArt.Item3)
        Next
        ' Level rows for P at phase 0 (code 3) and at phase 10 (code 4).
        Ins("zzllcnew", "codditt", DITTA, "zln_codart", "P", "zln_fase", 0, "zln_llcode", 3)
        Ins("zzllcnew", "codditt", DITTA, "zln_codart", "P", "zln_fase", 10, "zln_llcode", 4)
        Dim dtt As DataTable = Nothing

        Assert.True(oCld.TrattaSL5C_1(DITTA, "P", "R", dtt))
        ' The rows are sorted before comparing, so the test does not depend on the order the query
        ' returns.
        Assert.Equal("P-R-M,P-R-S", String.Join(",", Righe(dtt, "ar_codart").Split(","c).OrderBy(Function(s) s)))
        ' The optional fifth argument narrows the result by the second variant.
        Assert.True(oCld.TrattaSL5C_1(DITTA, "P", "R", dtt, "M"))
        Assert.Equal("P-R-M", Righe(dtt, "ar_codart"))

        ' The phase narrows the levels only for phase-managed articles.
        Assert.True(oCld.TrattaSL5C_2(DITTA, "P", "S", 10, dtt))
        Assert.Equal("4", Righe(dtt, "zln_llcode"))
        ' With 'N' the phase is not applied, so both level rows of P come back.
        Assert.True(oCld.TrattaSL5C_2(DITTA, "P", "N", 10, dtt))
        Assert.Equal(2, dtt.Rows.Count)
    End Sub

    <Fact>
    Public Sub AnInternalProposalBecomesAPurchaseOne()
        ' Two availability rows of proposal 1, of types 'I' and 'K', each converted by its own
        ' call below.
        Ins("zzdispsca", "codditt", DITTA, "ttd_progr", 41, "ttd_tipo", "I", "ttd_progrol", 1)
        Ins("zzdispsca", "codditt", DITTA, "ttd_progr", 42, "ttd_tipo", "K", "ttd_progrol", 1)
        Ins("ttorlist", "codditt", DITTA, "instid", II_ORLIST, "ol_progr", 1, "ol_tipork", "H", "ol_codlavo", 55)
        Ins("zzassdisp", "codditt", DITTA, "tta_dstprogrol", 1, "tta_dstipork", "H")
        For Each nProgr In {1, 2}
            Ins("ttzzatt", "codditt", DITTA, "instid", II_ZZATT, "at_progr", nProgr, "at_fase", 10)
            Ins("ttzzass", "codditt", DITTA, "instid", II_ZZASS, "as_progr", nProgr, "as_fase", 10)
        Next

        ' Called once per availability row, with the progr of that row.
        Assert.True(oCld.TrattaSL5D_1(DITTA, 1, 41, II_ORLIST, II_ZZATT, II_ZZASS, True))
        Assert.True(oCld.TrattaSL5D_1(DITTA, 1, 42, II_ORLIST, II_ZZATT, II_ZZASS, True))

        ' 'I' becomes 'H' and 'K' becomes 'J'.
        Assert.Equal("H,J", Colonna("SELECT ttd_tipo FROM zzdispsca ORDER BY ttd_progr"))
        ' The 'H' proposal becomes 'O' and its ol_codlavo of 55 is cleared to 0.
        Assert.Equal("O 0", Colonna("SELECT CONCAT_WS(' ', ol_tipork, ol_codlavo) FROM ttorlist"))
        Assert.Equal("O", Colonna("SELECT tta_dstipork FROM zzassdisp"))
        ' The phase and resource rows of proposal 1 are removed, while those of proposal 2 remain.
        Assert.Equal("2", Colonna("SELECT at_progr FROM ttzzatt"))
        Assert.Equal("2", Colonna("SELECT as_progr FROM ttzzass"))
    End Sub

End Class
