''' <summary>Job 6: master-data reads of articles, warehouses, phases, descriptions and cycles.</summary>
Public Class MasterDataReadsTests
    Inherits DbTest

    ''' <summary>
    ''' Reference day for the date filters; the cycle rows in the tests end on it, start on it, or
    ''' lie one day either side of it.
    ''' </summary>
    Private Shared ReadOnly dtGiorno As New Date(2026, 6, 15)

    ''' <summary>
    ''' The company is a parameter so that the tests can seed a second company, D2, whose rows must
    ''' never come back; ar_codvar1 becomes "V" plus the code, for example "VA".
    ''' </summary>
    Private Sub Articolo(ByVal strDitta As String, ByVal strCodart As String, ByVal dMaxlotto As Decimal, Optional ByVal strCoddb As String = Nothing)
        Ins("artico", "codditt", strDitta, "ar_codart", strCodart, "ar_maxlotto", dMaxlotto, "ar_ultfase", 20, "ar_coddb", strCoddb, "ar_codvar1", "V" & strCodart)
    End Sub

    ''' <summary>
    ''' lCommeca is the job order: 0 marks the generic row, and any other value is a job order's own
    ''' row.
    ''' </summary>
    Private Sub Ciclo(ByVal strCoddb As String, ByVal nFase As Integer, ByVal lCommeca As Integer, Optional ByVal dtInval As Object = Nothing, Optional ByVal dtFival As Object = Nothing, Optional ByVal strDitta As String = DITTA)
        Ins("cicli", "codditt", strDitta, "dd_coddb", strCoddb, "dd_fase", nFase, "dd_commeca", lCommeca, "dd_dtinval", dtInval, "dd_dtfival", dtFival)
    End Sub

    ''' <summary>The one row of dtt whose strCampo is oValore.</summary>
    Private Shared Function Riga(ByVal dtt As DataTable, ByVal strCampo As String, ByVal oValore As Object) As DataRow
        ' Assert.Single fails unless exactly one row matches; Equals compares boxed values, so
        ' oValore must have the same .NET type as the column's values.
        Return Assert.Single(dtt.Rows.Cast(Of DataRow).Where(Function(r) r(strCampo).Equals(oValore)))
    End Function

    ''' <summary>
    ''' Always reads phase 10 of the bill at dtGiorno; the two flags turn off the date filter and
    ''' turn on the job order filter.
    ''' </summary>
    Private Function Cicli(ByVal strCoddb As String, ByVal bNoFiltroDataVal As Boolean, ByVal bUsaFiltroCommessa As Boolean, ByVal lCommeca As Integer) As DataTable
        Dim dtt As DataTable = Nothing
        Assert.True(oCld.LeggiMagcentFromCicli(DITTA, strCoddb, 10, dtt, bNoFiltroDataVal, dtGiorno, bUsaFiltroCommessa, lCommeca))
        Return dtt
    End Function

    <Fact>
    Public Sub ReadsReturnTheRowsOfTheCompany()
        Articolo(DITTA, "A", 80)
        Articolo(DITTA, "B", 90)
        Articolo("D2", "A", 70)
        Ins("artmaga", "codditt", DITTA, "am_codart", "A", "am_fase", 10, "am_codmaga", 1, "am_maxlotto", 50)
        Ins("artmaga", "codditt", DITTA, "am_codart", "B", "am_fase", 0, "am_codmaga", 2, "am_maxlotto", 60)
        Ins("artmaga", "codditt", "D2", "am_codart", "A", "am_fase", 10, "am_codmaga", 1, "am_maxlotto", 40)
        Ins("artmatc", "codditt", DITTA, "amt_codart", "A", "amt_fase", 10, "amt_codmaga", 1, "amt_mo01", 3)
        Ins("articotc", "codditt", DITTA, "art_codart", "B", "art_sm02", 4)
        Ins("tabmaga", "codditt", DITTA, "tb_codmaga", 1, "tb_magconto", 11)
        Ins("tabmaga", "codditt", DITTA, "tb_codmaga", 2, "tb_magconto", 12)
        Ins("tabmaga", "codditt", "D2", "tb_codmaga", 3)
        Ins("artfasi", "codditt", DITTA, "af_codart", "A", "af_fase", 10, "af_rrfence", 5, "af_fcorrlt", 1.5)
        Ins("artfasi", "codditt", DITTA, "af_codart", "A", "af_fase", 20, "af_rrfence", 6)
        Ins("artfasi", "codditt", DITTA, "af_codart", "B", "af_fase", 10, "af_rrfence", 7)
        Ins("artval", "codditt", DITTA, "ax_codart", "A", "ax_codvalu", 1, "ax_descr", "Vite")
        Ins("artval", "codditt", DITTA, "ax_codart", "A", "ax_codvalu", 2, "ax_descr", "Screw")
        Ins("artval", "codditt", DITTA, "ax_codart", "B", "ax_codvalu", 2, "ax_descr", "Nut")
        Ciclo("A", 10, 0, Nothing, Nothing)
        Ciclo("A", 10, 7, New Date(2020, 1, 1), New Date(2020, 12, 31))
        Ciclo("A", 20, 0)
        Ciclo("B", 10, 0)
        Ciclo("A", 10, 0, strDitta:="D2")

        Dim dtt As DataTable = Nothing
        ' Only the two artmaga rows of DITTA come back, and D2's row for article A does not; each
        ' row also carries artico's ar_ultfase.
        Assert.True(oCld.Leggi_ARTMAGA_ARTICO(DITTA, dtt))
        Assert.Equal(2, dtt.Rows.Count)
        ' The warehouse row's 50 is returned, not the article's 80.
        Assert.Equal(50D, CDec(Riga(dtt, "am_codart", "A")("am_maxlotto")))
        Assert.Equal(2, CInt(Riga(dtt, "am_codart", "B")("am_codmaga")))
        Assert.Equal(20, CInt(Riga(dtt, "am_codart", "B")("ar_ultfase")))

        ' The artmatc join keeps B even without a matching row, so B's amt_ columns come back as
        ' DBNull.
        Assert.True(oCld.Leggi_ARTMAGA_ARTICO_ARTMATC(DITTA, dtt))
        Assert.Equal(2, dtt.Rows.Count)
        Assert.Equal(3D, CDec(Riga(dtt, "am_codart", "A")("amt_mo01")))
        Assert.True(IsDBNull(Riga(dtt, "am_codart", "B")("amt_codart")))

        Assert.True(oCld.Leggi_ARTICO(DITTA, dtt))
        Assert.Equal(2, dtt.Rows.Count)
        Assert.Equal(90D, CDec(Riga(dtt, "ar_codart", "B")("ar_maxlotto")))
        Assert.Equal("VA", CStr(Riga(dtt, "ar_codart", "A")("ar_codvar1")))

        ' Same outer join in the other direction: A has no articotc row and still counts.
        Assert.True(oCld.Leggi_ARTICO_ARTICOTC(DITTA, dtt))
        Assert.Equal(2, dtt.Rows.Count)
        Assert.Equal(4D, CDec(Riga(dtt, "ar_codart", "B")("art_sm02")))
        Assert.True(IsDBNull(Riga(dtt, "ar_codart", "A")("art_codart")))

        ' Warehouse 3 belongs to D2, so only warehouses 1 and 2 come back.
        Assert.True(oCld.Leggi_TABMAGA(DITTA, dtt))
        Assert.Equal(2, dtt.Rows.Count)
        Assert.Equal(12, CInt(Riga(dtt, "tb_codmaga", 2)("tb_magconto")))

        ' Only A's phase 10 row matches; its phase 20 and B's phase 10 are left out.
        Assert.True(oCld.LeggiLeadTimeFromArtfasi(DITTA, "A", 10, dtt))
        Assert.Equal(5, CInt(Assert.Single(dtt.Rows.Cast(Of DataRow))("af_rrfence")))
        Assert.Equal(1.5D, CDec(dtt.Rows(0)("af_fcorrlt")))

        ' Language code 2 selects "Screw" rather than code 1's "Vite".
        Assert.True(oCld.LeggiDescrFromArtval(DITTA, "A", 2, dtt))
        Assert.Equal("Screw", CStr(Assert.Single(dtt.Rows.Cast(Of DataRow))("ax_descr")))

        ' A, phase 10, warehouse 1 has an artmaga row, so its 50 is the lot.
        Assert.Equal(50D, oCld.LottoMassimo(False, DITTA, "A", 10, 1))

        ' The short form keeps every row of the bill and phase, whatever its dates and job order.
        Assert.True(oCld.LeggiMagcentFromCicli(DITTA, "A", 10, dtt))
        ' Without the date arguments the row of job order 7 stays even though its dates lie far
        ' outside dtGiorno; phase 20 and D2's row do not come back.
        Assert.Equal({0, 7}, dtt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("dd_commeca"))).OrderBy(Function(n) n).ToArray())
    End Sub

    <Fact>
    Public Sub MaximumLotFallsBackToTheArticle()
        Articolo(DITTA, "A", 80)
        Ins("artmaga", "codditt", DITTA, "am_codart", "A", "am_fase", 10, "am_codmaga", 1, "am_maxlotto", 50)

        ' Warehouse 2 has no artmaga row, so the article's 80 is returned; with the first argument
        ' True, 80 comes back even though warehouse 1 has a row with 50.
        Assert.Equal(80D, oCld.LottoMassimo(False, DITTA, "A", 10, 2))
        Assert.Equal(80D, oCld.LottoMassimo(True, DITTA, "A", 10, 1))
    End Sub

    <Fact>
    Public Sub CyclesValidOnTheDate()
        ' Bounds are inclusive: rows ending or starting on the date are kept.
        Ciclo("A", 10, 1, New Date(2026, 1, 1), dtGiorno)
        ' Row 2 starts on the day and row 1 ends on it; row 3 ends the day before and row 4 starts
        ' the day after, so only 1 and 2 remain.
        Ciclo("A", 10, 2, dtGiorno, New Date(2026, 12, 31))
        Ciclo("A", 10, 3, New Date(2026, 1, 1), New Date(2026, 6, 14))
        Ciclo("A", 10, 4, New Date(2026, 6, 16), New Date(2026, 12, 31))

        Dim dtt As DataTable = Cicli("A", False, False, 0)
        Assert.Equal({1, 2}, dtt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("dd_commeca"))).OrderBy(Function(n) n).ToArray())
    End Sub

    <Fact>
    Public Sub JobOrderRowsComeFirstAndHideTheGenericPhase()
        Dim dtInizio As New Date(2026, 1, 1), dtFine As New Date(2026, 12, 31)
        ' Article A has bill A, where job order 7 has its own phase 10 until March.
        Articolo(DITTA, "A", 0, "A")
        ' The bill for article A is what lets the job order row hide the generic one.
        Ins("distbas", "codditt", DITTA, "db_coddb", "A")
        Ciclo("A", 10, 0, dtInizio, dtFine)
        Ciclo("A", 10, 7, dtInizio, New Date(2026, 3, 31))
        ' Bill B belongs to no article, so nothing hides its generic phase.
        Ciclo("B", 10, 0, dtInizio, dtFine)
        Ciclo("B", 10, 7, dtInizio, dtFine)

        Dim Commesse = Function(dtt As DataTable) dtt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("dd_commeca"))).ToArray()
        ' Job order 7 has its own phase 10, so only that row is returned and the generic row 0 is
        ' hidden.
        Assert.Equal({7}, Commesse(Cicli("A", True, True, 7)))
        ' Job order 8 has no row of its own, so the generic row is the answer, and the same holds
        ' for job order 0 just below.
        Assert.Equal({0}, Commesse(Cicli("A", True, True, 8)))
        Assert.Equal({0}, Commesse(Cicli("A", True, True, 0)))
        ' On the date the job order's row is no longer valid, so the generic one stays.
        Assert.Equal({0}, Commesse(Cicli("A", False, True, 7)))
        ' No OrderBy is applied here, so the order is checked as well: the job order's row comes
        ' before the generic one.
        Assert.Equal({7, 0}, Commesse(Cicli("B", True, True, 7)))
    End Sub

End Class
