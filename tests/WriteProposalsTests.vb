''' <summary>Job 18: writing the proposals of the work tables into ordlist.</summary>
Public Class WriteProposalsTests
    Inherits DbTest

    Private Const II As Integer = 7
    Private Const IITC As Integer = 6
    Private Const IIATT As Integer = 8
    Private Const IIASS As Integer = 9
    ''' <summary>
    ''' An old date, so updating tabanaz shows up and its absence can be checked.
    ''' </summary>
    Private ReadOnly dtVecchia As New Date(2020, 1, 1)

    ''' <summary>Counter at 99; an 'H' (1) with its commitment 'Y' (2) and an 'O' (3); a size row; four kinds of phase; a resource.</summary>
    Private Sub Proposte()
        ' The counter starts at 99, so the three proposals get 100 to 102.
        Ins("numera", "codditt", DITTA, "nm_tipo", "OL", "nm_serie", " ", "nm_anno", 0, "nm_ultimo", 99)
        Ins("tabanaz", "codditt", DITTA, "tb_dtulmrp", dtVecchia, "tb_azultagg", dtVecchia)
        Ins("ttorlist", "codditt", DITTA, "instid", II, "ol_progr", 1, "ol_tipork", "H", "ol_codart", "P", "ol_quant", 4, "ol_magaz", 1, _
            "ol_codcfam", "FH", "ol_codcena", 7, "ol_conto", 501)
        ' Proposal 2 ('Y') links to the 'H' through ol_olprogr 1 and has currency and value that
        ' are not expected in ordlist.
        Ins("ttorlist", "codditt", DITTA, "instid", II, "ol_progr", 2, "ol_tipork", "Y", "ol_codart", "C", "ol_quant", 8, "ol_magaz", 1, _
            "ol_olprogr", 1, "ol_codvalu", 5, "ol_prezvalc", 3, "ol_valorev", 24)
        Ins("ttorlist", "codditt", DITTA, "instid", II, "ol_progr", 3, "ol_tipork", "O", "ol_codart", "A", "ol_quant", 2, "ol_magaz", 1)
        ' The size row of proposal 3 must reach ordlisttc as 102.
        Ins("ttorlisttc", "codditt", DITTA, "instid", IITC, "ol_progr", 3, "ol_quant01", 2)
        ' Phases: not a phase order, on a proposal, on a resource, phantom.
        For Each oAtt In {(10, 0, 0, 0), (20, 30, 2, 0), (30, 40, 0, 0), (40, 50, 0, 6)}
            Ins("ttzzatt", "codditt", DITTA, "instid", IIATT, "at_progr", 1, "at_fase", oAtt.Item1, "at_sufase", oAtt.Item2, _
                "at_suolprogr", oAtt.Item3, "at_suprogrol", oAtt.Item4, "at_qtapr", 1)
        Next
        Ins("ttzzass", "codditt", DITTA, "instid", IIASS, "as_progr", 1, "as_fase", 10, "as_codcent", 3)
    End Sub

    Private Function Righe(ByVal strSQL As String) As String
        ' Rows are separated by spaces and columns by slashes.
        Return String.Join(" ", From r In Leggi(strSQL).AsEnumerable() Select String.Join("/", r.ItemArray))
    End Function

    Private Function Scrivi(ByVal lPrimoRk As Integer, ByVal bTcp As Boolean, ByVal strStato As String) As Boolean
        ' The fixed 9 appears as ol_commen in the written rows.
        Return oCld.CreaOrdListLLC8_6(DITTA, II, 9, lPrimoRk, bTcp, IITC, IIATT, IIASS, 3, strStato)
    End Function

    <Fact>
    Public Sub ProposalsGetFinalNumbersInOrdlistAndTheirLinksFollow()
        Proposte()
        Ins("zzdispsca", "codditt", DITTA, "ttd_tipo", "I", "ttd_codart", "P", "ttd_progrol", 1)
        Ins("zzdispsca", "codditt", DITTA, "ttd_tipo", "T", "ttd_codart", "C", "ttd_progrol", 2)
        Ins("zzdispsca", "codditt", DITTA, "ttd_tipo", "A", "ttd_codart", "X", "ttd_progrol", 0)
        Ins("zzassdisp", "codditt", DITTA, "tta_dstprogrol", 3, "tta_fatprogrol", 2)

        Assert.True(oCld.CreaOrdListLLC8_4(DITTA, II, True, IIATT))
        Dim lPrimoRk As Integer = 0
        Assert.True(oCld.CreaOrdListLLC8_5(DITTA, 3, lPrimoRk))
        ' The counter at 99 gives 100 as the first number.
        Assert.Equal(100, lPrimoRk)
        Assert.True(Scrivi(lPrimoRk, True, " "))
        Assert.True(oCld.CreaOrdListLLC8_7(DITTA, lPrimoRk, True))
        ' Removes from zzdispsca the article no proposal involves (X).
        Assert.True(oCld.EliminaRecordLLC(DITTA, False, 0, 0, II, True, False, False, False, False))

        ' The 'Y' takes family, cost centre and account of its 'H', and no currency, as the 'H' has none.
        Assert.Equal("100/H/0/FH/7/501/0/0.000000/9 101/Y/100/FH/7/501/0/0.000000/9 102/O/0//0/0/0/0.000000/9",
                     Righe("SELECT ol_progr, ol_tipork, ol_olprogr, ol_codcfam, ol_codcena, ol_conto, ol_codvalu, ol_valorev, ol_commen FROM ordlist ORDER BY ol_progr"))
        ' The size row follows proposal 3 to number 102.
        Assert.Equal("102/2.000000", Righe("SELECT ol_progr, ol_quant01 FROM ordlisttc"))
        ' With carry-over True every phase takes the proposal's quantity 4 in place of 1, and
        ' at_suolprogr 2 becomes 101.
        Assert.Equal("100/10/0/0/4.000000 100/20/30/101/4.000000 100/30/40/0/4.000000 100/40/50/6/4.000000",
                     Righe("SELECT at_progr, at_fase, at_sufase, at_suolprogr, at_qtapr FROM zzattivit ORDER BY at_fase"))
        Assert.Equal("100/10/3", Righe("SELECT as_progr, as_fase, as_codcent FROM zzassris"))
        ' 99 + 3 proposals = 102.
        Assert.Equal(102, CInt(Valore("SELECT nm_ultimo FROM numera WHERE nm_tipo = 'OL'")))
        Dim rAz As DataRow = Leggi("SELECT tb_dtulmrp, tb_azultagg FROM tabanaz").Rows(0)
        ' The last-run date is set to the current time, within five minutes, and the second column
        ' gets the same value.
        Assert.True(Math.Abs((CDate(rAz(0)) - Now).TotalMinutes) < 5)
        Assert.Equal(rAz(0), rAz(1))
        ' 8_7 re-points availability and assignments; the article no proposal involves is pruned.
        Assert.Equal("I/100 T/101", Righe("SELECT ttd_tipo, ttd_progrol FROM zzdispsca ORDER BY ttd_progr"))
        ' Assignment 3 becomes 102 in tta_dsprogrol with tta_dstprogrol reset to 0, and 2 becomes
        ' 101 in tta_faprogrol.
        Assert.Equal("102/0/101/0", Righe("SELECT tta_dsprogrol, tta_dstprogrol, tta_faprogrol, tta_fatprogrol FROM zzassdisp"))
    End Sub

    <Fact>
    Public Sub PhantomPhasesKeepTheirQuantityWhenNotCarriedOver()
        Proposte()
        Assert.True(oCld.CreaOrdListLLC8_4(DITTA, II, False, IIATT))
        ' With carry-over False, all phases keep quantity 1.
        Assert.Equal(1D, CDec(Valore("SELECT MAX(at_qtapr) FROM ttzzatt")))
    End Sub

    <Fact>
    Public Sub CounterMovesPastTheCompanysLastOrderWhenOneFallsInTheRange()
        Ins("numera", "codditt", DITTA, "nm_tipo", "OL", "nm_serie", " ", "nm_anno", 0, "nm_ultimo", 99)
        ' Three numbers from 99 would be 100 to 102, and 102 is taken by this company.
        Ins("ordlist", "codditt", DITTA, "ol_progr", 102)
        Ins("ordlist", "codditt", DITTA, "ol_progr", 200)
        ' A row of company D2, which is not expected to affect the result.
        Ins("ordlist", "codditt", "D2", "ol_progr", 300)
        Dim lPrimoRk As Integer = 0
        Assert.True(oCld.CreaOrdListLLC8_5(DITTA, 5, lPrimoRk))
        ' Numbering restarts after the company's highest order, 200, giving 201.
        Assert.Equal(201, lPrimoRk)
    End Sub

    <Fact>
    Public Sub AFailingStatementLeavesNothingWritten()
        Proposte()
        ' The phantom phase, copied last of the phases, meets a phase already in zzattivit.
        Ins("zzattivit", "codditt", DITTA, "at_progr", 100, "at_fase", 40)
        Dim lPrimoRk As Integer = 0
        Assert.True(oCld.CreaOrdListLLC8_5(DITTA, 3, lPrimoRk))
        ' The duplicate phase 40 makes the write throw NTSException.
        Assert.Throws(Of NTSException)(Function() Scrivi(lPrimoRk, True, " "))

        ' Nothing is left in ordlist, ordlisttc or zzassris, so earlier statements of the same
        ' call are undone.
        Assert.Equal(0, CInt(Valore("SELECT COUNT(*) FROM ordlist")) + CInt(Valore("SELECT COUNT(*) FROM ordlisttc")) + CInt(Valore("SELECT COUNT(*) FROM zzassris")))
        Assert.Equal("100/40", Righe("SELECT at_progr, at_fase FROM zzattivit"))
        ' The 'Y' still links to 1 rather than 101, and the counter and last-run date keep their
        ' old values.
        Assert.Equal(1, CInt(Valore("SELECT ol_olprogr FROM ttorlist WHERE ol_tipork = 'Y'")))
        Assert.Equal(99, CInt(Valore("SELECT nm_ultimo FROM numera")))
        Assert.Equal(dtVecchia, CDate(Valore("SELECT tb_dtulmrp FROM tabanaz")))
    End Sub

    <Fact>
    Public Sub WithAStateAndNoSizesTabanazAndOrdlisttcStayAsTheyAre()
        Proposte()
        ' The first number is passed in directly, without CreaOrdListLLC8_5.
        Assert.True(Scrivi(100, False, "N"))
        Assert.Equal(3, CInt(Valore("SELECT COUNT(*) FROM ordlist")))
        Assert.Equal(0, CInt(Valore("SELECT COUNT(*) FROM ordlisttc")))
        Assert.Equal(dtVecchia, CDate(Valore("SELECT tb_dtulmrp FROM tabanaz")))
        ' The counter still advances to 102 although tabanaz is left alone.
        Assert.Equal(102, CInt(Valore("SELECT nm_ultimo FROM numera")))
    End Sub

    ''' <summary>
    ''' Availability rows 1..5 (ttd_riga): A in warehouse 1 and 2, B and Z involved in no proposal,
    ''' D in warehouse 1. Proposals of A and D in warehouse 1; A is critical, B and D not, Z is not in
    ''' artico; the article filter holds B. (All involved, the fourth flag, is the path of the first test.)
    ''' </summary>
    <Theory>
    <InlineData(True, 1, False, True, False, False, "3")>
    <InlineData(True, 0, False, False, False, False, "1 2 3 4 5")>
    <InlineData(False, 0, True, False, False, False, "1 5")>
    <InlineData(False, 0, False, True, False, False, "1 2 4")>
    <InlineData(False, 0, False, False, True, False, "1 2")>
    <InlineData(False, 0, False, False, False, True, "1")>
    Public Sub PruningFollowsTheFlags(ByVal bFiltro As Boolean, ByVal nSoloFilt As Integer, ByVal bMagaz As Boolean, _
                                      ByVal bCritici As Boolean, ByVal bCriticiCoinv As Boolean, ByVal bSoloMag As Boolean, ByVal strAttese As String)
        For Each oArt In {("A", "S"), ("B", "N"), ("D", "N")}
            ' ar_critico 'S' marks A only; Z has no artico row.
            Ins("artico", "codditt", DITTA, "ar_codart", oArt.Item1, "ar_critico", oArt.Item2)
        Next
        For Each oOl In {(1, "A"), (2, "D")}
            Ins("ttorlist", "codditt", DITTA, "instid", II, "ol_progr", oOl.Item1, "ol_tipork", "O", "ol_codart", oOl.Item2, "ol_magaz", 1)
        Next
        Ins("ttstlocs", "codditt", DITTA, "instid", 4, "tt_codart", "B", "tt_lotto", 0)
        ' Tuples are (ttd_riga, article, warehouse).
        For Each oDisp In {(1, "A", 1), (2, "A", 2), (3, "B", 1), (4, "Z", 1), (5, "D", 1)}
            Ins("zzdispsca", "codditt", DITTA, "ttd_riga", oDisp.Item1, "ttd_codart", oDisp.Item2, "ttd_codmaga", oDisp.Item3, "ttd_tipo", "A")
        Next

        Assert.True(oCld.EliminaRecordLLC(DITTA, bFiltro, nSoloFilt, 4, II, False, bMagaz, bCritici, bCriticiCoinv, bSoloMag))
        ' For example, with only the critical flag set, rows 1 and 2 of A and row 4 of Z (not in
        ' artico) survive, while B and D are removed.
        Assert.Equal(strAttese, Righe("SELECT ttd_riga FROM zzdispsca ORDER BY ttd_riga"))
    End Sub

End Class
