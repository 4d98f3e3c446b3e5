''' <summary>Job 17: finishing and merging the planned orders of the work tables.</summary>
Public Class MergePlannedOrdersTests
    Inherits DbTest

    ''' <summary>
    ''' Instance ids that keep this test's rows apart in ttorlist, ttzzatt and ttzzass; the
    ''' production merge gets IIATT and IIASS so it can clean the matching rows.
    ''' </summary>
    Private Const II As Integer = 7
    Private Const IIATT As Integer = 8
    Private Const IIASS As Integer = 9
    Private ReadOnly dtCons As New Date(2027, 3, 10)

    ''' <summary>
    ''' Every proposal shares delivery, warehouses, units and supplier, so rows of the same article
    ''' and type fall under one merge key; ol_colli is set equal to the quantity.
    ''' </summary>
    Private Sub Proposta(ByVal nProgr As Integer, ByVal strTipork As String, ByVal strCodart As String, ByVal dQuant As Decimal, _
                         Optional ByVal nOlprogr As Integer = 0)
        Ins("ttorlist", "codditt", DITTA, "instid", II, "ol_progr", nProgr, "ol_tipork", strTipork, "ol_codart", strCodart, _
            "ol_quant", dQuant, "ol_colli", dQuant, "ol_offreq", "S", "ol_datcons", dtCons, "ol_magaz", 1, "ol_magimp", 2, _
            "ol_unmis", "PZ", "ol_ump", "PZ", "ol_conto", 501, "ol_olprogr", nOlprogr)
    End Sub

    ''' <summary>
    ''' Renders each row as progressive, type, quantity, then "&gt;" and ol_olprogr; for example
    ''' "1O15&gt;0" is row 1, type O, 15 pieces, with no parent row.
    ''' </summary>
    Private Function Righe() As String
        Return String.Join(" ", From r In Leggi("SELECT ol_progr, ol_tipork, ol_quant, ol_olprogr FROM ttorlist WHERE instid = @p0 ORDER BY ol_progr", II).AsEnumerable() _
                                Select $"{r(0)}{r(1)}{CDec(r(2)):0}>{r(3)}")
    End Function

    <Fact>
    Public Sub PurchaseProposalsAreFinishedAndTheSameKeyMerged()
        Ins("artico", "codditt", DITTA, "ar_codart", "A", "ar_descr", "Bolt", "ar_codiva", 22, "ar_famprod", "FM")
        Ins("anagra", "codditt", DITTA, "an_conto", 501, "an_valuta", 3, "an_listino", 4)
        Proposta(1, "O", "A", 10)
        Proposta(2, "O", "A", 5)
        Proposta(3, "O", "Z", 7)
        ' Both these links and the zzassdisp one point at row 2, which the merge removes, so they
        ' must move to row 1.
        Ins("zzdispsca", "codditt", DITTA, "ttd_tipo", "H", "ttd_progrol", 2)
        Ins("zzdispsca", "codditt", DITTA, "ttd_tipo", "H", "ttd_progrol", 1)
        Ins("zzassdisp", "codditt", DITTA, "tta_dstipork", "O", "tta_dstprogrol", 2)

        ' Finishing: each row read with its article and supplier gets its price and the rest.
        Dim dtt As DataTable = Nothing
        ' Article Z has no artico row, yet its proposal still comes back, with DBNull article
        ' columns; supplier 501 supplies currency 3.
        Assert.True(oCld.CreaOrdListLLC8_1(DITTA, II, dtt))
        Assert.Equal({1, 2, 3}, From r In dtt.AsEnumerable() Select CInt(r!ol_progr))
        Assert.Equal(3, CInt(dtt.Rows(0)!an_valuta))
        Assert.True(IsDBNull(dtt.Rows(2)!ar_codart))
        For Each r As DataRow In dtt.Rows
            ' The value is passed as price times quantity, so row 1 with 10 pieces gets 2.5 × 10 =
            ' 25; the 10 percent discount is stored but is not taken off that value.
            Assert.True(oCld.CreaOrdListLLC8_1_1(DITTA, II, r!ol_progr, r!an_conto, NTSCStr(r!ar_descr), 2.5D, 10, 0, 0, NTSCInt(r!ar_codiva), 0, "", 0, 3D, _
                NTSCStr(r!ar_famprod), 2.5D * r!ol_quant, 0, "", NTSCInt(r!an_valuta), "N", 0, 0, 0, 0, 0, New Date(2027, 3, 1), 0, "PZ", "PZ", r!ol_colli, 1, "N"))
        Next
        Dim r1 As DataRow = Leggi("SELECT * FROM ttorlist WHERE ol_progr = 1").Rows(0)
        Assert.Equal("Bolt FM N S N", $"{r1!ol_descr} {r1!ol_codcfam} {r1!ol_stato} {r1!ol_stasino} {r1!ol_ricimp}")
        Assert.Equal({2.5D, 10D, 25D}, {CDec(r1!ol_prezzo), CDec(r1!ol_scont1), CDec(r1!ol_valore)})
        Assert.Equal({22, 3, 501}, {CInt(r1!ol_codiva), CInt(r1!ol_codvalu), CInt(r1!ol_conto)})
        Assert.Equal(New Date(2027, 3, 1), CDate(r1!ol_datord))

        ' Merging: the lowest row of each group takes the sum, the others go and their links follow.
        Dim lDel As Integer = 0
        ' Only A's two rows come back as a group; Z's single row does not appear.
        Assert.True(oCld.CreaOrdListLLC8_2(DITTA, II, False, False, dtt))
        Assert.Equal(1, dtt.Rows.Count)
        For Each g As DataRow In dtt.Rows
            Dim dttRighe As DataTable = Nothing
            Assert.True(oCld.CreaOrdListLLC8_2_1(DITTA, II, False, False, g!ol_codart, g!ol_fase, g!ol_datcons, g!ol_magaz, g!ol_commeca, _
                g!ol_unmis, g!ol_ump, g!ol_pmtaskid, 0, 0, 0, "", dttRighe))
            ' The first returned row, progressive 1, survives and takes the group totals, here 10
            ' + 5 = 15.
            Dim lPrimo As Integer = dttRighe.Rows(0)!ol_progr
            Assert.True(oCld.UpdateQuantTTOrlist(DITTA, II, lPrimo, g!Colli, g!Quant, 0, "O"))
            For Each r As DataRow In dttRighe.Rows.Cast(Of DataRow).Skip(1)
                ' Each later row of the group is deleted and counted in lDel, and the rows that
                ' pointed to it are repointed to lPrimo.
                Assert.True(oCld.CreaOrdListLLC8_2_1_1(DITTA, II, r!ol_progr, True, lPrimo, lDel))
            Next
        Next

        ' Row 2 is gone, row 1 holds 15, and Z's row 3 is untouched.
        Assert.Equal("1O15>0 3O7>0", Righe())
        Assert.Equal(1, lDel)
        Assert.Equal(1, CInt(Valore("SELECT ttd_progrol FROM zzdispsca")))
        Assert.Equal(1, CInt(Valore("SELECT tta_dstprogrol FROM zzassdisp")))
    End Sub

    <Fact>
    Public Sub ProductionProposalsMergeWithTheirCommitmentsPhasesAndResources()
        Proposta(1, "H", "P", 4)
        Proposta(2, "H", "P", 6)
        ' The Y rows are tied to the H rows through ol_olprogr: row 3 belongs to 1 and row 4 to 2.
        Proposta(3, "Y", "C", 8, 1)
        Proposta(4, "Y", "C", 12, 2)
        Proposta(5, "H", "Q", 1)
        For Each nProgr As Integer In {1, 2}
            Ins("ttzzatt", "codditt", DITTA, "instid", IIATT, "at_progr", nProgr, "at_fase", 10)
            Ins("ttzzass", "codditt", DITTA, "instid", IIASS, "as_progr", nProgr, "as_fase", 10)
        Next
        ' Links of several kinds to rows 1 to 4; after the merge only those pointing at the
        ' surviving rows 1 and 3 should remain.
        For Each oDisp In {("I", 1), ("I", 2), ("K", 2), ("T", 3), ("T", 4)}
            Ins("zzdispsca", "codditt", DITTA, "ttd_tipo", oDisp.Item1, "ttd_progrol", oDisp.Item2)
        Next

        Dim dtt As DataTable = Nothing, lDel As Integer = 0
        Assert.True(oCld.CreaOrdListLLC8_3(DITTA, II, False, False, dtt))
        Assert.Equal(1, dtt.Rows.Count)
        For Each g As DataRow In dtt.Rows
            Dim dttRighe As DataTable = Nothing, dttY As DataTable = Nothing
            Assert.True(oCld.CreaOrdListLLC8_3_1(DITTA, II, False, False, g!ol_codart, g!ol_fase, g!ol_datcons, g!ol_magaz, g!ol_commeca, _
                g!ol_unmis, g!ol_magimp, g!ol_pmtaskid, 0, 0, 0, "", dttRighe))
            Dim lPrimo As Integer = dttRighe.Rows(0)!ol_progr
            Assert.True(oCld.UpdateQuantTTOrlist(DITTA, II, lPrimo, g!Colli, g!Quant, 0, "H"))
            ' The Y rows of the group come back as one row: ProgrY 3, with the total 8 + 12 = 20,
            ' which is then tied to lPrimo.
            Assert.True(oCld.CreaOrdListLLC8_3_1_1(DITTA, II, False, False, g!ol_codart, g!ol_fase, g!ol_datcons, g!ol_magaz, g!ol_commeca, _
                g!ol_unmis, g!ol_magimp, g!ol_pmtaskid, 0, 0, 0, "", dttY))
            Assert.Equal(1, dttY.Rows.Count)
            Assert.Equal(3, CInt(dttY.Rows(0)!ProgrY))
            Assert.True(oCld.UpdateQuantTTOrlist(DITTA, II, dttY.Rows(0)!ProgrY, dttY.Rows(0)!Colli, dttY.Rows(0)!Quant, lPrimo, "Y"))
            For Each r As DataRow In dttRighe.Rows.Cast(Of DataRow).Skip(1)
                ' Deleting row 2 also removes its Y row 4, which is why lDel is 2, along with row
                ' 2's ttzzatt and ttzzass entries and the zzdispsca links I2, K2 and T4.
                Assert.True(oCld.CreaOrdListLLC8_3_1_2(DITTA, II, r!ol_progr, IIATT, IIASS, lDel))
            Next
        Next

        ' Row 1 now holds 4 + 6 = 10, row 3 holds 20 under row 1, and Q's single row 5 stays as it
        ' was.
        Assert.Equal("1H10>0 3Y20>1 5H1>0", Righe())
        Assert.Equal(2, lDel)
        Assert.Equal(1, CInt(Valore("SELECT MAX(at_progr) FROM ttzzatt")))
        Assert.Equal(1, CInt(Valore("SELECT MAX(as_progr) FROM ttzzass")))
        Assert.Equal("I1 T3", String.Join(" ", From r In Leggi("SELECT ttd_tipo, ttd_progrol FROM zzdispsca ORDER BY ttd_progr").AsEnumerable() Select $"{r(0)}{r(1)}"))
    End Sub

End Class
