''' <summary>Job 16: exception messages (anticipation, postponement and cancellation suggestions).</summary>
Public Class ExceptionMessagesTests
    Inherits DbTest

    Private Sub Articolo(Optional ByVal nGGant As Integer = 0, Optional ByVal nGGpost As Integer = 0)
        ' Days of anticipation and postponement give the window of the later queries, for example
        ' 30 days from 03-10 up to 04-09.
        Ins("artico", "codditt", DITTA, "ar_codart", "A", "ar_consmrp", "S", "ar_ggant", nGGant, "ar_ggpost", nGGpost)
    End Sub

    ''' <summary>An availability row of article A in warehouse 1: supplies positive, requirements negative.</summary>
    Private Sub Disp(ByVal strTipo As String, ByVal dQuant As Decimal, ByVal dtData As Date, Optional ByVal strTipork As String = " ", _
                     Optional ByVal lNumord As Integer = 0, Optional ByVal lProgrol As Integer = 0)
        ' Every row has unit PZ and minimum order 2. Annullamenti_2 reads the 2 back.
        Ins("zzdispsca", "codditt", DITTA, "ttd_codart", "A", "ttd_codmaga", 1, "ttd_tipo", strTipo, "ttd_quant", dQuant, "ttd_datcons", dtData, _
            "ttd_tipork", strTipork, "ttd_anno", 2026, "ttd_serie", "A", "ttd_numord", lNumord, "ttd_riga", 1, "ttd_progrol", lProgrol, _
            "ttd_ump", "PZ", "ttd_minord", 2)
    End Sub

    ''' <summary>An allocation of a supply of article A (dated dtDs) whose requirement is dated dtFa.</summary>
    Private Sub Assegnazione(ByVal nLibera As Integer, ByVal strTipork As String, ByVal dtDs As Date, ByVal dtFa As Date)
        ' Every allocation is of 10, so the allocation queries show 10 even where the proposal
        ' holds 8.
        Ins("zzassdisp", "codditt", DITTA, "tta_codart", "A", "tta_codmaga", 1, "tta_quant", 10, "tta_libera", nLibera, "tta_dsgiac", "N", _
            "tta_dstipork", strTipork, "tta_dsdatcons", dtDs, "tta_fadatcons", dtFa)
    End Sub

    ''' <summary>A suggestion on order O 2026/A/5 row 1, or on proposal lProgrol when given.</summary>
    Private Sub Suggerisci(ByVal strTipo As String, ByVal dQuant As Decimal, ByVal dQuant2 As Decimal, ByVal dtData As Date, ByVal dtData2 As Date, _
                           Optional ByVal strTipork As String = "O", Optional ByVal lProgrol As Integer = 0, Optional ByVal nFase As Integer = 0)
        ' Order number 5 is used only without a proposal, so a suggestion names either order O
        ' 2026/A/5 row 1 or proposal lProgrol. The description is the type followed by " A".
        Assert.True(oCld.InsertZZSuggaz(DITTA, "A", "PZ", dQuant, dQuant2, dtData, dtData2, 1, 0, "", strTipo, strTipo & " A", _
                                        strTipork, 2026, "A", If(lProgrol = 0, 5, 0), 1, lProgrol, "", 0, nFase, 0))
    End Sub

    ''' <summary>Rows as "yyyy-MM-dd:quantity" from a date and a quantity column.</summary>
    Private Shared Function Date_Quant(ByVal dtt As DataTable, ByVal strData As String, ByVal strQuant As String) As String
        ' Format "0.###" drops trailing zeros, so 5.000 prints as 5 and -10 as -10.
        Return String.Join(" ", dtt.Rows.Cast(Of DataRow)().Select(Function(r) CDate(r(strData)).ToString("yyyy-MM-dd") & ":" & CDec(r(strQuant)).ToString("0.###")))
    End Function

    Private Function Suggerimenti() As String
        ' Ordered by suggestion type. Each entry is type:second quantity:from date>to date:phase.
        Return String.Join(" ", Leggi("SELECT tts_tiposugg, tts_quant2, tts_datcons1, tts_datcons2, tts_fase FROM zzsuggaz ORDER BY tts_tiposugg").Rows.Cast(Of DataRow)() _
            .Select(Function(r) r(0) & ":" & CDec(r(1)).ToString("0.###") & ":" & CDate(r(2)).ToString("MM-dd") & ">" & CDate(r(3)).ToString("MM-dd") & ":" & r(4)))
    End Function

    <Fact>
    Public Sub SupplyAfterTheRequirementIsSuggestedForAnticipation()
        Articolo(nGGant:=30)
        Disp("A", 2, #2/1/2026#)
        Disp("B", 3, #2/20/2026#, "O", 4)
        Disp("R", -10, #3/10/2026#)
        Disp("B", 10, #3/20/2026#, "O", 5)
        Dim dtt As DataTable = Nothing

        ' Up to 1 March the rows collapse into one; after it one row a date.
        Assert.True(oCld.SegnalaAnticipi_1(DITTA, #3/1/2026#, False, 0, dtt))
        ' 2 on 02-01 and 3 on 02-20 collapse to 5 on 02-20. The 10 requirement and 10 supply stay
        ' on their own dates.
        Assert.Equal("2026-02-20:5 2026-03-10:-10 2026-03-20:10", Date_Quant(dtt, "Datcons", "Quant"))
        ' Short by 5 on 10 March: the supplies within the 30 days of anticipation.
        Assert.True(oCld.SegnalaAnticipi_1_2(DITTA, "A", 0, 0, 1, 0, #3/10/2026#, #4/9/2026#, dtt))
        Assert.Equal("2026-03-20:10", Date_Quant(dtt, "ttd_datcons", "ttd_quant"))
        Assert.True(oCld.SegnalaAnticipi_1_2_1(DITTA, " AND tts_codart = 'A' AND tts_datcons1 = '2026-03-20'", dtt))
        ' Nothing has been suggested yet, so the sum comes back NULL.
        Assert.True(IsDBNull(dtt.Rows(0)!TotAntic))
        ' Suggests moving 5 of the 10 from 03-20 to 03-10.
        Suggerisci("AO", 10, 5, #3/20/2026#, #3/10/2026#)

        Assert.Equal("AO:5:03-20>03-10:0", Suggerimenti())
        ' Asked again, the anticipation already suggested is found.
        Assert.True(oCld.SegnalaAnticipi_1_2_1(DITTA, " AND tts_codart = 'A' AND tts_datcons1 = '2026-03-20'", dtt))
        Assert.Equal(5D, CDec(dtt.Rows(0)!TotAntic))
    End Sub

    <Fact>
    Public Sub AnticipationAlreadySuggestedOnAPhaseIsFoundAgain()
        Suggerisci("AO", 10, 6, #3/20/2026#, #3/10/2026#, nFase:=10)
        Suggerisci("AO", 10, 4, #3/20/2026#, #3/10/2026#, nFase:=20)
        Dim dtt As DataTable = Nothing

        ' Phase 10 is passed, so only the 6 on phase 10 is summed and the 4 on phase 20 is not.
        Assert.True(oCld.SegnalaAnticipi_1_1(DITTA, "A", 10, 0, 1, 0, #3/20/2026#, dtt))

        Assert.Equal(6D, CDec(dtt.Rows(0)!TotAntic))
    End Sub

    <Fact>
    Public Sub SupplyBeforeItIsNeededIsPostponed()
        Articolo(nGGpost:=30)
        Disp("B", 10, #3/1/2026#, "O", 5)
        Disp("R", -10, #3/20/2026#)
        Assegnazione(1, "O", #3/1/2026#, #3/20/2026#)
        ' The order line supplies unit, quantity and sub job order, which Annullamenti_1 reads
        ' back.
        Ins("movord", "codditt", DITTA, "mo_tipork", "O", "mo_anno", 2026, "mo_serie", "A", "mo_numord", 5, "mo_riga", 1, "mo_ump", "PZ", _
            "mo_quant", 10, "mo_subcommeca", "S1")
        Dim dtt As DataTable = Nothing

        Assert.True(oCld.SegnalaPosticipi_0(DITTA))
        Assert.True(oCld.SegnalaPosticipiNew_1(DITTA, #1/1/2026#, False, 0, dtt))
        Assert.Equal("2026-03-01:10", Date_Quant(dtt, "tta_dsdatcons", "tta_quant"))
        Assert.True(oCld.SegnalaPosticipi_1(DITTA, #2/15/2026#, False, 0, dtt))
        Assert.Equal("2026-03-01:10 2026-03-20:-10", Date_Quant(dtt, "Datcons", "Quant"))
        ' 10 too many on 1 March: the rows of that date, then the date where the total is used up.
        Assert.True(oCld.SegnalaPosticipi_1_1(DITTA, "A", 0, 0, 1, #3/1/2026#, 0, dtt))
        Assert.Equal(10D, CDec(dtt.Rows(0)!Somma))
        Assert.True(oCld.SegnalaPosticipi_1_2(DITTA, "A", 0, 0, 1, #3/1/2026#, 0, 10, dtt))
        Assert.Equal(1, dtt.Rows.Count)
        ' The supply row found is remembered so 1_2_2 can stamp it with the postponement date.
        Dim nProgr As Integer = CInt(dtt.Rows(0)!ttd_progr)
        Assert.True(oCld.SegnalaPosticipi_1_2_1(DITTA, "A", 0, 0, 1, #3/1/2026#, 0, dtt))
        Assert.Equal("2026-03-01:10 2026-03-20:-10", Date_Quant(dtt, "Datcons", "Quant"))
        ' Sets ttd_datpost of that row to 03-20.
        Assert.True(oCld.SegnalaPosticipi_1_2_2(DITTA, #3/20/2026#, nProgr))
        Assert.True(oCld.SegnalaPosticipi_Annullamenti_1(DITTA, True, "O", 2026, "A", 5, 1, 0, dtt))
        Assert.Equal("PZ:10:S1", CStr(dtt.Rows(0)!Ump) & ":" & CDec(dtt.Rows(0)!Quant).ToString("0.###") & ":" & CStr(dtt.Rows(0)!Subcommeca))
        Assert.True(oCld.SegnalaPosticipi_Annullamenti_2(DITTA, "A", 0, 0, 0, 1, dtt))
        Assert.Equal(2D, CDec(dtt.Rows(0)!ttd_minord))
        Suggerisci("PO", 10, 10, #3/1/2026#, #3/20/2026#)

        Assert.Equal(CDate(#3/20/2026#), CDate(Valore("SELECT ttd_datpost FROM zzdispsca WHERE ttd_progr = @p0", nProgr)))
        Assert.True(oCld.SegnalaPosticipi_1_1(DITTA, "A", 0, 0, 1, #3/1/2026#, 0, dtt))
        ' Once postponed, the supply no longer counts in the sum for 03-01.
        Assert.True(IsDBNull(dtt.Rows(0)!Somma))
        Assert.Equal("PO:10:03-01>03-20:0", Suggerimenti())
    End Sub

    <Fact>
    Public Sub SupplyNotNeededIsSuggestedForCancellation()
        Articolo()
        Disp("E", 8, #3/10/2026#, "Y", lProgrol:=40)
        ' An allocation not free (0) with a requirement on 1900-01-01 marks the supply of proposal
        ' 40 as unused.
        Assegnazione(0, "Y", #3/10/2026#, #1/1/1900#)
        Ins("ordlist", "codditt", DITTA, "ol_progr", 40, "ol_tipork", "Y", "ol_codart", "A", "ol_ump", "PZ", "ol_quant", 8)
        Dim dtt As DataTable = Nothing

        Assert.True(oCld.SegnalaAnnullamenti_1(DITTA, "01/03/2026", False, 0, dtt))
        Assert.Equal(1, dtt.Rows.Count)
        Assert.Equal(8D, CDec(dtt.Rows(0)!Quant))
        Assert.True(oCld.SegnalaAnnullamentiNew_1_1(DITTA, "01/03/2026", "A", 0, 0, 1, 0, dtt))
        ' The allocation shows its fixed 10, while the supply row holds 8.
        Assert.Equal("2026-03-10:10", Date_Quant(dtt, "tta_dsdatcons", "tta_quant"))
        Assert.True(oCld.SegnalaAnnullamenti_1_1(DITTA, "A", 0, 0, 1, 0, dtt))
        Assert.Equal("2026-03-10:8", Date_Quant(dtt, "ttd_datcons", "Quant"))
        Assert.True(oCld.SegnalaAnnullamenti_1_1_1(DITTA, 0, "A", 0, 0, 1, 0, #3/10/2026#, dtt))
        Assert.Equal(40, CInt(dtt.Rows(0)!ttd_progrol))
        ' Proposal form: the order key is empty and progrol 40 is given instead.
        Assert.True(oCld.SegnalaPosticipi_Annullamenti_1(DITTA, False, "Y", 0, "", 0, 0, 40, dtt))
        Assert.Equal(8D, CDec(dtt.Rows(0)!Quant))
        Suggerisci("AN", 8, 8, #3/10/2026#, #3/10/2026#, "Y", 40)

        Assert.Equal("AN:8:03-10>03-10:0", Suggerimenti())
    End Sub

End Class
