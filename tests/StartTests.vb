''' <summary>
''' Each test runs the program through Host in a fresh folder with the "dump" command and checks the
''' printed material table. One test uses the sample model; the other writes a minimal model holding
''' only a material table and a wall table.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub TheStartOpensTheSampleModelAndDumpsThePopulatedMaterialTable()
        Dim output = Host.Run(Host.NewFolder(), "sample.model", "dump")

        Assert.Contains("Template imported: SELTATOR:SELTADEX", output)
        Assert.Contains("Material table: 21 rows", output)
        Assert.Contains("#1: Used By=W1 | Material Name=Brick | Class=EXTERNAL WALL", output)
        Assert.Contains("#21: Used By=D2 | Material Name=[NO MATERIAL] | Class=Door", output)
        ' Appending the newline makes the workspace name match only when it ends the line, not as
        ' a prefix of a longer name.
        Assert.Contains("Workspace: SeltaDex" & Environment.NewLine, output)
    End Sub

    <Fact>
    Public Sub AModelFileWithoutBeamColumnMemberOrPartTablesOpensAndIsPopulated()
        Dim model = IO.Path.Combine(Host.NewFolder(), "walls.model")
        ' Pipes are swapped for tabs, so the written file is tab-separated.
        IO.File.WriteAllLines(model, {
            "table|IFC4:IfcMaterial|Material", "column|IFC4:IfcMaterial|IFC4:IfcMaterial.Name|Name|string",
            "row|IFC4:IfcMaterial|M1", "cell|M1|IFC4:IfcMaterial.Name|Concrete",
            "table|IFC4:IfcWall|Wall", "column|IFC4:IfcWall|IFC:J:IfcObjectDefinition.HasAssociations|Associations|references",
            "row|IFC4:IfcWall|W1", "cell|W1|IFC:J:IfcObjectDefinition.HasAssociations|M1"}.Select(Function(line) line.Replace("|", vbTab)))

        Dim output = Host.Run(Host.NewFolder(), model, "dump")

        Assert.Contains("Material table: 1 rows", output)
        ' Wall W1 points at M1 through HasAssociations, so the single row shows W1 as the user and
        ' Concrete as the name.
        Assert.Contains("#1: Used By=W1 | Material Name=Concrete | Class=WALL", output)
    End Sub

End Class
