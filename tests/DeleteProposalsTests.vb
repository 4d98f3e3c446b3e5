''' <summary>Job 5: deleting the proposals of an earlier run from ordlist and the tables that hang on them.</summary>
Public Class DeleteProposalsTests
    Inherits DbTest

    ''' <summary>A proposal (or an order hanging on one through nOlprogr) with its sizes row.</summary>
    Private Sub Proposta(ByVal nProgr As Integer, ByVal strTipork As String, ByVal strStato As String, Optional ByVal nStabilimento As Integer = 0, _
                         Optional ByVal nOlprogr As Integer = 0, Optional ByVal strDitta As String = DITTA)
        ' ol_commen holds the plant number. ol_olprogr ties a row to the proposal it hangs on, and
        ' that link decides whether the row is deleted with it.
        Ins("ordlist", "codditt", strDitta, "ol_progr", nProgr, "ol_tipork", strTipork, "ol_stato", strStato, "ol_commen", nStabilimento, "ol_olprogr", nOlprogr)
        Ins("ordlisttc", "codditt", strDitta, "ol_progr", nProgr)
    End Sub

    ''' <summary>One activity and one resource of a production proposal.</summary>
    Private Sub Attivita(ByVal nProgr As Integer, Optional ByVal strDitta As String = DITTA)
        Ins("zzattivit", "codditt", strDitta, "at_progr", nProgr, "at_fase", 10)
        Ins("zzassris", "codditt", strDitta, "as_progr", nProgr, "as_fase", 10)
    End Sub

    ''' <summary>Company and number of the rows left in a table, in order.</summary>
    Private Function Resta(ByVal strTabella As String, ByVal strProgr As String) As String()
        ' Each entry joins company and number, so proposal 3 of D1 reads "D13".
        Return Leggi("SELECT codditt, " & strProgr & " FROM " & strTabella & " ORDER BY codditt, " & strProgr) _
            .Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0)) & CStr(r(1))).ToArray()
    End Function

    <Fact>
    Public Sub ProposalsInStateXGoWithWhatHangsOnThem()
        Proposta(1, "H", "X")
        Proposta(2, "O", " ", nOlprogr:=1)
        Proposta(3, "H", " ")
        Proposta(4, "O", "S", nOlprogr:=3)
        Proposta(1, "H", "X", strDitta:="D2")
        Attivita(1)
        Attivita(3)
        Attivita(1, "D2")

        ' Proposal 1 in state X goes together with proposal 2, which hangs on it. Proposals 3 and
        ' 4 stay because 3 is not in state X, and D2's proposal 1 stays because only company D1 is
        ' cleared.
        Assert.True(oCld.CancellaOrdlistX(DITTA, True))

        Assert.Equal({"D13", "D14", "D21"}, Resta("ordlist", "ol_progr"))
        Assert.Equal({"D13", "D14", "D21"}, Resta("ordlisttc", "ol_progr"))
        ' The activities and resources of the deleted proposal 1 go with it, while those of
        ' proposal 3 and of company D2 remain.
        Assert.Equal({"D13", "D21"}, Resta("zzattivit", "at_progr"))
        Assert.Equal({"D13", "D21"}, Resta("zzassris", "as_progr"))
    End Sub

    <Fact>
    Public Sub WithoutSizesTheSizesRowsOfStateXStay()
        Proposta(1, "H", "X")
        Proposta(2, "O", " ", nOlprogr:=1)

        ' With the second argument False, ordlist loses both rows but ordlisttc keeps D11 and D12.
        Assert.True(oCld.CancellaOrdlistX(DITTA, False))

        Assert.Empty(Resta("ordlist", "ol_progr"))
        Assert.Equal({"D11", "D12"}, Resta("ordlisttc", "ol_progr"))
    End Sub

    <Fact>
    Public Sub UnconfirmedProposalsOfEveryKindAndPlantGo()
        Proposta(1, "H", " ", 1)
        Proposta(2, "O", " ", 1, nOlprogr:=1)
        Proposta(3, "H", "S", 2)
        Proposta(4, "O", " ", 2)
        Proposta(5, "X", " ", 3)
        Proposta(6, "O", "S", 1)
        Proposta(1, "H", " ", strDitta:="D2")
        Attivita(1)
        Attivita(3)
        Attivita(1, "D2")
        Ins("attivit", "codditt", DITTA, "at_tipork", "Y", "at_numord", 1, "at_fase", 10, "at_suolprogr", 1, "at_sufase", 20)
        Ins("attivit", "codditt", DITTA, "at_tipork", "Y", "at_numord", 2, "at_fase", 10, "at_suolprogr", 3, "at_sufase", 20)

        ' The three kind flags are all set and the plant is 0. Blank proposals 1, 2, 4 and 5 go in
        ' every plant, while 3 and 6, marked "S", stay.
        Assert.True(oCld.CancellaOrdlist(DITTA, True, 1, 1, 1, 0))

        Assert.Equal({"D13", "D16", "D21"}, Resta("ordlist", "ol_progr"))
        Assert.Equal({"D13", "D16", "D21"}, Resta("ordlisttc", "ol_progr"))
        Assert.Equal({"D13", "D21"}, Resta("zzattivit", "at_progr"))
        Assert.Equal({"D13", "D21"}, Resta("zzassris", "as_progr"))
        ' The attivit row that pointed at deleted proposal 1 has its link cleared to 0/0; the one
        ' pointing at kept proposal 3 keeps 3/20.
        Assert.Equal({"0/0", "3/20"}, Leggi("SELECT at_suolprogr, at_sufase FROM attivit ORDER BY at_numord") _
            .Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0)) & "/" & CStr(r(1))).ToArray())
    End Sub

    <Fact>
    Public Sub OnlyTheFlaggedKindOfThePlantGoes()
        Proposta(1, "H", " ", 2)
        Proposta(2, "O", " ", 2)
        Proposta(3, "O", " ", 1)
        Proposta(4, "X", " ", 2)

        ' Only the second kind flag is set, with plant 2, so only the "O" proposal 2 of plant 2
        ' goes. With the sizes argument False, all four ordlisttc rows stay.
        Assert.True(oCld.CancellaOrdlist(DITTA, False, 0, 1, 0, 2))

        Assert.Equal({"D11", "D13", "D14"}, Resta("ordlist", "ol_progr"))
        Assert.Equal({"D11", "D12", "D13", "D14"}, Resta("ordlisttc", "ol_progr"))
    End Sub

End Class
