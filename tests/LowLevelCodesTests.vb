''' <summary>Job 3: low-level codes of articles and bills.</summary>
Public Class LowLevelCodesTests
    Inherits DbTest

    Private Sub Articolo(ByVal strCodart As String, Optional ByVal strCoddb As String = Nothing, Optional ByVal strGesfasi As String = "N", _
                         Optional ByVal strMakebuy As String = "M", Optional ByVal nUltfase As Integer = 0)
        Ins("artico", "codditt", DITTA, "ar_codart", strCodart, "ar_coddb", strCoddb, "ar_gesfasi", strGesfasi, "ar_makebuy", strMakebuy, _
            "ar_ultfase", nUltfase, "ar_gesvar", "N", "ar_livmindb", 77)
        If strCoddb IsNot Nothing Then Ins("distbas", "codditt", DITTA, "db_coddb", strCoddb, "db_fascialiv", 77)
    End Sub

    Private Sub Legame(ByVal strCoddb As String, ByVal strFiglio As String, Optional ByVal nFaseIniz As Integer = 0, Optional ByVal nFaseFiglio As Integer = 0)
        Ins("movdis", "codditt", DITTA, "md_coddb", strCoddb, "md_codfigli", strFiglio, "md_faseiniz", nFaseIniz, "md_fasefigli", nFaseFiglio)
    End Sub

    ''' <summary>Runs the levels as a caller does: start, one level at a time until bEsci, end, then both updates.</summary>
    Private Sub CalcolaLivelli(ByVal bModLex As Boolean)
        Dim bEsci As Boolean = False
        Assert.True(oCld.CalcolaLLCPrimoGiroInizio(DITTA))
        Dim nLLC As Integer = 0
        Do Until bEsci
            Assert.True(oCld.CalcolaLLC(DITTA, nLLC, bEsci))
            nLLC += 1
        Loop
        Assert.True(oCld.CalcolaLLCPrimoGiroFine(DITTA, bModLex))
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
        Legame("A", "B")
        Legame("A", "C")
        Legame("B", "C")
        Legame("C", "D")

        CalcolaLivelli(False)

        For Each oAtteso In {("A", 0), ("B", 1), ("C", 2)}
            Assert.Equal(oAtteso.Item2, CInt(Valore("SELECT ar_livmindb FROM artico WHERE ar_codart = @p0", oAtteso.Item1)))
            Assert.Equal(oAtteso.Item2, CInt(Valore("SELECT db_fascialiv FROM distbas WHERE db_coddb = @p0", oAtteso.Item1)))
        Next
        Assert.Equal(77, CInt(Valore("SELECT ar_livmindb FROM artico WHERE ar_codart = 'D'")))
    End Sub

End Class
