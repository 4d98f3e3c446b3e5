''' <summary>Job 9: implicit demand from reorder policies (CreaDomind8_15, CreaDomind8_16, CalcolaLotto).</summary>
Public Class ImplicitDemandTests
    Inherits DbTest

    Private Const DATELAB As String = "15/12/2026"

    Private Sub Magazzino(ByVal nMagaz As Integer, ByVal strAppscmin As String, Optional ByVal strDitta As String = DITTA)
        Ins("tabmaga", "codditt", strDitta, "tb_codmaga", nMagaz, "tb_appscmin", strAppscmin)
    End Sub

    Private Sub Articolo(ByVal strCodart As String, ByVal strPolicy As String, ByVal dScomin As Decimal, ByVal dScomax As Decimal, ByVal dMinord As Decimal, _
                         Optional ByVal strGescomm As String = "N", Optional ByVal nCodtagl As Integer = 0, Optional ByVal nUltfase As Integer = 0)
        Ins("artico", "codditt", DITTA, "ar_codart", strCodart, "ar_polriord", strPolicy, "ar_scomin", dScomin, "ar_scomax", dScomax, _
            "ar_minord", dMinord, "ar_gescomm", strGescomm, "ar_codtagl", nCodtagl, "ar_gesfasi", If(nUltfase > 0, "S", "N"), _
            "ar_ultfase", nUltfase, "ar_consmrp", "S", "ar_tipoopz", " ", "ar_unmis", "PZ")
    End Sub

    ''' <summary>A sized article (size table 1, whose only size is index 1) with its minimum, maximum and minimum order for that size.</summary>
    Private Sub ArticoloTaglia(ByVal strCodart As String, ByVal dScomin As Decimal, ByVal dScomax As Decimal, Optional ByVal strGescomm As String = "N", Optional ByVal nUltfase As Integer = 0)
        Articolo(strCodart, "N", 0, 0, 0, strGescomm, 1, nUltfase)
        Ins("articotc", "codditt", DITTA, "art_codart", strCodart, "art_sm01", dScomin, "art_sx01", dScomax)
        If Leggi("SELECT 1 FROM tabtagl WHERE tb_codtagl = 1").Rows.Count = 0 Then Ins("tabtagl", "codditt", DITTA, "tb_codtagl", 1, "tb_dest01", "XL")
    End Sub

    Private Sub Giacenza(ByVal strCodart As String, ByVal dEsist As Decimal, Optional ByVal dOrdin As Decimal = 0)
        Ins("artpro", "codditt", DITTA, "ap_codart", strCodart, "ap_magaz", 1, "ap_esist", dEsist, "ap_ordin", dOrdin)
    End Sub

    Private Sub GiacenzaCommessa(ByVal strCodart As String, ByVal lCommeca As Integer, ByVal dEsist As Decimal, Optional ByVal dOrdin As Decimal = 0)
        Ins("lotcpro", "codditt", DITTA, "lp_codart", strCodart, "lp_magaz", 1, "lp_commeca", lCommeca, "lp_esist", dEsist, "lp_ordin", dOrdin)
    End Sub

    ''' <summary>CreaDomind8_15 with the policy read from the article, stock without reservations, all warehouses.</summary>
    Private Function Domanda15(ByVal bTcp As Boolean, ByVal bNuovaGestROP As Boolean, ByVal lCommessaPredef As Integer, ByRef strErr As String) As Integer
        Dim lRow As Integer = 0
        Assert.True(oCld.CreaDomind8_15(DITTA, bTcp, False, True, {False, False}, "", 1, DATELAB, bNuovaGestROP, lCommessaPredef, lRow, strErr))
        Return lRow
    End Function

    Private Function Domanda16(ByVal bTcp As Boolean, ByVal lCommessaPredef As Integer, ByRef strErr As String) As Integer
        Dim lRow As Integer = 0
        Assert.True(oCld.CreaDomind8_16(DITTA, bTcp, False, True, {False, False}, "", 1, DATELAB, False, lCommessaPredef, lRow, strErr))
        Return lRow
    End Function

    ''' <summary>The zzdomind rows as "article warehouse joborder phase sizeindex quantity lot" (a row whose colli differ from its quantity is left out).</summary>
    Private Function Righe() As String()
        Return Leggi("SELECT tti_codart, tti_codmaga, tti_commeca, tti_faseterz, tti_tcindtagl, tti_quant, tti_lotto FROM zzdomind " & _
                     "WHERE codditt = @p0 AND tti_colli = tti_quant ORDER BY tti_codart, tti_codmaga, tti_commeca, tti_faseterz, tti_tcindtagl", DITTA) _
            .AsEnumerable().Select(Function(r) String.Join(" ", r(0), r(1), r(2), r(3), r(4), CInt(r(5)), r(6))).ToArray()
    End Function

    <Fact>
    Public Sub ShortfallAndReorderRowsFollowThePolicy()
        Magazzino(1, "S")
        Articolo("F", "F", 0, 0, 0)             ' plain demand: only the shortfall
        Giacenza("F", -4)
        Articolo("M", "M", 50, 0, 10)           ' 50 - 12 = 38, in lots of 10
        Giacenza("M", 12)
        Articolo("N", "N", 20, 100, 0)          ' up to the maximum
        Giacenza("N", 12)
        Articolo("K", "M", 50, 0, 10)           ' already at the minimum
        Giacenza("K", 60)
        Dim strErr As String = ""

        Assert.Equal(3, Domanda15(False, False, 0, strErr))

        Assert.Equal({"F 1 0 0 0 4 0", "M 1 0 0 0 40 1", "N 1 0 0 0 88 1"}, Righe())
        Assert.Equal("", strErr)
    End Sub

    <Fact>
    Public Sub DefaultJobOrderReordersUpToTheMaximumOtherJobOrdersOnlyTheirShortfall()
        ' Maximum 50, minimum 10; the default job order 1 holds 2: it orders 48, whatever the others hold.
        Magazzino(1, "S")
        Articolo("C1", "N", 10, 50, 0, "S")
        Giacenza("C1", 95)
        GiacenzaCommessa("C1", 1, 2)
        GiacenzaCommessa("C1", 7, 98)
        GiacenzaCommessa("C1", 8, -5)
        ' No stock row of the default job order: it counts as holding 0.
        Articolo("C2", "N", 10, 50, 0, "S")
        Giacenza("C2", 98)
        GiacenzaCommessa("C2", 7, 98)
        ' The same for a size.
        ArticoloTaglia("C3", 10, 50, "S")
        Ins("artprotc", "codditt", DITTA, "apt_codart", "C3", "apt_magaz", 1, "apt_esist01", 100)
        Ins("lotcprotc", "codditt", DITTA, "apt_codart", "C3", "apt_magaz", 1, "apt_commeca", 1, "apt_esist01", 2)
        Ins("lotcprotc", "codditt", DITTA, "apt_codart", "C3", "apt_magaz", 1, "apt_commeca", 7, "apt_esist01", 98)
        Dim strErr As String = ""

        Assert.Equal(4, Domanda15(True, False, 1, strErr))

        Assert.Equal({"C1 1 1 0 0 48 1", "C1 1 8 0 0 5 0", "C2 1 1 0 0 50 1", "C3 1 1 0 1 48 1"}, Righe())
    End Sub

    <Fact>
    Public Sub QuantitiesOnOrderCountAsAvailableUnderTheNewReorderHandling()
        Magazzino(1, "S")
        Articolo("R1", "M", 15, 0, 4)           ' 5 + 20 on order reach the minimum: a zero row
        Giacenza("R1", 5, 20)
        Articolo("R2", "M", 15, 0, 4)           ' 5 + 5 on order: 15 - 10 = 5, in lots of 4
        Giacenza("R2", 5, 5)
        Articolo("R3", "N", 10, 50, 0, "S")     ' default job order: 2 + 5 on order, up to 50
        Giacenza("R3", 2, 5)
        GiacenzaCommessa("R3", 1, 2, 5)
        Dim strErr As String = ""

        Assert.Equal(3, Domanda15(False, True, 1, strErr))

        Assert.Equal({"R1 1 0 0 0 0 1", "R2 1 0 0 0 8 1", "R3 1 1 0 0 43 1"}, Righe())
    End Sub

    <Fact>
    Public Sub PolicyMistakesSkipTheArticleWithAMessage()
        ' Stock in warehouse 1 goes through CreaDomind8_15, warehouse 2 (no stock) through CreaDomind8_16.
        Magazzino(1, "S")
        Magazzino(2, "S")
        Articolo("M0", "M", 10, 0, 0)           ' no minimum order
        Articolo("N0", "N", 10, 0, 0)           ' no maximum
        Articolo("N1", "N", 10, 10, 0)          ' maximum not above the minimum
        For Each strCodart In {"M0", "N0", "N1"}
            Giacenza(strCodart, 0)
        Next
        Dim strErr As String = ""

        Assert.Equal(0, Domanda15(False, False, 0, strErr))
        Assert.Equal(0, Domanda16(False, 0, strErr))

        Assert.Equal(0, CInt(Valore("SELECT COUNT(*) FROM zzdomind")))
        Dim aRighe() As String = strErr.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(6, aRighe.Length)
        For Each oAtteso In {("M0", "quantità minima ordinabile"), ("N0", "quantità di scorta massima"), ("N1", "supera la scorta massima")}
            For Each strDove In {"', fase 0, magazzino 1: ", "', magazzino 2: "}
                Assert.Contains(aRighe, Function(s) s.Contains("articolo '" & oAtteso.Item1 & strDove) AndAlso s.Contains(oAtteso.Item2) AndAlso s.EndsWith("Articolo scartato."))
            Next
        Next
    End Sub

    <Fact>
    Public Sub WarehousesWithoutStockGetTheMinimumInLotsOrTheMaximum()
        Magazzino(1, "S")
        Magazzino(2, "N")                       ' minimum stock not applied: skipped
        Articolo("M", "M", 25, 0, 10)
        Articolo("N", "N", 20, 100, 0, "S")     ' on the default job order
        Articolo("P", "N", 1, 9, 0, nUltfase:=20)
        Ins("artfasi", "codditt", DITTA, "af_codart", "P", "af_fase", 10)
        Ins("artfasi", "codditt", DITTA, "af_codart", "P", "af_fase", 20)
        Articolo("S", "N", 20, 100, 0)          ' has stock here: left to CreaDomind8_15
        Giacenza("S", 0)
        Dim strErr As String = ""

        Assert.Equal(3, Domanda16(False, 5, strErr))

        Assert.Equal({"M 1 0 0 0 30 1", "N 1 5 0 0 100 1", "P 1 0 20 0 9 1"}, Righe())
        Assert.Equal("", strErr)
    End Sub

    <Fact>
    Public Sub SizedArticlesGetOneRowPerWarehouse()
        ' Other warehouses, of this company and of another, must not multiply the rows.
        Magazzino(1, "S")
        Magazzino(2, "N")
        Magazzino(1, "S", "D2")
        ArticoloTaglia("T", 10, 40)
        ArticoloTaglia("TP", 10, 40, nUltfase:=10)
        Ins("artfasi", "codditt", DITTA, "af_codart", "TP", "af_fase", 10)
        Dim strErr As String = ""

        Assert.Equal(2, Domanda16(True, 0, strErr))

        Assert.Equal({"T 1 0 0 1 40 1", "TP 1 0 10 1 40 1"}, Righe())
        Assert.Equal("XL", CStr(Valore("SELECT MIN(tti_tctaglia) FROM zzdomind")))
    End Sub

    <Fact>
    Public Sub CalcolaLottoRoundsUpToWholeLotsAndSubLots()
        For Each oCaso In {(5D, 10D, 0D, 10D), (38D, 10D, 0D, 40D), (40D, 10D, 0D, 40D), (25D, 10D, 3D, 26D), (21D, 10D, 3D, 23D), (5D, 0D, 0D, 0D)}
            Assert.Equal(oCaso.Item4, oCld.CalcolaLotto(oCaso.Item1, oCaso.Item2, oCaso.Item3))
        Next
    End Sub

End Class
