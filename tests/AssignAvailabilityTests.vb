''' <summary>Job 13: assigning free availability (zzassdisp) to requirements.</summary>
Public Class AssignAvailabilityTests
    Inherits DbTest

    ''' <summary>A free supply row (tta_libera 0) of article A in warehouse 1, from order number lNumord.</summary>
    Private Sub Offerta(ByVal dQuant As Decimal, ByVal dtData As Date, ByVal lNumord As Integer, Optional ByVal nLibera As Integer = 0, _
                        Optional ByVal lTProgrol As Integer = 0)
        Assert.True(oCld.InsertZZAssDisp(DITTA, 0, "A", 1, 0, 0, dQuant, " ", 0, " ", 0, 0, 0, 0, 0, 0, #1/1/1900#, _
                                         "O", 2026, "A", lNumord, 1, 0, lTProgrol, dtData, 0, "N", "N", 0, nLibera, "N", "", 0))
    End Sub

    ''' <summary>A requirement row (tta_libera 3) of article A in warehouse 1, for customer order lNumord.</summary>
    Private Sub Fabbisogno(ByVal dQuant As Decimal, ByVal dtData As Date, ByVal lNumord As Integer, Optional ByVal nLibera As Integer = 3, _
                           Optional ByVal lTProgrol As Integer = 0)
        ' The requirement side carries "Y", lNumord and dtData, and the supply order stays 0.
        ' Righe therefore lists an unassigned requirement of 15 for order 7 as "3:15:0:7".
        Assert.True(oCld.InsertZZAssDisp(DITTA, 0, "A", 1, 0, 0, dQuant, "Y", 0, " ", lNumord, 1, 0, 0, 0, lTProgrol, dtData, _
                                         " ", 0, " ", 0, 0, 0, 0, #1/1/1900#, 0, "N", "N", 0, nLibera, "N", "", 0))
    End Sub

    ''' <summary>As a caller: each requirement takes free rows up to its date, then is deleted or reduced to what is left.</summary>
    Private Sub Assegna()
        ' AssegnaDisponibilita_1 fills this with the requirements of article A in warehouse 1, one
        ' row per requirement, and each row keeps its own tta_progr for the update below.
        Dim dttFabb As DataTable = Nothing
        Assert.True(oCld.AssegnaDisponibilita_1(DITTA, "A", 0, 0, 1, 0, dttFabb))
        For Each dtrFabb As DataRow In dttFabb.Rows
            ' dQuant goes to AssegnaDisponibilitaCollega and is read again afterwards as the
            ' uncovered rest. In the first test it goes from 12 to 0 (5 + 7 linked); in the second
            ' it goes from 20 to 15.
            Dim dQuant As Decimal = CDec(dtrFabb!tta_quant)
            Dim dtData As Date = CDate(dtrFabb!tta_fadatcons)
            ' The requirement's delivery date limits which free rows may be taken. A supply dated
            ' 20/03 against a requirement of 10/03 stays free.
            Assert.True(oCld.AssegnaDisponibilitaCollega(DITTA, False, "A", 0, 1, dtData, 0, 0, dQuant, dtrFabb!tta_fatipork, _
                        dtrFabb!tta_faanno, dtrFabb!tta_faserie, dtrFabb!tta_fanumord, dtrFabb!tta_fariga, 0, 0, 0, 0, 0, 0, "N", dtData, 0, ""))
            ' A fully covered requirement is deleted through AssegnaDisponibilita_1_1. A partly
            ' covered one keeps its row, and AssegnaDisponibilita_1_2 rewrites its quantity to the
            ' rest.
            If dQuant = 0 Then
                Assert.True(oCld.AssegnaDisponibilita_1_1(DITTA, dtrFabb!tta_progr))
            Else
                Assert.True(oCld.AssegnaDisponibilita_1_2(DITTA, dtrFabb!tta_progr, dQuant))
            End If
        Next
    End Sub

    ''' <summary>Rows as "libera:quant:supply order:requirement order".</summary>
    Private Function Righe() As String
        ' Sorting by libera, supply order and quantity gives a fixed text to compare. The "0.###"
        ' format prints 5.000 as 5.
        Return String.Join(" ", Leggi("SELECT tta_libera, tta_quant, tta_dsnumord, tta_fanumord FROM zzassdisp " & _
                                      "ORDER BY tta_libera, tta_dsnumord, tta_quant").Rows.Cast(Of DataRow)() _
                                      .Select(Function(r) r(0) & ":" & CDec(r(1)).ToString("0.###") & ":" & r(2) & ":" & r(3)))
    End Function

    <Fact>
    Public Sub RequirementTakesFreeSuppliesAndLeavesTheRemainderFree()
        Offerta(5, #3/1/2026#, 1)
        Offerta(10, #3/5/2026#, 2)
        Fabbisogno(12, #3/10/2026#, 7)

        ' Requirement 12 takes 5 from order 1 (01/03) and then 7 of the 10 from order 2 (05/03).
        ' This leaves 3 free on order 2, and both linked parts get libera 1.
        Assegna()

        ' 5 and 7 linked to order 7, 3 of order 2 still free, the covered requirement gone.
        Assert.Equal("0:3:2:0 1:5:1:7 1:7:2:7", Righe())
    End Sub

    <Fact>
    Public Sub RequirementLargerThanAllSupplyKeepsTheRest()
        Ins("artico", "codditt", DITTA, "ar_codart", "A", "ar_consmrp", "S")
        Offerta(5, #3/1/2026#, 1)
        Offerta(4, #3/20/2026#, 2)      ' arrives after the requirement: not used
        Fabbisogno(20, #3/10/2026#, 7)

        Assegna()

        ' Only order 1's 5 is dated before 10/03, so 15 of the 20 stay as a requirement with
        ' libera 3. Order 2's 4 stays free.
        Assert.Equal("0:4:2:0 1:5:1:7 3:15:0:7", Righe())
        Dim dttNonAss As DataTable = Nothing
        ' The leftover requirement of 15 is the only row reported as not assigned.
        Assert.True(oCld.AssegnaDisponibilitaFabbNonAss_1(DITTA, "A", 0, 0, False, dttNonAss))
        Assert.Equal(1, dttNonAss.Rows.Count)
        Assert.Equal(15D, CDec(dttNonAss.Rows(0)!tta_quant))
    End Sub

    <Fact>
    Public Sub FinalTestCountsAllocationsAndFindsThemByProposalNumber()
        Ins("zzdispsca", "codditt", DITTA, "ttd_codart", "A", "ttd_codmaga", 1, "ttd_quant", 4, "ttd_tipo", "B")
        Ins("zzdispsca", "codditt", DITTA, "ttd_codart", "A", "ttd_codmaga", 1, "ttd_quant", 6, "ttd_tipo", "B")
        Offerta(3, #3/1/2026#, 1)
        Fabbisogno(2, #3/10/2026#, 7)
        ' Linked rows carry temporary proposal numbers: requirement side 1, supply side 2.
        Fabbisogno(5, #3/10/2026#, 0, 1, lTProgrol:=1)
        Offerta(5, #3/1/2026#, 0, 1, lTProgrol:=2)
        For Each oOl In {(99, "Y"), (100, "Y"), (101, "O")}
            Ins("ordlist", "codditt", DITTA, "ol_progr", oOl.Item1, "ol_tipork", oOl.Item2, "ol_codart", "A", "ol_quant", 5)
        Next

        Dim dtt As DataTable = Nothing
        ' The two zzdispsca rows of type B for article A (4 and 6) come back as one row with Somma
        ' 10.
        Assert.True(oCld.AssegnaDisponibilitaTestFinale_1(DITTA, dtt))
        Assert.Equal(1, dtt.Rows.Count)
        Assert.Equal(10D, CDec(dtt.Rows(0)!Somma))
        ' Free (0) and unassigned (3) rows only.
        Assert.True(oCld.AssegnaDisponibilitaTestFinale_1_1(DITTA, "A", 1, 0, 0, 0, dtt))
        ' Somma1 is the free 3 plus the unassigned 2, and Numero counts those two rows; the linked
        ' rows of 5 are left out.
        Assert.Equal(5D, CDec(dtt.Rows(0)!Somma1))
        Assert.Equal(2L, CLng(dtt.Rows(0)!Numero))
        ' AssegnaDisponibilitaTestFinale_2 removes the libera 3 row. Of the four rows, the free
        ' supply and the two linked rows remain.
        Assert.True(oCld.AssegnaDisponibilitaTestFinale_2(DITTA))
        Assert.Equal(0L, CLng(Valore("SELECT COUNT(*) FROM zzassdisp WHERE tta_libera = 3")))
        Assert.Equal(3, Leggi("SELECT * FROM zzassdisp").Rows.Count)

        ' Proposals written from 100 on: temporary numbers 1 and 2 become 100 and 101.
        Assert.True(oCld.CreaOrdListLLC8_7(DITTA, 100, True))
        ' Only proposal 100 comes back; 99 lies below the starting number.
        Assert.True(oCld.AssegnaDisponibilitaTestFinale_3(DITTA, 100, dtt))
        Assert.Equal({100}, dtt.Rows.Cast(Of DataRow)().Select(Function(r) CInt(r!ol_progr)))
        ' The requirement side, renumbered from 1 to 100, sums to the 5 it was linked with.
        Assert.True(oCld.AssegnaDisponibilitaTestFinale_3_1(DITTA, "Y", 100, dtt))
        Assert.Equal(5D, CDec(dtt.Rows(0)!Somma1))
        Assert.True(oCld.AssegnaDisponibilitaTestFinale_4(DITTA, 100, dtt))
        Assert.Equal({101}, dtt.Rows.Cast(Of DataRow)().Select(Function(r) CInt(r!ol_progr)))
        ' The supply side, renumbered from 2 to 101, sums to its 5 as well.
        Assert.True(oCld.AssegnaDisponibilitaTestFinale_4_1(DITTA, "O", 101, dtt))
        Assert.Equal(5D, CDec(dtt.Rows(0)!Somma1))
    End Sub

End Class
