Public Class StartTests

    <Fact>
    Public Sub TheStartOpensTheSampleModelAndDumpsThePopulatedMaterialTable()
        Dim output = Host.Run(Host.NewFolder(), "sample.model", "dump")

        Assert.Contains("Template imported: SELTATOR:SELTADEX", output)
        Assert.Contains("Material table: 21 rows", output)
        Assert.Contains("#1: Used By=W1 | Material Name=Brick | Class=EXTERNAL WALL", output)
        Assert.Contains("#21: Used By=D2 | Material Name=[NO MATERIAL] | Class=Door", output)
        Assert.Contains("Workspace: SeltaDex" & Environment.NewLine, output)
    End Sub

End Class
