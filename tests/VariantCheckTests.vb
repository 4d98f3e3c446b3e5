''' <summary>Job 2: checking a variant value against valvari.</summary>
Public Class VariantCheckTests
    Inherits DbTest

    ''' <summary>
    ''' The constructor seeds three rows; xUnit builds a new instance per test, so each test starts
    ''' from them.
    ''' </summary>
    Public Sub New()
        Ins("valvari", "codditt", DITTA, "vv_codvari", "COL", "vv_valvari", "R", "vv_desvvar", "Rosso")
        Ins("valvari", "codditt", DITTA, "vv_codvari", "TAG", "vv_valvari", "B", "vv_desvvar", "Taglia B")
        ' The same value B under COL, but for company D2.
        Ins("valvari", "codditt", "D2", "vv_codvari", "COL", "vv_valvari", "B", "vv_desvvar", "Blu")
    End Sub

    <Fact>
    Public Sub KnownValueGivesItsDescription()
        Dim strDesvar As String = ""
        Assert.True(oCld.CheckValvari(DITTA, "COL", "R", strDesvar))
        Assert.Equal("Rosso", strDesvar)
    End Sub

    <Fact>
    Public Sub UnknownValueLeavesTheDescription()
        ' B exists only for another variant and for another company.
        Dim strDesvar As String = "prima"
        Assert.False(oCld.CheckValvari(DITTA, "COL", "B", strDesvar))
        ' On a miss the ByRef description keeps the value it came in with.
        Assert.Equal("prima", strDesvar)
    End Sub

End Class
