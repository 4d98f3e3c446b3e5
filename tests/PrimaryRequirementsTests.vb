''' <summary>Job 10: primary requirements (CreaFabPri8_1..8_3, InsertZZFabPri).</summary>
Public Class PrimaryRequirementsTests
    Inherits DbTest

    ''' <summary>
    ''' Inserts one zzdomind row with a fixed warehouse, date, type 'R', job order 4 and phase 10;
    ''' colli equals quantity, and the size text is "S" plus the index, or empty when the index is
    ''' 0.
    ''' </summary>
    Private Sub Domanda(ByVal strCodart As String, ByVal strTipoopz As String, ByVal dQuant As Decimal, Optional ByVal nIndTagl As Integer = 0)
        Ins("zzdomind", "codditt", DITTA, "tti_codart", strCodart, "tti_codmaga", 1, "tti_datcons", New Date(2026, 12, 15), "tti_tipork", "R", _
            "tti_tipoopz", strTipoopz, "tti_unmis", "PZ", "tti_colli", dQuant, "tti_quant", dQuant, "tti_commeca", 4, "tti_faseterz", 10, _
            "tti_tctaglia", If(nIndTagl = 0, "", "S" & nIndTagl), "tti_tcindtagl", nIndTagl)
    End Sub

    ''' <summary>The zzfabpri rows of the company as "article sizeindex size quantity joborder phase".</summary>
    Private Function Righe() As String()
        ' The filter on date, type and colli = quant proves those columns were copied; the
        ' quantity is cast to Integer so 5.000000 prints as 5, and the unsized rows print an empty
        ' size, hence the double space.
        Return Leggi("SELECT ttl_codart, ttl_tcindtagl, ttl_tctaglia, ttl_quant, ttl_commeca, ttl_faseterz FROM zzfabpri WHERE codditt = @p0 " & _
                     "AND ttl_datcons = '2026-12-15' AND ttl_tipork = 'R' AND ttl_colli = ttl_quant ORDER BY ttl_codart, ttl_tcindtagl", DITTA) _
            .AsEnumerable().Select(Function(r) String.Join(" ", r(0), r(1), r(2), CInt(r(3)), r(4), r(5))).ToArray()
    End Function

    <Fact>
    Public Sub StandardAndOptionalDemandBecomesPrimaryRequirements()
        Domanda("A", " ", 5)
        Domanda("B", "O", 0)                    ' unsized rows are copied even at zero
        Domanda("C", "V", 3)                    ' option article: read by CreaFabPri8_3
        Domanda("T", " ", 7, 2)
        Domanda("T", " ", 0, 3)                 ' sized rows only when not zero
        ' A stale row that must not survive CreaFabPri8_1.
        Ins("zzfabpri", "codditt", DITTA, "ttl_codart", "OLD")

        ' CreaFabPri8_1 runs before each CreaFabPri8_2, and the count of 2 shows the stale row is
        ' gone.
        Assert.True(oCld.CreaFabPri8_1(DITTA))
        ' With False no sized rows are copied, so T is absent; C is absent too, as its option type
        ' is 'V'.
        Assert.True(oCld.CreaFabPri8_2(DITTA, False))
        Assert.Equal({"A 0  5 4 10", "B 0  0 4 10"}, Righe())
        Assert.Equal(2, CInt(Valore("SELECT COUNT(*) FROM zzfabpri")))

        Assert.True(oCld.CreaFabPri8_1(DITTA))
        ' With True the sized T of index 2 and quantity 7 is added, the zero-quantity index 3 is
        ' dropped, and A and B are not doubled.
        Assert.True(oCld.CreaFabPri8_2(DITTA, True))
        Assert.Equal({"A 0  5 4 10", "B 0  0 4 10", "T 2 S2 7 4 10"}, Righe())

        Dim dttOpz As DataTable = Nothing
        Assert.True(oCld.CreaFabPri8_3(DITTA, dttOpz))
        ' Only the option article C is returned.
        Assert.Equal({"C"}, dttOpz.AsEnumerable().Select(Function(r) r("tti_codart").ToString()).ToArray())
    End Sub

    <Fact>
    Public Sub InsertZZFabPriWritesOneRowAsGiven()
        Assert.True(oCld.InsertZZFabPri(DITTA, "A", 2, New Date(2026, 12, 20), "R", 2026, "B", 15, 3, 6, 7, "PZ", "KG", 4.5D, 9D, 11, "SUB", 1, 1001, _
                                        New Date(2026, 12, 10), 1.5D, 2.5D, 3.5D, 8))

        Dim dtt As DataTable = Leggi("SELECT * FROM zzfabpri")
        Assert.Equal(1, dtt.Rows.Count)
        Dim r As DataRow = dtt.Rows(0)
        ' codditt comes back as "D1"; the four zeros are colass, quantass, colnett and quantnett,
        ' which the call fills with 0.
        Assert.Equal({"D1", "A", "2", "2026-12-20", "R", "2026", "B", "15", "3", "6", "7", "PZ", "KG", "4.5", "9", "11", "SUB", "1", "1001", _
                      "0", "0", "0", "0", "2026-12-10", "1.5", "2.5", "3.5", "8"}, _
                     {"codditt", "ttl_codart", "ttl_codmaga", "ttl_datcons", "ttl_tipork", "ttl_anno", "ttl_serie", "ttl_numord", "ttl_riga", _
                      "ttl_progrlp", "ttl_progrpv", "ttl_unmis", "ttl_ump", "ttl_colli", "ttl_quant", "ttl_commeca", "ttl_subcommeca", "ttl_lotto", _
                      "ttl_codclie", "ttl_colass", "ttl_quantass", "ttl_colnett", "ttl_quantnett", "ttl_datord", "ttl_misura1", "ttl_misura2", _
                      "ttl_misura3", "ttl_progrol"}.Select(Function(c) Testo(r(c))).ToArray())
    End Sub

    Private Shared Function Testo(ByVal o As Object) As String
        ' Dates as yyyy-MM-dd, so the time part and culture do not matter.
        If TypeOf o Is Date Then Return CDate(o).ToString("yyyy-MM-dd")
        ' Invariant culture with up to six optional decimals drops trailing zeros, so 4.500000
        ' gives "4.5" and 9.000000 gives "9".
        If TypeOf o Is Decimal Then Return CDec(o).ToString("0.######", Globalization.CultureInfo.InvariantCulture)
        Return o.ToString()
    End Function

End Class
