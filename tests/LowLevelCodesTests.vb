''' <summary>Job 3: low-level codes of articles and bills.</summary>
Public Class LowLevelCodesTests
    Inherits DbTest

    ''' <summary>
    ''' Seeds an article and, when a bill code is given, a bill with the same code; both level
    ''' columns start at 77, so an assert that still reads 77 shows the calculation left that row
    ''' alone.
    ''' </summary>
    Private Sub Articolo(ByVal strCodart As String, Optional ByVal strCoddb As String = Nothing, Optional ByVal strGesfasi As String = "N", _
                         Optional ByVal strMakebuy As String = "M", Optional ByVal nUltfase As Integer = 0)
        Ins("artico", "codditt", DITTA, "ar_codart", strCodart, "ar_coddb", strCoddb, "ar_gesfasi", strGesfasi, "ar_makebuy", strMakebuy, _
            "ar_ultfase", nUltfase, "ar_gesvar", "N", "ar_livmindb", 77)
        If strCoddb IsNot Nothing Then Ins("distbas", "codditt", DITTA, "db_coddb", strCoddb, "db_fascialiv", 77)
    End Sub

    ''' <summary>
    ''' Writes one bill line in movdis; the phased test uses nFaseFiglio for the child phase the
    ''' parent takes and nFaseIniz for the parent's own phase that uses the child.
    ''' </summary>
    Private Sub Legame(ByVal strCoddb As String, ByVal strFiglio As String, Optional ByVal nFaseIniz As Integer = 0, Optional ByVal nFaseFiglio As Integer = 0)
        Ins("movdis", "codditt", DITTA, "md_coddb", strCoddb, "md_codfigli", strFiglio, "md_faseiniz", nFaseIniz, "md_fasefigli", nFaseFiglio)
    End Sub

    ''' <summary>Runs the levels as a caller does: start, one level at a time until bEsci, end, then both updates.</summary>
    Private Sub CalcolaLivelli(ByVal bModLex As Boolean)
        ' The level calls must run in this order; CalcolaLLC takes level numbers 0, 1, 2 and so
        ' on, and only it sets bEsci to end the loop.
        Dim bEsci As Boolean = False
        Assert.True(oCld.CalcolaLLCPrimoGiroInizio(DITTA))
        Dim nLLC As Integer = 0
        Do Until bEsci
            Assert.True(oCld.CalcolaLLC(DITTA, nLLC, bEsci))
            nLLC += 1
        Loop
        Assert.True(oCld.CalcolaLLCPrimoGiroFine(DITTA, bModLex))
        ' AggiornaLLC runs once with True and once with False, so both artico and distbas, which
        ' the tests read back, have been written.
        Assert.True(oCld.AggiornaLLC(DITTA, True))
        Assert.True(oCld.AggiornaLLC(DITTA, False))
    End Sub

    <Fact>
    Public Sub LevelsFollowTheDeepestUseInTheBills()
        ' Each bill has its article's code.
        Articolo("A", "A")
        Articolo("B", "B")
        Articolo("C", "C")
        Articolo("D")
        ' C is used directly by A, at depth 1, and through B, at depth 2; the deepest use wins, so
        ' C gets level 2 and not 1.
        Legame("A", "B")
        Legame("A", "C")
        Legame("B", "C")
        Legame("C", "D")

        CalcolaLivelli(False)

        For Each oAtteso In {("A", 0), ("B", 1), ("C", 2)}
            Assert.Equal(oAtteso.Item2, CInt(Valore("SELECT ar_livmindb FROM artico WHERE ar_codart = @p0", oAtteso.Item1)))
            Assert.Equal(oAtteso.Item2, CInt(Valore("SELECT db_fascialiv FROM distbas WHERE db_coddb = @p0", oAtteso.Item1)))
        Next
        ' D has no bill, so its ar_livmindb keeps the seeded 77 and does not get level 3.
        Assert.Equal(77, CInt(Valore("SELECT ar_livmindb FROM artico WHERE ar_codart = 'D'")))
    End Sub

    <Fact>
    Public Sub PhasedArticleLevelsLandOnItsPhasesAndBoughtOnesAreNotWritten()
        ' A uses P's last phase 20 and the bought B; P's phase 10 uses C. P is phased (cycle 10, 20),
        ' so phase 10 is the child of phase 20.
        Articolo("A", "A")
        ' Phased with last phase 20; the two cicli rows below give P its cycle of phases 10 and
        ' 20.
        Articolo("P", "P", strGesfasi:="S", nUltfase:=20)
        Articolo("C", "C")
        Articolo("B", strMakebuy:="B")
        For Each nFase In {10, 20}
            Ins("cicli", "codditt", DITTA, "dd_coddb", "P", "dd_fase", nFase)
            Ins("artfasi", "codditt", DITTA, "af_codart", "P", "af_fase", nFase, "af_livmindb", 77)
        Next
        ' A is on level 0, so P's phase 20 gets level 1, and phase 10, the child of phase 20, gets
        ' level 2.
        Legame("A", "P", nFaseFiglio:=20)
        Legame("A", "B")
        Legame("P", "C", nFaseIniz:=10)

        CalcolaLivelli(True)

        Assert.Equal(0, CInt(Valore("SELECT ar_livmindb FROM artico WHERE ar_codart = 'A'")))
        Assert.Equal(1, CInt(Valore("SELECT af_livmindb FROM artfasi WHERE af_codart = 'P' AND af_fase = 20")))
        Assert.Equal(2, CInt(Valore("SELECT af_livmindb FROM artfasi WHERE af_codart = 'P' AND af_fase = 10")))
        ' B is bought: zzllcnew holds 9999 for it, and artico keeps the seeded 77.
        Assert.Equal(9999, CInt(Valore("SELECT zln_llcode FROM zzllcnew WHERE zln_codart = 'B'")))
        Assert.Equal(77, CInt(Valore("SELECT ar_livmindb FROM artico WHERE ar_codart = 'B'")))
    End Sub

    <Fact>
    Public Sub LevelsTakenFromTheBillsBand()
        Articolo("A", "A")
        Articolo("P", "P", strGesfasi:="S")
        Articolo("D")
        ' Every bill gets band 3, which CreaLLCDaFasLiv8_1 takes as the level.
        Esegui("UPDATE distbas SET db_fascialiv = 3")

        Assert.True(oCld.CreaLLCDaFasLiv8_1(DITTA, False, False))

        ' Without bModLex the phased P is left to the last insert, with the articles without a bill.
        Dim dtt As DataTable = Leggi("SELECT zln_codart, zln_llcode FROM zzllcnew ORDER BY zln_codart")
        ' Each row is read as code followed by level: A's bill gives band 3, while D, which has no
        ' bill, and P, which is phased, both get 9999.
        Assert.Equal({"A3", "D9999", "P9999"}, dtt.AsEnumerable().Select(Function(r) r(0) & r(1)))
    End Sub

End Class
