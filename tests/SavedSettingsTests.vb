''' <summary>Job 1: saved run settings in REGDIR.</summary>
Public Class SavedSettingsTests
    Inherits DbTest

    Private Sub Impostazione(ByVal strLiv1 As String, ByVal strLiv2 As String)
        ' rd_liv3 is the same for every row, so only rd_liv1 and rd_liv2 decide what is found.
        Ins("regdir", "rd_liv1", strLiv1, "rd_liv2", strLiv2, "rd_liv3", "X")
    End Sub

    <Fact>
    Public Sub SavedSettingsAreFoundAndLoaded()
        Impostazione("BSDBEMRP", "SAVE_B")
        Impostazione("BSDBEMRP", "SAVE_A")
        ' SAVE_B is inserted before SAVE_A, but the loaded rows are expected sorted; ALTRO under
        ' the same program and SAVE_Z under another are expected to be left out.
        Impostazione("BSDBEMRP", "ALTRO")
        Impostazione("ALTROPRG", "SAVE_Z")

        Assert.True(oCld.EsistonoImpostazioni())
        Dim dtt As DataTable = Nothing
        Assert.True(oCld.CaricaImpostazioni(dtt))
        Assert.Equal({"SAVE_A", "SAVE_B"}, dtt.Rows.Cast(Of DataRow).Select(Function(r) r("rd_liv2").ToString).ToArray())
        Assert.True(oCld.ImpostazioneGiaEsistente("SAVE_A"))
        ' SAVE_Z exists only under another program.
        Assert.False(oCld.ImpostazioneGiaEsistente("SAVE_Z"))
    End Sub

    <Fact>
    Public Sub NoSavedSettingIsFound()
        Impostazione("BSDBEMRP", "ALTRO")
        Impostazione("ALTROPRG", "SAVE_A")

        Assert.False(oCld.EsistonoImpostazioni())
        Dim dtt As DataTable = Nothing
        ' CaricaImpostazioni returns False when nothing matches.
        Assert.False(oCld.CaricaImpostazioni(dtt))
    End Sub

End Class
