''' <summary>Job 7: the availability table zzdispsca (stock, orders, proposals) and zzassdisp.</summary>
Public Class AvailabilityTableTests
    Inherits DbTest

    ''' <summary>
    ''' This is the run date handed to the stock passes and to CreaDispSca8_14. Stock rows show it
    ''' as 15/01 in Righe.
    ''' </summary>
    Private Const DATELAB As String = "15/01/2026"

    Public Sub New()
        ' Account 100 is the supplier that every order header, order key and proposal below points
        ' to.
        Ins("anagra", "codditt", DITTA, "an_conto", 100, "an_descr1", "Fornitore")
    End Sub

    Private Sub Articolo(ByVal strCodart As String, Optional ByVal strGesfasi As String = "N", Optional ByVal strGescomm As String = "N", _
                         Optional ByVal nCodtagl As Integer = 0, Optional ByVal nUltfase As Integer = 0, Optional ByVal strCoddb As String = Nothing, _
                         Optional ByVal strTipoopz As String = " ", Optional ByVal strPerragg As String = " ")
        ' Defaults give an article with no phases, no job orders, no size table and no bill. The
        ' periods ar_perragg and ar_tipoopz are blank unless given.
        Ins("artico", "codditt", DITTA, "ar_codart", strCodart, "ar_gesfasi", strGesfasi, "ar_gescomm", strGescomm, "ar_codtagl", nCodtagl, _
            "ar_ultfase", nUltfase, "ar_coddb", strCoddb, "ar_tipoopz", strTipoopz, "ar_perragg", strPerragg, "ar_unmis", "PZ")
    End Sub

    ''' <summary>Stock of lot/job order and phase (lotcpro), or of one size slot (lotcprotc) when nTaglia is set.</summary>
    Private Sub Lotto(ByVal strCodart As String, ByVal nFase As Integer, ByVal nCommeca As Integer, ByVal dEsist As Decimal, _
                      Optional ByVal dPrenot As Decimal = 0, Optional ByVal nTaglia As Integer = 0)
        ' Without a size slot the stock goes to lotcpro; with one it goes to the two-digit columns
        ' of lotcprotc, so slot 2 fills apt_esist02 and apt_prenot02.
        If nTaglia = 0 Then
            Ins("lotcpro", "codditt", DITTA, "lp_codart", strCodart, "lp_magaz", 1, "lp_fase", nFase, "lp_commeca", nCommeca, "lp_esist", dEsist, "lp_prenot", dPrenot)
        Else
            Ins("lotcprotc", "codditt", DITTA, "apt_codart", strCodart, "apt_magaz", 1, "apt_fase", nFase, "apt_commeca", nCommeca, _
                "apt_esist" & nTaglia.ToString("00"), dEsist, "apt_prenot" & nTaglia.ToString("00"), dPrenot)
        End If
    End Sub

    ''' <summary>An order line with its header, key and supplier; with nTaglia its quantities sit in that size slot of movordtc.</summary>
    Private Sub Riga(ByVal strTipork As String, ByVal nNumord As Integer, ByVal strCodart As String, ByVal dQuant As Decimal, _
                     Optional ByVal dQuaeva As Decimal = 0, Optional ByVal dQuapre As Decimal = 0, Optional ByVal nMagaz2 As Integer = 0, _
                     Optional ByVal nCommeca As Integer = 0, Optional ByVal strConfermato As String = "S", Optional ByVal strFlevapre As String = "N", _
                     Optional ByVal nTaglia As Integer = 0)
        ' Every line is due 10/01 except "O" lines, which are due 01/03. Both dates appear in the
        ' expected rows when no later pass moves them.
        Dim dtCons As New Date(2026, 1, 10)
        If strTipork = "O" Then dtCons = New Date(2026, 3, 1)
        Ins("testord", "codditt", DITTA, "td_tipork", strTipork, "td_anno", 2026, "td_serie", "A", "td_numord", nNumord, "td_conto", 100)
        Ins("movord", "codditt", DITTA, "mo_tipork", strTipork, "mo_anno", 2026, "mo_serie", "A", "mo_numord", nNumord, "mo_riga", 1, _
            "mo_codart", strCodart, "mo_colli", dQuant, "mo_quant", dQuant, "mo_quaeva", dQuaeva, "mo_quapre", dQuapre, "mo_magaz", 1, _
            "mo_magaz2", nMagaz2, "mo_datcons", dtCons, "mo_commeca", nCommeca, "mo_confermato", strConfermato, "mo_flevapre", strFlevapre, _
            "mo_flevas", "N", "mo_fase", 5, "mo_unmis", "PZ")
        ' ko_magaz takes the destination warehouse when nMagaz2 is set, so a transfer line is
        ' keyed to warehouse 2 rather than 1.
        Ins("keyord", "codditt", DITTA, "ko_tipork", strTipork, "ko_anno", 2026, "ko_serie", "A", "ko_numord", nNumord, "ko_riga", 1, _
            "ko_codart", strCodart, "ko_conto", 100, "ko_datcons", dtCons, "ko_magaz", If(nMagaz2 <> 0, nMagaz2, 1), "ko_ordin", 1)
        ' Sized lines repeat quantity, evaded and reserved amounts in the matching slot columns of
        ' movordtc, for example mo_quant01 for slot 1.
        If nTaglia <> 0 Then
            Dim s As String = nTaglia.ToString("00")
            Ins("movordtc", "codditt", DITTA, "mo_tipork", strTipork, "mo_anno", 2026, "mo_serie", "A", "mo_numord", nNumord, "mo_riga", 1, _
                "mo_quant" & s, dQuant, "mo_quaeva" & s, dQuaeva, "mo_quapre" & s, dQuapre)
        End If
    End Sub

    ''' <summary>A proposal of ordlist from warehouse 1 (to nMagaz2 for transfers); with nTaglia its quantity sits in that size slot.</summary>
    Private Sub Proposta(ByVal nProgr As Integer, ByVal strTipork As String, ByVal strCodart As String, ByVal dQuant As Decimal, _
                         Optional ByVal nMagaz2 As Integer = 0, Optional ByVal strStato As String = " ", Optional ByVal nTaglia As Integer = 0)
        ' Every proposal is due 20/01 and comes from warehouse 1; transfers name their destination
        ' in ol_magaz2.
        Ins("ordlist", "codditt", DITTA, "ol_progr", nProgr, "ol_tipork", strTipork, "ol_codart", strCodart, "ol_quant", dQuant, "ol_colli", dQuant, _
            "ol_magaz", 1, "ol_magaz2", nMagaz2, "ol_stato", strStato, "ol_datcons", New Date(2026, 1, 20), "ol_conto", 100, "ol_unmis", "PZ")
        If nTaglia <> 0 Then Ins("ordlisttc", "codditt", DITTA, "ol_progr", nProgr, "ol_quant" & nTaglia.ToString("00"), dQuant)
    End Sub

    Private Sub Magazzino(ByVal nCodmaga As Integer, Optional ByVal nMagass As Integer = 0, Optional ByVal strConsmrp As String = "S")
        ' tb_magass names the warehouse whose figures absorb this one. tb_consmrp "N" keeps a
        ' warehouse out of the load, as warehouse 9 shows in the first test.
        Ins("tabmaga", "codditt", DITTA, "tb_codmaga", nCodmaga, "tb_magass", nMagass, "tb_consmrp", strConsmrp)
    End Sub

    ''' <summary>Loads zzdispsca as a caller does: 8_1 empties it, 8_2..8_11 load stock, orders and proposals.</summary>
    Private Sub Carica(ByVal bTcp As Boolean, Optional ByVal nchkPrenotDisp As Integer = 0, Optional ByVal aConsidera() As Integer = Nothing, _
                       Optional ByVal aOrdini() As Integer = Nothing, Optional ByVal aProposte() As Integer = Nothing)
        ' With every flag 0, all article classes, both confirmation states of orders and
        ' proposals, and closed proposals are loaded.
        If aConsidera Is Nothing Then aConsidera = New Integer(8) {}
        If aOrdini Is Nothing Then aOrdini = {0, 0}
        If aProposte Is Nothing Then aProposte = {0, 0}
        ' CreaDispSca8_1 empties zzdispsca first, so tests that call Carica once per case start
        ' each case from an empty table.
        Assert.True(oCld.CreaDispSca8_1(DITTA))
        Assert.True(oCld.CreaDispSca8_2(DITTA, bTcp, DATELAB, nchkPrenotDisp, aConsidera))
        Assert.True(oCld.CreaDispSca8_3(DITTA, bTcp, DATELAB, nchkPrenotDisp, aConsidera))
        Assert.True(oCld.CreaDispSca8_4(DITTA, bTcp, DATELAB, nchkPrenotDisp, aConsidera))
        Assert.True(oCld.CreaDispSca8_5(DITTA, bTcp, nchkPrenotDisp, aOrdini, False, ""))
        Assert.True(oCld.CreaDispSca8_6(DITTA, bTcp, nchkPrenotDisp, aOrdini))
        Assert.True(oCld.CreaDispSca8_7(DITTA, bTcp, nchkPrenotDisp))
        Assert.True(oCld.CreaDispSca8_8(DITTA, bTcp, aOrdini))
        Assert.True(oCld.CreaDispSca8_9(DITTA, bTcp, aProposte))
        Assert.True(oCld.CreaDispSca8_10(DITTA, bTcp, aProposte))
        Assert.True(oCld.CreaDispSca8_11(DITTA, bTcp, aProposte))
    End Sub

    ''' <summary>The rows of zzdispsca with a nonzero quantity, one text each: type article warehouse date jobOrder/orderJobOrder phase quantity [size] tipork.</summary>
    Private Function Righe() As List(Of String)
        Dim aRighe As New List(Of String)
        ' Zero-quantity rows are dropped. A line such as "A P 1 15/01 0/0 f0 70  " reads type A,
        ' article P, warehouse 1, date, job order 0/0, phase 0, quantity 70, no size and a blank
        ' tipork.
        For Each r As DataRow In Leggi("SELECT * FROM zzdispsca WHERE codditt = @p0 AND ttd_quant <> 0", DITTA).Rows
            aRighe.Add(String.Format("{0} {1} {2} {3:dd/MM} {4}/{5} f{6} {7:0.##}{8} {9}", r("ttd_tipo"), r("ttd_codart"), r("ttd_codmaga"), _
                r("ttd_datcons"), r("ttd_commeca"), r("ttd_commecaord"), r("ttd_faseterz"), r("ttd_quant"), _
                If(CInt(r("ttd_tcindtagl")) = 0, "", " t" & CStr(r("ttd_tcindtagl")) & CStr(r("ttd_tctaglia"))), r("ttd_tipork")))
        Next
        ' Ordinal sorting makes the comparison independent of the order the query returns, and
        ' Ordinate sorts the expected lines the same way.
        aRighe.Sort(StringComparer.Ordinal)
        Return aRighe
    End Function

    Private Shared Function Testo(ByVal o As Object) As String
        ' Period columns can be DBNull, for example am_perragg when no artmaga row exists, and are
        ' passed on as an empty string.
        Return If(IsDBNull(o), "", CStr(o))
    End Function

    Private Shared Function Ordinate(ByVal ParamArray aRighe() As String) As List(Of String)
        Dim l As New List(Of String)(aRighe)
        l.Sort(StringComparer.Ordinal)
        Return l
    End Function

    <Fact>
    Public Sub RunLeavesOneRowPerSourceThenMovesGroupsAndAssigns()
        Articolo("P", strPerragg:="G")
        Articolo("C", strGescomm:="S", strPerragg:="M")
        Articolo("F", strGesfasi:="S", nUltfase:=20, strPerragg:="M")
        Magazzino(1)
        Magazzino(2)
        ' Warehouse 3 carries tb_magass 1, so its stock of 4 appears as a separate row booked to
        ' warehouse 1.
        Magazzino(3, nMagass:=1)
        Magazzino(9, strConsmrp:="N")
        Ins("artfasi", "codditt", DITTA, "af_codart", "F", "af_fase", 20)
        ' At warehouse 2 the period of artmaga replaces the article's 'G' (stock, not grouped).
        Ins("artmaga", "codditt", DITTA, "am_codart", "P", "am_codmaga", 2, "am_perragg", "M")
        ' Warehouse 1 has 100 in stock with 30 reserved, giving the row of 70. Warehouse 9 has no
        ' row in the result because its tb_consmrp is "N".
        For Each oStock In {(1, 100D, 30D), (3, 4D, 0D), (2, -5D, 0D), (9, 1D, 0D)}
            Ins("artpro", "codditt", DITTA, "ap_codart", "P", "ap_magaz", oStock.Item1, "ap_esist", oStock.Item2, "ap_prenot", oStock.Item3)
        Next
        Lotto("C", 0, 5, 8)
        Lotto("F", 20, 0, 6)
        Lotto("F", 10, 0, 3)
        Riga("H", 1, "P", 100, 30, 20, nCommeca:=9)
        Riga("H", 2, "P", 50, strFlevapre:="S")
        Riga("O", 3, "P", 40, 10, 5)
        Riga("$", 4, "P", 7)
        Riga("X", 5, "P", 12, 2, nMagaz2:=2)
        Proposta(1, "H", "P", 15)
        Proposta(2, "O", "P", 16)
        Proposta(3, "X", "P", 17, nMagaz2:=2)

        Carica(False)
        Assert.True(oCld.CreaDispSca8_12(DITTA))
        Assert.True(oCld.CreaDispSca8_13(DITTA, True))
        ' After this pass, order and proposal rows dated 10/01 and 20/01 show 01/02, while the "O"
        ' order of 01/03 and the stock rows keep their dates.
        Assert.True(oCld.CreaDispSca8_14(DITTA, "01/02/2026", DATELAB, False, 0, 0))
        ' The caller works out each row's grouped date from the periods; here 28/02 for 8_15, 31/03 for 8_16.
        Dim dttTmp As DataTable = Nothing
        Assert.True(oCld.CreaDispSca8_15(DITTA, dttTmp))
        ' Twelve rows are handed back for regrouping, and each is passed to CreaDispSca8_15_1 with
        ' both of its periods.
        Assert.Equal(12, dttTmp.Rows.Count)
        For Each r As DataRow In dttTmp.Rows
            Assert.True(oCld.CreaDispSca8_15_1(DITTA, Testo(r("am_perragg")), Testo(r("ar_perragg")), "28/02/2026", CInt(r("ttd_progr"))))
        Next
        Assert.True(oCld.CreaDispSca8_16(DITTA, dttTmp))
        ' A single row remains for the second pass: the lot of F at its last phase 20, which ends
        ' at 31/03. The phase 10 lot stays at 15/01.
        Assert.Equal(1, dttTmp.Rows.Count)
        Assert.Equal(20, CInt(dttTmp.Rows(0)("ttd_faseterz")))
        Assert.True(oCld.CreaDispSca8_15_1(DITTA, Testo(dttTmp.Rows(0)("am_perragg")), Testo(dttTmp.Rows(0)("ar_perragg")), "31/03/2026", CInt(dttTmp.Rows(0)("ttd_progr"))))
        Assert.True(oCld.CreaDispSca8_17(DITTA))
        Assert.True(oCld.CreaDispSca8_18(DITTA))
        Assert.True(oCld.CreaDispSca8_19(DITTA))

        ' The warehouse 2 transfer line shows 10, its 12 less 2 evaded. The $ line keeps its 7 and
        ' the "O" line shows 30, its 40 less 10 evaded.
        Assert.Equal(Ordinate("A P 1 15/01 0/0 f0 70  ", "A P 1 15/01 0/0 f0 4  ", "A P 2 28/02 0/0 f0 -5  ", "A C 1 28/02 5/0 f0 8  ", _
                              "A F 1 31/03 0/0 f20 6  ", "A F 1 15/01 0/0 f10 3  ", "C P 1 01/02 0/0 f0 50 H", "B P 1 01/03 0/0 f0 30 O", _
                              "$ P 1 01/02 0/0 f0 7 $", "D P 2 28/02 0/0 f0 10 X", "F P 1 01/02 0/0 f0 15  ", "E P 1 01/02 0/0 f0 16  ", _
                              "G P 2 28/02 0/0 f0 17  "), Righe())
        Dim aAss As New List(Of String)
        For Each r As DataRow In Leggi("SELECT * FROM zzassdisp WHERE codditt = @p0", DITTA).Rows
            ' Each text gives tta_dsgiac, tta_faimpl and tta_libera run together, so "SN0" marks a
            ' stock row and "NN0" marks an order or proposal row.
            aAss.Add(String.Format("{0} {1} {2:0.##} {3}{4}{5} {6}", r("tta_codart"), r("tta_codmaga"), r("tta_quant"), r("tta_dsgiac"), _
                                   r("tta_faimpl"), r("tta_libera"), r("tta_dstipork")))
        Next
        aAss.Sort(StringComparer.Ordinal)
        ' The negative stock of warehouse 2 turns into a requirement of 5 ("NS3", libera 3), while
        ' every positive figure is free with libera 0.
        Assert.Equal(Ordinate("P 1 70 SN0  ", "P 1 4 SN0  ", "P 2 5 NS3  ", "C 1 8 SN0  ", "F 1 6 SN0  ", "F 1 3 SN0  ", "P 1 50 NN0 H", _
                              "P 1 30 NN0 O", "P 1 7 NN0 $", "P 2 10 NN0 X", "P 1 15 NN0 H", "P 1 16 NN0 O", "P 2 17 NN0 X"), aAss)
    End Sub

    <Fact>
    Public Sub ReservationsStayInTheFiguresWhenAsked()
        Articolo("P")
        Articolo("C", strGescomm:="S")
        Ins("artpro", "codditt", DITTA, "ap_codart", "P", "ap_magaz", 1, "ap_esist", 100, "ap_prenot", 30)
        Lotto("C", 0, 5, 8, 2)
        Riga("H", 1, "P", 100, 30, 20)
        Riga("H", 2, "P", 50, strFlevapre:="S")

        ' With nchkPrenotDisp 1, reservations are not subtracted. Stock stays 100 rather than 70,
        ' the lot of C stays 8 rather than 6, and order 1 shows 100 less 30 evaded, keeping its 20
        ' reserved.
        Carica(False, nchkPrenotDisp:=1)

        Assert.Equal(Ordinate("A P 1 15/01 0/0 f0 100  ", "A C 1 15/01 5/0 f0 8  ", "C P 1 10/01 0/0 f5 70 H", "C P 1 10/01 0/0 f5 50 H"), Righe())
    End Sub

    <Fact>
    Public Sub ConsideraFlagsChooseTheArticleClasses()
        ' Per SceglieArticoli a bill marks index 0, a bill with ar_tipoopz 'O' index 8, no bill index 1; earlier phases (SceglieArticoli2) ignore ar_tipoopz.
        For Each strCod In {"MP", "CR", "PR"}
            ' MP and CR get a bill named after themselves, PR gets none, and only CR has
            ' ar_tipoopz "O".
            Dim strCoddb As String = If(strCod = "PR", Nothing, strCod)
            Dim strTipoopz As String = If(strCod = "CR", "O", " ")
            Articolo(strCod, strCoddb:=strCoddb, strTipoopz:=strTipoopz)
            Articolo(strCod & "F", "S", nUltfase:=20, strCoddb:=strCoddb, strTipoopz:=strTipoopz)
            ' Each plain article has stock of 1, and its phase variant has a lot of 1 at phase 10,
            ' below its last phase 20.
            Ins("artpro", "codditt", DITTA, "ap_codart", strCod, "ap_magaz", 1, "ap_esist", 1)
            Lotto(strCod & "F", 10, 0, 1)
        Next
        ' Flag index 0 alone yields "CRF MP MPF": CR itself is held back by its "O", but its phase
        ' variant is kept. Index 8 alone yields only CR, and index 1 alone yields the articles
        ' without a bill.
        For Each oCaso In {(1, 0, 0, "CRF MP MPF"), (0, 1, 0, "CR"), (0, 0, 1, "PR PRF"), (1, 1, 0, "CR CRF MP MPF"), _
                           (0, 1, 1, "CR PR PRF"), (1, 0, 1, "CRF MP MPF PR PRF"), (1, 1, 1, "CR CRF MP MPF PR PRF")}
            Dim aConsidera(8) As Integer
            aConsidera(0) = oCaso.Item1
            aConsidera(8) = oCaso.Item2
            aConsidera(1) = oCaso.Item3
            Carica(False, aConsidera:=aConsidera)
            Dim aArt As New List(Of String)
            For Each r As DataRow In Leggi("SELECT ttd_codart FROM zzdispsca ORDER BY ttd_codart").Rows
                aArt.Add(CStr(r(0)))
            Next
            Assert.Equal(oCaso.Item4, String.Join(" ", aArt))
        Next
    End Sub

    <Fact>
    Public Sub ConfirmationFlagsChooseOrdersAndProposals()
        ' Orders 1 confirmed, 2 not; proposals 1 confirmed (S), 2 unconfirmed (blank), 3 closed (T).
        Articolo("P")
        Dim nNum As Integer = 0
        ' For each kind, order n+1 is confirmed with 1, order n+2 is unconfirmed with 2, and
        ' proposals n+1 to n+3 are "S", blank and "T" with 1, 2 and 3. The quantity therefore
        ' tells which source a row came from.
        For Each strTipork In {"H", "O", "X"}
            Riga(strTipork, nNum + 1, "P", 1, nMagaz2:=If(strTipork = "X", 2, 0))
            Riga(strTipork, nNum + 2, "P", 2, nMagaz2:=If(strTipork = "X", 2, 0), strConfermato:="N")
            Proposta(nNum + 1, strTipork, "P", 1, 2, "S")
            Proposta(nNum + 2, strTipork, "P", 2, 2, " ")
            Proposta(nNum + 3, strTipork, "P", 3, 2, "T")
            nNum += 3
        Next
        ' C, B and D hold H, O and X orders, while F, E and G hold the proposals. Flags {1,0} keep
        ' quantity 1, {0,1} keep quantity 2, {1,1} keep both, and only {0,0} also keeps the closed
        ' proposals of 3.
        For Each oCaso In {(1, 0, "B1 C1 D1 E1 F1 G1"), (0, 1, "B2 C2 D2 E2 F2 G2"), (1, 1, "B1 B2 C1 C2 D1 D2 E1 E2 F1 F2 G1 G2"), _
                           (0, 0, "B1 B2 C1 C2 D1 D2 E1 E2 E3 F1 F2 F3 G1 G2 G3")}
            Carica(False, aOrdini:={oCaso.Item1, oCaso.Item2}, aProposte:={oCaso.Item1, oCaso.Item2})
            Dim aTipi As New List(Of String)
            For Each r As DataRow In Leggi("SELECT ttd_tipo, ttd_quant FROM zzdispsca ORDER BY ttd_tipo, ttd_quant").Rows
                aTipi.Add(CStr(r(0)) & CInt(r(1)))
            Next
            Assert.Equal(oCaso.Item3, String.Join(" ", aTipi))
        Next
    End Sub

    <Fact>
    Public Sub SizePassesLoadEachSizeSlot()
        Articolo("T", nCodtagl:=1)
        Articolo("TC", strGescomm:="S", nCodtagl:=1)
        Articolo("TF", "S", nCodtagl:=1, nUltfase:=20)
        ' Sizes 1 and 2 of table 1 are labelled "S" and "M", which Righe shows as "t1S" and "t2M".
        Ins("tabtagl", "codditt", DITTA, "tb_codtagl", 1, "tb_dest01", "S", "tb_dest02", "M")
        ' Size 1 has 5 in stock less 1 reserved, giving 4. Size 2 has 3 with nothing reserved.
        Ins("artprotc", "codditt", DITTA, "apt_codart", "T", "apt_magaz", 1, "apt_esist01", 5, "apt_prenot01", 1, "apt_esist02", 3)
        Lotto("TC", 0, 5, 2, nTaglia:=1)
        Lotto("TF", 20, 0, 6, nTaglia:=2)
        Lotto("TF", 10, 0, 1, nTaglia:=1)
        ' Each line is 6 with 1 evaded and 1 reserved. H, O and $ lines are expected at 4, and the
        ' transfer at 5 in warehouse 2.
        Riga("H", 1, "T", 6, 1, 1, nTaglia:=1)
        Riga("O", 2, "T", 6, 1, 1, nTaglia:=2)
        Riga("$", 3, "T", 6, 1, 1, nTaglia:=1)
        Riga("X", 4, "T", 6, 1, 1, nMagaz2:=2, nTaglia:=1)
        Proposta(1, "H", "T", 7, nTaglia:=1)
        Proposta(2, "O", "T", 8, nTaglia:=2)

        Carica(True)

        Assert.Equal(Ordinate("A T 1 15/01 0/0 f0 4 t1S  ", "A T 1 15/01 0/0 f0 3 t2M  ", "A TC 1 15/01 5/0 f0 2 t1S  ", _
                              "A TF 1 15/01 0/0 f20 6 t2M  ", "A TF 1 15/01 0/0 f10 1 t1S  ", "C T 1 10/01 0/0 f5 4 t1S H", _
                              "B T 1 01/03 0/0 f5 4 t2M O", "$ T 1 10/01 0/0 f5 4 t1S $", "D T 2 10/01 0/0 f5 5 t1S X", _
                              "F T 1 20/01 0/0 f0 7 t1S H", "E T 1 20/01 0/0 f0 8 t2M O"), Righe())
    End Sub

    <Fact>
    Public Sub TransferProposalsAreBookedToTheDestinationWarehouse()
        ' Issue 3, point 9: the size pass of CreaDispSca8_11 booked them to ol_magaz.
        Articolo("P")
        Articolo("T", nCodtagl:=1)
        Ins("tabtagl", "codditt", DITTA, "tb_codtagl", 1, "tb_dest01", "S")
        Proposta(1, "X", "P", 5, nMagaz2:=2)
        Proposta(2, "X", "T", 6, nMagaz2:=2, nTaglia:=1)

        Carica(True)

        ' Both the plain and the sized transfer proposal are expected as G rows at destination
        ' warehouse 2, not at ol_magaz 1.
        Assert.Equal(Ordinate("G P 2 20/01 0/0 f0 5 X", "G T 2 20/01 0/0 f0 6 t1S X"), Righe())
    End Sub

End Class
