''' <summary>Job 12: reading availability from zzdispsca (two stored procedures and three queries).</summary>
Public Class ReadingAvailabilityTests
    Inherits DbTest

    ''' <summary>A zzdispsca row of article A; returns its ttd_progr.</summary>
    Private Function Disp(ByVal strTipo As String, ByVal dtCons As Date, ByVal nCommeca As Integer, ByVal nCommecaord As Integer, ByVal dQuant As Decimal, _
                          Optional ByVal nMagaz As Integer = 1, Optional ByVal nFase As Integer = 0, Optional ByVal nTaglia As Integer = 0, _
                          Optional ByVal strDitta As String = DITTA) As Integer
        ' Every row is of article A; the defaults describe the row the queries ask for (warehouse
        ' 1, phase 0, size 0, company DITTA).
        Ins("zzdispsca", "codditt", strDitta, "ttd_tipo", strTipo, "ttd_codart", "A", "ttd_codmaga", nMagaz, "ttd_datcons", dtCons, "ttd_commeca", nCommeca, _
            "ttd_commecaord", nCommecaord, "ttd_faseterz", nFase, "ttd_tcindtagl", nTaglia, "ttd_quant", dQuant)
        ' Takes the highest progr as the id of the row just inserted.
        Return CInt(Valore("SELECT MAX(ttd_progr) FROM zzdispsca"))
    End Function

    <Fact>
    Public Sub ReadsAvailabilityUpToADateAndAssignsFromIt()
        Dim dtData As New Date(2026, 2, 15)
        Disp("A", New Date(2026, 1, 15), 5, 0, 10)
        Dim nProgrB As Integer = Disp("B", New Date(2026, 2, 1), 5, 7, 4)
        Disp("F", New Date(2026, 3, 1), 5, 7, 6)
        Disp("C", New Date(2026, 1, 20), 0, 7, 3)
        Disp("R", New Date(2026, 4, 1), 5, 7, 100)
        ' Rows of another warehouse, phase, size or company.
        Disp("A", New Date(2026, 1, 15), 5, 7, 1000, nMagaz:=2)
        Disp("A", New Date(2026, 1, 15), 5, 7, 1000, nFase:=10)
        Disp("A", New Date(2026, 1, 15), 5, 7, 1000, nTaglia:=1)
        Disp("A", New Date(2026, 1, 15), 5, 7, 1000, strDitta:="D2")

        Dim dttTmp As DataTable = Nothing
        Assert.True(oCld.LeggiEsistenza8(DITTA, "A", 0, 0, 1, dtData, 5, dttTmp))
        ' Job order 5 up to the date: A 10 + B 4 = 14; F and R are dated later, and C has job
        ' order 0.
        Assert.Equal(14D, CDec(dttTmp.Rows(0)(0)))
        Assert.True(oCld.LeggiEsistenza8OrdImp(DITTA, "A", 0, 0, 1, dtData, 7, dttTmp))
        ' Ordered job order 7 up to the date: B 4 + C 3 = 7; F and R fall after the date.
        Assert.Equal(7D, CDec(dttTmp.Rows(0)(0)))
        Assert.True(oCld.LeggiEsistenza8(DITTA, "A", 0, 0, 1, dtData, 99, dttTmp))
        ' An unknown job order still gives one row, holding 0.
        Assert.Equal(0D, CDec(dttTmp.Rows(0)(0)))

        Assert.True(oCld.LeggiEsistenza8OrdImpAssegna(DITTA, "A", 1, dtData, 7, 0, 0, dttTmp))
        ' C, with the earlier delivery, comes before B even though B was inserted first; F and R
        ' fall after the date.
        Assert.Equal({"C3", "B4"}, (From r As DataRow In dttTmp.Rows Select CStr(r("ttd_tipo")) & CDec(r("ttd_quant")).ToString("0.##")).ToArray())
        Assert.Equal(nProgrB, CInt(dttTmp.Rows(1)("ttd_progr")))
        ' Starting from quantity 4 on row B, the expected result is ttd_quant 2.75 and
        ' ttd_quantass 1.75.
        Assert.True(oCld.LeggiEsistenza8OrdImpAssegna_1(DITTA, 0.5D, 1.25D, 4D, nProgrB))
        Dim r1 As DataRow = Leggi("SELECT ttd_quant, ttd_quantass FROM zzdispsca WHERE ttd_progr = @p0", nProgrB).Rows(0)
        Assert.Equal(2.75D, CDec(r1("ttd_quant")))
        Assert.Equal(1.75D, CDec(r1("ttd_quantass")))

        ' The supply types of job order 5 at any date and size: 10 + 2.75 + 6 + 1000 (size 1; the 'R' row is no supply).
        Assert.Equal(1018.75D, oCld.LeggiEsistenza8ROP(DITTA, "A", 0, 1, 5))
        ' An unknown job order gives 0.
        Assert.Equal(0D, oCld.LeggiEsistenza8ROP(DITTA, "A", 0, 1, 99))
    End Sub

End Class
