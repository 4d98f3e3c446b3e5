''' <summary>Job 4: the article filter in ttstlocs, filled from orders, lists and articles, then extended down the bills.</summary>
Public Class ArticleFilterTests
    Inherits DbTest

    ''' <summary>
    ''' Instance id for every row these tests write and read; Filtro only sees rows with this
    ''' instid.
    ''' </summary>
    Private Const ISTANZA As Integer = 7

    ''' <summary>
    ''' Adds one article whose bill code is its own code, with ar_consmrp 'S' and ar_gesvar 'N'; the
    ''' size and season fields stay 0 or empty unless given.
    ''' </summary>
    Private Sub Articolo(ByVal strCodart As String, Optional ByVal strGesfasi As String = "N", Optional ByVal nCodtagl As Integer = 0, _
                         Optional ByVal nAnno As Integer = 0, Optional ByVal nCodstag As Integer = 0, Optional ByVal strFlmod As String = "", _
                         Optional ByVal strCodvar1 As String = "", Optional ByVal nUltfase As Integer = 0)
        Ins("artico", "codditt", DITTA, "ar_codart", strCodart, "ar_coddb", strCodart, "ar_consmrp", "S", "ar_gesfasi", strGesfasi, "ar_gesvar", "N", _
            "ar_codtagl", nCodtagl, "ar_anno", nAnno, "ar_codstag", nCodstag, "ar_flmod", strFlmod, "ar_codvar1", strCodvar1, "ar_ultfase", nUltfase)
    End Sub

    ''' <summary>
    ''' Writes an order header and its single row under the same number, year 2026 and series A; the
    ''' row's phase 3 is what the first filter check expects as A's phase.
    ''' </summary>
    Private Sub RigaOrdine(ByVal nNumord As Integer, ByVal strCodart As String, ByVal strFlevas As String)
        Ins("testord", "codditt", DITTA, "td_tipork", "R", "td_anno", 2026, "td_serie", "A", "td_numord", nNumord, "td_conto", 1)
        Ins("movord", "codditt", DITTA, "mo_tipork", "R", "mo_anno", 2026, "mo_serie", "A", "mo_numord", nNumord, "mo_riga", 1, _
            "mo_codart", strCodart, "mo_flevas", strFlevas, "mo_quant", 5, "mo_magaz2", 0, "mo_fase", 3)
    End Sub

    ''' <summary>Article, phase, low-level code and state of every row of the instance, in article order.</summary>
    Private Function Filtro() As String()
        ' Sorting by article and phase keeps the array order fixed, so each test can compare whole
        ' arrays; a row reads e.g. "A/3/9999/0".
        Return Leggi("SELECT tt_codart, tt_lotto, tt_magaz, tt_valore FROM ttstlocs WHERE codditt = @p0 AND instid = @p1 ORDER BY tt_codart, tt_lotto", DITTA, ISTANZA) _
            .Rows.Cast(Of DataRow)().Select(Function(r) String.Join("/", r.ItemArray)).ToArray()
    End Function

    <Fact>
    Public Sub FilterOfOrderedArticlesGoesDownTheBills()
        For Each strCodart In {"A", "B", "C", "D", "E"}
            Articolo(strCodart)
        Next
        ' The C to A link closes a loop A, B, C, A, so the rounds below must still end and list
        ' each article once.
        For Each oLegame In {("A", "B"), ("B", "C"), ("A", "D"), ("C", "A")}
            Ins("movdis", "codditt", DITTA, "md_coddb", oLegame.Item1, "md_codfigli", oLegame.Item2)
        Next
        Ins("anagra", "codditt", DITTA, "an_conto", 1)
        ' Only order 1, not yet marked 'S' in mo_flevas, is expected in the filter; E, ordered on
        ' a row marked 'S', is expected to be left out.
        RigaOrdine(1, "A", " ")
        RigaOrdine(2, "E", "S")
        ' Gives A the low-level code 4 at phase 0, which CreaListaArticoliAddLLC_1 is expected to
        ' carry into the filter.
        Ins("zzllcnew", "codditt", DITTA, "zln_codart", "A", "zln_fase", 0, "zln_llcode", 4)

        Assert.True(oCld.CreaListaArticoli_1(DITTA, ISTANZA, False, False, ""))
        Assert.Equal({"A/3/9999/0"}, Filtro())
        Assert.True(oCld.CreaListaArticoli_4(DITTA, ISTANZA))
        ' Starts at -1 so the check below proves the method set the count.
        Dim lTrov As Integer = -1
        Assert.True(oCld.CreaListaArticoliAddLLC_1(DITTA, ISTANZA, lTrov))
        Assert.Equal(1, lTrov)
        Assert.Equal({"A/0/4/0"}, Filtro())

        Assert.True(oCld.CalcolaLLCPrimoGiroInizio(DITTA))
        Assert.True(oCld.CreazioneFiltroArticoli0(DITTA, ISTANZA))
        Dim bEsci As Boolean = False
        Dim nGiri As Integer = 0
        Do Until bEsci
            Assert.True(oCld.CreazioneFiltroArticoli1(DITTA, ISTANZA, bEsci))
            nGiri += 1
            ' Caps the rounds at ten, so a filter that never settles fails instead of hanging.
            Assert.True(nGiri < 10, "the rounds do not end")
        Loop
        Assert.True(oCld.CreazioneFiltroArticoli2(DITTA, ISTANZA))

        ' B, C and D come in only through A's bills, with 9999; E stays out, being neither ordered
        ' nor a component.
        Assert.Equal({"A/0/4/0", "B/0/9999/0", "C/0/9999/0", "D/0/9999/0"}, Filtro())
    End Sub

    <Fact>
    Public Sub ListsAndSingleArticlesAreNotRepeated()
        For Each strCodart In {"A", "B", "C"}
            Articolo(strCodart)
        Next
        ' A is inserted twice, with 2 and then 5; the expected A/0/2/0 keeps the first row only.
        Assert.True(oCld.InsertTTStlocs(DITTA, ISTANZA, "A", 2, 0))
        Assert.True(oCld.InsertTTStlocs(DITTA, ISTANZA, "A", 5, 0))
        Dim nProgr As Integer = 0
        ' B twice in list 2 checks that duplicates are not repeated; list 9 lies outside the range
        ' 1 to 2 asked below, so C is expected to be left out.
        For Each oLista In {(1, "A"), (2, "B"), (2, "B"), (9, "C")}
            nProgr += 1
            Ins("listprod", "codditt", DITTA, "lp_progr", nProgr, "lp_codlpro", oLista.Item1, "lp_codart", oLista.Item2, "lp_fase", 0)
        Next

        Assert.True(oCld.CreaListaArticoli_2(DITTA, ISTANZA, False, 1, 2))

        Assert.Equal({"A/0/2/0", "B/0/9999/0"}, Filtro())
    End Sub

    <Fact>
    Public Sub SizeManagedArticlesAreNarrowedWhenAsked()
        ' Only T1 matches year 2026, season 2, 'M' and 'V'; T2 to T5 each differ in one of these,
        ' and U has no size code.
        Articolo("T1", nCodtagl:=1, nAnno:=2026, nCodstag:=2, strFlmod:="M", strCodvar1:="V", nUltfase:=20)
        Articolo("T2", nCodtagl:=1, nAnno:=2025, nCodstag:=2, strFlmod:="M", strCodvar1:="V")
        Articolo("T3", nCodtagl:=1, nAnno:=2026, nCodstag:=3, strFlmod:="M", strCodvar1:="V")
        Articolo("T4", nCodtagl:=1, nAnno:=2026, nCodstag:=2, strFlmod:="N", strCodvar1:="V")
        Articolo("T5", nCodtagl:=1, nAnno:=2026, nCodstag:=2, strFlmod:="M", strCodvar1:="W")
        Articolo("U", nAnno:=2026, nCodstag:=2, strFlmod:="M", strCodvar1:="V")

        Assert.True(oCld.CreaListaArticoli_3(DITTA, ISTANZA, 2026, 2, "M", "V"))
        Assert.Equal({"T1/20/9999/0"}, Filtro())

        ' Empties the whole table so the second run starts from no rows.
        Esegui("DELETE FROM ttstlocs")
        ' With no narrowing every size-managed article is expected, yet U, with size code 0, still
        ' stays out.
        Assert.True(oCld.CreaListaArticoli_3(DITTA, ISTANZA, 0, 0, "", ""))
        Assert.Equal({"T1/20/9999/0", "T2/0/9999/0", "T3/0/9999/0", "T4/0/9999/0", "T5/0/9999/0"}, Filtro())
    End Sub

End Class
