''' <summary>Job 11: netting by low-level code.</summary>
Public Class NettingTests
    Inherits DbTest

    ''' <summary>
    ''' Instance ids for the work tables and for the ttstlocs article filter; II_STLOCS 1 is the
    ''' filter the netting steps read.
    ''' </summary>
    Private Const II_ZZATT As Integer = 11, II_ZZASS As Integer = 12, II_ORLIST As Integer = 13, II_ORLISTTC As Integer = 14, II_STLOCS As Integer = 1
    Private ReadOnly dtCons As New Date(2026, 3, 2)

    Private Sub Articolo(ByVal strCodart As String, Optional ByVal strCoddb As String = Nothing, Optional ByVal strGesfasi As String = "N", _
                         Optional ByVal strGescomm As String = "N")
        Ins("artico", "codditt", DITTA, "ar_codart", strCodart, "ar_coddb", strCoddb, "ar_gesfasi", strGesfasi, "ar_gescomm", strGescomm)
    End Sub

    ''' <summary>A requirement row of zzfabsec; aAltri adds column and value pairs.</summary>
    Private Sub FabSec(ByVal strCodart As String, ByVal dQuant As Decimal, ByVal ParamArray aAltri() As Object)
        ' The fixed columns come first and aAltri is appended as further name and value pairs, so
        ' its length must be even.
        Ins("zzfabsec", New Object() {"codditt", DITTA, "ttn_codart", strCodart, "ttn_quant", dQuant, "ttn_datcons", dtCons}.Concat(aAltri).ToArray())
    End Sub

    <Fact>
    Public Sub RequirementsAreNettedLevelByLevel()
        Articolo("A", "A")
        Articolo("B")
        ' A, which has a bill, is on level 0; B, which has none, is on level 1.
        Ins("zzllcnew", "codditt", DITTA, "zln_codart", "A", "zln_fase", 0, "zln_llcode", 0)
        Ins("zzllcnew", "codditt", DITTA, "zln_codart", "B", "zln_fase", 0, "zln_llcode", 1)
        ' ttstlocs instance 1 holds only A and B, so article X is outside the filter.
        Ins("ttstlocs", "codditt", DITTA, "instid", II_STLOCS, "tt_codart", "A", "tt_lotto", 0, "tt_magaz", 0)
        Ins("ttstlocs", "codditt", DITTA, "instid", II_STLOCS, "tt_codart", "B", "tt_lotto", 0, "tt_magaz", 1)
        For Each strArt In {"A", "X"}
            Ins("zzdomind", "codditt", DITTA, "tti_codart", strArt, "tti_quant", 10)
        Next
        For Each oFab In {("A", 10D), ("B", 3D), ("X", 5D)}
            Ins("zzfabpri", "codditt", DITTA, "instid", 2, "ttl_codart", oFab.Item1, "ttl_quant", oFab.Item2, "ttl_codmaga", 1, "ttl_datcons", dtCons, "ttl_unmis", "PZ")
        Next
        FabSec("OLD", 1)
        Ins("zzsuggaz", "codditt", DITTA, "tts_codart", "OLD")
        Ins("ttorlist", "codditt", DITTA, "instid", II_ORLIST, "ol_progr", 1)
        ' Only instance II_ORLIST is emptied later; the instance 99 row must survive.
        Ins("ttorlist", "codditt", DITTA, "instid", 99, "ol_progr", 1)

        ' The work tables are emptied, then what lies outside the article filter goes.
        Assert.True(oCld.CreaNetFabSecLowLevelCode8_1(DITTA, II_ZZATT, II_ZZASS, II_ORLIST, II_ORLISTTC))
        Assert.Equal(0, CInt(Valore("SELECT COUNT(*) FROM zzfabsec")))
        Assert.Equal(0, CInt(Valore("SELECT COUNT(*) FROM zzsuggaz")))
        Assert.Equal("99", Colonna("SELECT instid FROM ttorlist"))
        ' X is not in ttstlocs instance 1, so it leaves zzdomind and zzfabpri.
        Assert.True(oCld.CreaNetFabSecLowLevelCode8_2(DITTA, II_STLOCS))
        Assert.Equal("A", Colonna("SELECT tti_codart FROM zzdomind"))
        Assert.Equal("A,B", Colonna("SELECT ttl_codart FROM zzfabpri ORDER BY ttl_codart"))

        ' Primary requirements become secondary ones with their level: 'SL' with a bill, 'MP' without.
        Assert.True(oCld.CreaNetFabSecLowLevelCode8_3(DITTA))
        Assert.Equal("A SL 0 10.000000,B MP 1 3.000000", Colonna("SELECT CONCAT_WS(' ', ttn_codart, ttn_tipo, ttn_fascialiv, ttn_quant) FROM zzfabsec ORDER BY ttn_codart"))

        ' Each row is prepared: the transit warehouse replaces ttn_codmaga, the old one is kept as the parent's.
        Dim dtt As DataTable = Nothing
        Assert.True(oCld.CreaNetFabSecLowLevelCode8_4(DITTA, dtt))
        Assert.Equal(2, dtt.Rows.Count)
        For Each dr As DataRow In dtt.Rows
            ' Transit warehouse 9 is passed for each row by its ttn_progr.
            Assert.True(oCld.CreaNetFabSecLowLevelCode8_4_1(DITTA, 0, "SL", "SL", "N", "N", "PZ", 9, dtCons, CInt(dr("ttn_progr"))))
        Next
        ' Each row now reads warehouse 9, parent warehouse 1 taken from ttl_codmaga, normal
        ' warehouse 1, and ttn_rigaprogr equal to its own progressive.
        Assert.Equal("9 1 1 1,9 1 1 1", Colonna("SELECT CONCAT_WS(' ', ttn_codmaga, ttn_codmagapadr, ttn_magnorm, ttn_rigaprogr = ttn_progr) FROM zzfabsec"))

        Assert.True(oCld.CreaNetFabSecLowLevelCode8_5(DITTA, dtt))
        ' The distinct levels are returned in ascending order, so level 0 is netted before level
        ' 1.
        Assert.Equal({0, 1}, dtt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("zln_llcode"))).ToArray())

        ' Level 0: the parent, with no grouping proposal yet; its component is filed at level 1.
        Dim lMaxFab As Integer
        Assert.True(oCld.ContaZZFabSec(DITTA, 0, lMaxFab))
        Assert.Equal(1, lMaxFab)
        ' Only A is on level 0; its ar_gesfasi comes joined from artico.
        Assert.True(oCld.CreaNetFabSecLowLevelCode8_5_1(DITTA, 0, "", dtt))
        Assert.Equal(1, dtt.Rows.Count)
        Assert.Equal("A", CStr(dtt.Rows(0)("ttn_codart")))
        Assert.Equal("N", CStr(dtt.Rows(0)("ar_gesfasi")))
        ' ttorlist instance II_ORLIST was emptied, so no grouping proposal matches.
        Assert.True(oCld.CreaNetFabSecLowLevelCode8_5_1_1(DITTA, II_ORLIST, "A", 0, dtCons, 0, 9, 0, "PZ", "PZ", 0, 0, 0, " ", False, False, dtt))
        Assert.Equal(0, dtt.Rows.Count)
        ' Files B's dependent requirement of 20 with parent A on level 1, as netting A would.
        Assert.True(oCld.InsertZZFabSec(DITTA, "B", 9, dtCons, "P", dtCons, "PZ", "PZ", 0, 20, 0, " ", dtCons, 0, 9, "MP", 0, 0, 20, 0, 0, 0, 1, 0, " ", _
                                        "A", "A", " ", 0, " ", 0, 0, 0, 0, 9, 0, 0, "M", 1, "N", "N", "SL", "SL", "N", 0, 0, 0, dtCons, dtCons, 0, 0, 9, 9, 0, 0, 0, _
                                        "", 0, "", 0, "", 0))

        ' Level 1: the component's own requirement and the one its parent gave it.
        Assert.True(oCld.CreaNetFabSecLowLevelCode8_5_1(DITTA, 1, "", dtt))
        ' B's own row has itself as ttn_codpadre, and the row from A has A.
        Assert.Equal("B A 20,B B 3", String.Join(",", dtt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ttn_codart")) & " " & CStr(r("ttn_codpadre")) & " " & CInt(r("ttn_quant"))).OrderBy(Function(s) s)))
    End Sub

    <Fact>
    Public Sub GroupingProposalIsFoundByItsKey()
        For Each oOl In {(7, 0, " "), (8, 4, "S1")}
            ' Row 7 is generic, with job order 0 and a blank sub-job order; row 8 has job order 4
            ' and S1. Both share warehouse 2, transit 9 and measure 1.5.
            Ins("ttorlist", "codditt", DITTA, "instid", II_ORLIST, "ol_progr", oOl.Item1, "ol_tipork", "X", "ol_codart", "A", "ol_fase", 0, "ol_datcons", dtCons, _
                "ol_magaz", 2, "ol_magaz2", 9, "ol_commeca", oOl.Item2, "ol_unmis", "PZ", "ol_ump", "PZ", "ol_misura1", 1.5, "ol_subcommeca", oOl.Item3)
        Next
        ' Searches with warehouse 2 and transit 9, returning the progressives found joined by
        ' commas, or "" when none match.
        Dim Trova = Function(nCommeca As Integer, dMisura1 As Decimal, strSub As String, bMisure As Boolean, bSubComm As Boolean) As String
                        Dim dtt As DataTable = Nothing
                        Assert.True(oCld.CreaNetFabSecLowLevelCode8_5_1_1(DITTA, II_ORLIST, "A", 0, dtCons, 2, 9, nCommeca, "PZ", "PZ", dMisura1, 0, 0, strSub, bMisure, bSubComm, dtt))
                        Return String.Join(",", dtt.Rows.Cast(Of DataRow).Select(Function(r) r("ol_progr").ToString()))
                    End Function

        ' With both flags off, neither the measure nor the sub-job order is compared.
        Assert.Equal("7", Trova(0, 9, "S9", False, False))
        ' With measures the sub-job order is not compared.
        Assert.Equal("7", Trova(0, 1.5D, "S9", True, True))
        ' Measure 2 differs from the stored 1.5, so nothing matches.
        Assert.Equal("", Trova(0, 2, "S9", True, False))
        ' Without a job order the stored sub-job order is a blank.
        Assert.Equal("7", Trova(0, 9, "S9", False, True))
        ' Job order 4 with S1 finds row 8, while S2 below finds nothing.
        Assert.Equal("8", Trova(4, 9, "S1", False, True))
        Assert.Equal("", Trova(4, 9, "S2", False, True))
    End Sub

    <Fact>
    Public Sub RequirementsOfALevelOutsideTheFilterGo()
        ' C and D are on level 2 and E on level 3; each has a row in all four requirement tables.
        For Each oLiv In {("C", 2), ("D", 2), ("E", 3)}
            Dim strArt As String = oLiv.Item1
            Ins("zzllcnew", "codditt", DITTA, "zln_codart", strArt, "zln_fase", 0, "zln_llcode", oLiv.Item2)
            Ins("zzdomind", "codditt", DITTA, "tti_codart", strArt)
            Ins("zzfabpri", "codditt", DITTA, "ttl_codart", strArt)
            FabSec(strArt, 1)
            Ins("zzassdisp", "codditt", DITTA, "tta_codart", strArt)
        Next
        ' Only C is inside the filter.
        Ins("ttstlocs", "codditt", DITTA, "instid", II_STLOCS, "tt_codart", "C", "tt_lotto", 0, "tt_magaz", 2)

        ' D is on level 2 and outside the filter, so it goes; E is on level 3 and stays; with the
        ' last argument False, zzassdisp keeps D.
        Assert.True(oCld.EliminaFabbDaEscludere2(DITTA, 2, 0, II_STLOCS, False))
        Assert.Equal("C,E", Colonna("SELECT tti_codart FROM zzdomind ORDER BY 1"))
        Assert.Equal("C,E", Colonna("SELECT ttl_codart FROM zzfabpri ORDER BY 1"))
        Assert.Equal("C,E", Colonna("SELECT ttn_codart FROM zzfabsec ORDER BY 1"))
        Assert.Equal("C,D,E", Colonna("SELECT tta_codart FROM zzassdisp ORDER BY 1"))

        ' With the last argument True, D also leaves zzassdisp.
        Assert.True(oCld.EliminaFabbDaEscludere2(DITTA, 2, 0, II_STLOCS, True))
        Assert.Equal("C,E", Colonna("SELECT tta_codart FROM zzassdisp ORDER BY 1"))
    End Sub

    <Fact>
    Public Sub ImplicitRequirementsMergeWithExplicitOnesUnderTheNewReorderPolicy()
        ' A: a flagged implicit row passes its flag to the explicit one, which keeps ttn_progrpv.
        FabSec("A", 5, "ttn_codmaga", 1, "ttn_totgg", 1)
        FabSec("A", 4, "ttn_codmaga", 1, "ttn_numord", 10, "ttn_progrpv", 3)
        FabSec("A", 0, "ttn_codmaga", 1, "ttn_numord", 12)
        ' B: an unflagged implicit row goes where an explicit one stands for the same parent warehouse.
        FabSec("B", 6, "ttn_codmagapadr", 1)
        FabSec("B", 2, "ttn_codmagapadr", 1, "ttn_numord", 11, "ttn_progrpv", 2)
        ' C: an implicit row alone stays.
        FabSec("C", 7)
        Dim strStato As String = "SELECT CONCAT_WS(' ', ttn_codart, ROUND(ttn_quant), ttn_totgg, ttn_progrpv) FROM zzfabsec ORDER BY ttn_progr"
        Dim strPrima As String = Colonna(strStato)

        ' With the last argument False nothing changes.
        Assert.True(oCld.EliminaFabbisogniImpliciti(DITTA, 0, False))
        Assert.Equal(strPrima, Colonna(strStato))

        Assert.True(oCld.EliminaFabbisogniImpliciti(DITTA, 0, True))
        ' A's order 10 takes ttn_totgg 1 and keeps ttn_progrpv 3, and its zero-quantity order 12
        ' is gone; B's implicit 6 is gone, and its order 11 now shows ttn_progrpv 0; C is
        ' untouched.
        Assert.Equal("A 5 1 0,A 4 1 3,B 2 0 0,C 7 0 0", Colonna(strStato))
    End Sub

    <Fact>
    Public Sub JobOrderRequirementsAreCountedReturnedAndAssignmentsUndone()
        ' J and K are job-order managed (ar_gescomm "O"); N is not.
        Articolo("J", strGesfasi:="S", strGescomm:="O")
        Ins("artfasi", "codditt", DITTA, "af_codart", "J", "af_fase", 10)
        Articolo("K", strGescomm:="O")
        Articolo("N")
        FabSec("J", 5, "ttn_faseterz", 10, "ttn_commecaord", 7)
        FabSec("K", 3, "ttn_commecaord", 7)
        FabSec("K", 3)
        FabSec("N", 2, "ttn_commecaord", 7)
        Ins("zzdispsca", "codditt", DITTA, "ttd_codart", "J", "ttd_quant", 10, "ttd_quantass", 4)
        Ins("zzdispsca", "codditt", DITTA, "ttd_codart", "N", "ttd_quant", 10, "ttd_quantass", 4)

        Dim lMax As Integer
        Assert.True(oCld.CreaNetFabSecOrdImp_1(DITTA, 0, "", lMax))
        ' J and K have a job order row; K's row without a job order and N's row are not counted,
        ' so the count is 2.
        Assert.Equal(2, lMax)
        Dim dtt As DataTable = Nothing
        Assert.True(oCld.CreaNetFabSecOrdImp_2(DITTA, 0, "", dtt))
        Assert.Equal({"J", "K"}, dtt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ttn_codart"))).ToArray())
        Assert.Equal("S", CStr(dtt.Rows(0)("ar_gesfasi")))

        ' Returning J's requirement sets its quantity to 0, after which the count drops to 1.
        Assert.True(oCld.CreaNetFabSecOrdImp_2_1(DITTA, CInt(dtt.Rows(0)("ttn_progr"))))
        Assert.Equal(0D, CDec(Valore("SELECT ttn_quant FROM zzfabsec WHERE ttn_codart = 'J'")))
        Assert.True(oCld.CreaNetFabSecOrdImp_1(DITTA, 0, "", lMax))
        Assert.Equal(1, lMax)

        Assert.True(oCld.CreaNetFabSecOrdImp2_1(DITTA))
        ' J's 4 assigned pieces go back to its quantity, 10 + 4 = 14, and the assigned quantity
        ' becomes 0; N is not job-order managed and keeps 10 and 4.
        Assert.Equal("J 14 0,N 10 4", Colonna("SELECT CONCAT_WS(' ', ttd_codart, ROUND(ttd_quant), ROUND(ttd_quantass)) FROM zzdispsca ORDER BY ttd_codart"))
    End Sub

End Class
