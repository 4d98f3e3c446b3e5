''' <summary>Job 15: reorder policy, minimum order and stock levels on the zzdispsca rows.</summary>
Public Class ReorderPolicyTests
    Inherits DbTest

    ''' <summary>Article A (artico 'F' 10/50/5, artmaga at warehouse 2 'M' 20/60/8), phase article FA (artico 'F' 1/9/1, artmaga at its last
    ''' phase 20 'N' 2/8/2), sized article T (articotc slot 1: 3/9/2), and one zzdispsca row each for A at 1 and 2, FA at phases 20 and 10, T size 1.</summary>
    Private Sub Prepara()
        Ins("artico", "codditt", DITTA, "ar_codart", "A", "ar_polriord", "F", "ar_scomin", 10, "ar_scomax", 50, "ar_minord", 5)
        Ins("artico", "codditt", DITTA, "ar_codart", "FA", "ar_gesfasi", "S", "ar_ultfase", 20, "ar_polriord", "F", "ar_scomin", 1, "ar_scomax", 9, "ar_minord", 1)
        ' T's artico values of 7/7/7 never appear in the results; the articotc slot 1 values 3/9/2
        ' do.
        Ins("artico", "codditt", DITTA, "ar_codart", "T", "ar_codtagl", 1, "ar_polriord", "F", "ar_scomin", 7, "ar_scomax", 7, "ar_minord", 7)
        Ins("articotc", "codditt", DITTA, "art_codart", "T", "art_sm01", 3, "art_sx01", 9, "art_mo01", 2)
        Ins("artmaga", "codditt", DITTA, "am_codart", "A", "am_fase", 0, "am_codmaga", 2, "am_polriord", "M", "am_scomin", 20, "am_scomax", 60, "am_minord", 8)
        ' FA's artmaga row is at phase 20 only, so its phase 10 row falls back to artico.
        Ins("artmaga", "codditt", DITTA, "am_codart", "FA", "am_fase", 20, "am_codmaga", 1, "am_polriord", "N", "am_scomin", 2, "am_scomax", 8, "am_minord", 2)
        For Each nMagaz In {1, 2}
            ' Both warehouses have all three flags set to 'S'.
            Ins("tabmaga", "codditt", DITTA, "tb_codmaga", nMagaz, "tb_appscmin", "S", "tb_applotti", "S", "tb_consmrp", "S")
        Next
        ' Tuples are (article, warehouse, phase, size index); each row starts without a policy.
        For Each oRiga In {("A", 1, 0, 0), ("A", 2, 0, 0), ("FA", 1, 20, 0), ("FA", 1, 10, 0), ("T", 1, 0, 1)}
            Ins("zzdispsca", "codditt", DITTA, "ttd_tipo", "A", "ttd_codart", oRiga.Item1, "ttd_codmaga", oRiga.Item2, "ttd_faseterz", oRiga.Item3, _
                "ttd_tcindtagl", oRiga.Item4, "ttd_quant", 1)
        Next
    End Sub

    ''' <summary>One text per row: article warehouse phase policy minimum/maximum/minimum order.</summary>
    Private Function Politiche() As String
        ' The {4:0} formats round the stored decimals to whole numbers.
        Return String.Join(", ", From r As DataRow In Leggi("SELECT * FROM zzdispsca ORDER BY ttd_codart, ttd_codmaga, ttd_faseterz").Rows _
                                 Select String.Format("{0} {1} {2} {3} {4:0}/{5:0}/{6:0}", r("ttd_codart"), r("ttd_codmaga"), r("ttd_faseterz"), _
                                                      r("ttd_polriord"), r("ttd_scomin"), r("ttd_scomax"), r("ttd_minord")))
    End Function

    <Fact>
    Public Sub PolicyComesFromArtmagaWhereItHasTheWarehouseAndPhase()
        Prepara()

        Assert.True(oCld.AddPolRiordDispsca(DITTA, False, True))

        ' A at 1 and FA at phase 10 have no artmaga row and take artico; A at 2 and FA at 20 take
        ' artmaga; T takes its articotc slot.
        Assert.Equal("A 1 0 F 10/50/5, A 2 0 M 20/60/8, FA 1 10 F 1/9/1, FA 1 20 N 2/8/2, T 1 0 F 3/9/2", Politiche())
    End Sub

    <Fact>
    Public Sub PolicyComesFromArticoWhenArtmagaIsExcluded()
        Prepara()

        Assert.True(oCld.AddPolRiordDispsca(DITTA, True, True))

        ' With the first flag True every row takes artico, but T still takes articotc slot 1.
        Assert.Equal("A 1 0 F 10/50/5, A 2 0 F 10/50/5, FA 1 10 F 1/9/1, FA 1 20 F 1/9/1, T 1 0 F 3/9/2", Politiche())
    End Sub

    <Fact>
    Public Sub SizedValuesComeFromTheArtmatcRowOfTheWarehouse()
        Ins("artico", "codditt", DITTA, "ar_codart", "T", "ar_codtagl", 1)
        ' Tuples are (warehouse, minimum, maximum, minimum order) for the artmatc slot 1 of each
        ' warehouse.
        For Each oMaga In {(11, 6, 18, 3), (12, 11, 44, 7)}
            Ins("tabmaga", "codditt", DITTA, "tb_codmaga", oMaga.Item1, "tb_appscmin", "S")
            Ins("artmaga", "codditt", DITTA, "am_codart", "T", "am_codmaga", oMaga.Item1, "am_polriord", "M")
            Ins("artmatc", "codditt", DITTA, "amt_codart", "T", "amt_codmaga", oMaga.Item1, "amt_sm01", oMaga.Item2, "amt_sx01", oMaga.Item3, "amt_mo01", oMaga.Item4)
            Ins("zzdispsca", "codditt", DITTA, "ttd_tipo", "A", "ttd_codart", "T", "ttd_codmaga", oMaga.Item1, "ttd_tcindtagl", 1, "ttd_quant", 1)
        Next

        Assert.True(oCld.AddPolRiordDispsca(DITTA, False, True))

        ' The policy 'M' comes from artmaga and the numbers from that warehouse's artmatc row.
        Assert.Equal("T 11 0 M 6/18/3, T 12 0 M 11/44/7", Politiche())
    End Sub

End Class
