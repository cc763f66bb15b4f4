Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModelView
Imports Datacubist.simplebim.Developer.Core.Units
Imports Seltator.Simplebim.Addon.SeltaDex

''' <summary>The add-on's helpers that the result jobs rest on.</summary>
Public Class RulesTests

    <Fact>
    Public Sub ColourLookUpStepsIntoBandsAndKeepsFallingChannelsInRange()
        ' The range is 0 to 100 in 5 steps, between an orange-yellow and a deeper yellow.
        Dim item As New ColorLookUpTableItem(0, 100, 5, Color.FromArgb(255, 215, 5), Color.FromArgb(254, 176, 5))
        Dim colour = Color.Black

        ' A value of 60 falls inside the range and gets a colour between the two ends.
        Assert.True(item.TryGetColorForValue(60, False, False, colour))
        Assert.Equal(Color.FromArgb(254, 196, 5), colour)
        ' With the third argument True, 100 gives exactly the end colour; with the second True, 0
        ' gives exactly the start colour.
        Assert.True(item.TryGetColorForValue(100, False, True, colour))
        Assert.Equal(Color.FromArgb(254, 176, 5), colour)
        Assert.True(item.TryGetColorForValue(0, True, False, colour))
        Assert.Equal(Color.FromArgb(255, 215, 5), colour)
        ' 120 lies outside the range, so the call returns False and leaves colour holding the
        ' previous result.
        Assert.False(item.TryGetColorForValue(120, False, False, colour))
        Assert.Equal(Color.FromArgb(255, 215, 5), colour)
        ' A range of zero width (7 to 7) answers with its first colour for any value, even 99.
        Assert.True(New ColorLookUpTableItem(7, 7, 2, Color.Red, Color.Blue).TryGetColorForValue(99, False, False, colour))
        Assert.Equal(Color.Red, colour)
    End Sub

    <Fact>
    Public Sub AResultMatchesRowsByClassAndMaterialAndThenByFullNameAndEpdNumber()
        ' Four walls, all associated with the one Brick material.
        Dim view = Populate("table|IFC4:IfcWall|Wall", "column|IFC4:IfcWall|IFC:J:IfcObjectDefinition.HasAssociations|Associations|references",
                            "row|IFC4:IfcMaterial|M", "cell|M|IFC4:IfcMaterial.Name|Brick",
                            "row|IFC4:IfcWall|W1", "cell|W1|IFC:J:IfcObjectDefinition.HasAssociations|M", "row|IFC4:IfcWall|W2", "cell|W2|IFC:J:IfcObjectDefinition.HasAssociations|M",
                            "row|IFC4:IfcWall|W3", "cell|W3|IFC:J:IfcObjectDefinition.HasAssociations|M", "row|IFC4:IfcWall|W4", "cell|W4|IFC:J:IfcObjectDefinition.HasAssociations|M")
        ' The rows of this table exist without being added here. Three of them get package
        ' details: two with the same full name, one of those also with an EPD number, and one with
        ' another name.
        Dim rows = view.Model.Tables("SELTATOR:MAT").Rows
        rows(0).Cells.Add("SELTATOR:MAT:FULL_NAME_SELTADEX", "Red brick")
        rows(1).Cells.Add("SELTATOR:MAT:FULL_NAME_SELTADEX", "Red brick")
        rows(1).Cells.Add("SELTATOR:MAT:EPDNUMBER", "E-1")
        rows(2).Cells.Add("SELTATOR:MAT:FULL_NAME_SELTADEX", "Yellow brick")
        ' packages says whether full name and EPD number take part in the match.
        Dim ids = Function(candidate As MaterialResult, packages As Boolean) String.Join(" ", candidate.GetRows(view.Model, False, packages).Select(Function(row) row.Id))

        ' Class and material compare without regard to case, so "wall"/"BRICK" matches all four
        ' rows.
        Assert.Equal("#1 #2 #3 #4", ids(New MaterialResult("wall", "BRICK", Nothing, "Success", 1, 1, "", "", ""), False))
        Assert.Equal("", ids(New MaterialResult("INTERNAL WALL", "Brick", Nothing, "Success", 1, 1, "", "", ""), False))
        ' A full name with no EPD number matches the same-named row that has no EPD number; adding
        ' "e-1" picks the row with E-1 instead, again ignoring case.
        Assert.Equal("#1", ids(New MaterialResult("WALL", "Brick", Nothing, "Success", 1, 1, "", "red BRICK", ""), True))
        Assert.Equal("#2", ids(New MaterialResult("WALL", "Brick", Nothing, "Success", 1, 1, "", "Red brick", "e-1"), True))
        ' Empty package fields match only the row that has neither a full name nor an EPD number.
        Assert.Equal("#4", ids(New MaterialResult("WALL", "Brick", Nothing, "Success", 1, 1, "", "", ""), True))
        ' Thickness 199.6 shows as 200mm in the name; the padded, lower-case status still reads as
        ' Success; an absolute of 12.5 gives 12.
        Dim result = New MaterialResult("WALL", "Brick", 199.6, " success ", 12.5, Nothing, "", "", "")
        Assert.Equal("WALL / Brick / 200mm", result.Name(New LengthUnit(DimensionalUnitName.Millimeter)))
        ' Status text that is not recognised becomes Unknown.
        Assert.Equal({MaterialResultStatus.Success, MaterialResultStatus.Unknown}, {result.Status, New MaterialResult("", "", Nothing, "done", Nothing, Nothing, "", "", "").Status})
        Assert.Equal(12, result.Absolute)
    End Sub

    <Fact>
    Public Sub AValueShowsComparesAndOrdersItsCell()
        ' The columns are a plain double, a volume in m³ and a string; R2 has no volume.
        Dim model = Datacubist.simplebim.Developer.Core.DataCube.DataModel.Model.Load(WriteModel(
            "table|T|Table", "column|T|D|Number|double", "column|T|V|Volume|volume:m3", "column|T|S|Text|string",
            "row|T|R1", "row|T|R2", "cell|R1|D|2", "cell|R2|D|10", "cell|R1|V|2.5", "cell|R1|S|a", "cell|R2|S|a"))
        Dim r1 = model.Tables("T").Rows(0)
        Dim r2 = model.Tables("T").Rows(1)
        ' A Value over no cell acts as the empty value in the checks that follow.
        Dim empty As New Value(Nothing)

        Assert.Equal({"2.5", "2.5 m³", "<No Value>", "<No Value>"}, {New Value(r1.Cells("V")).GetValueAsString(), New Value(r1.Cells("V")).GetValueAsUIString(),
                                                                     New Value(r1.Cells("S")).GetValueAsString(), empty.GetValueAsUIString()})
        ' A text cell and the empty value both give Double.MinValue, not zero.
        Assert.Equal({2.0, Double.MinValue, Double.MinValue}, {New Value(r1.Cells("D")).GetDoubleValue(), New Value(r1.Cells("S")).GetDoubleValue(), empty.GetDoubleValue()})
        ' Equal string cells from different rows compare equal and hash alike.
        Assert.Equal(New Value(r1.Cells("S")), New Value(r2.Cells("S")))
        Assert.Equal(New Value(r1.Cells("S")).GetHashCode(), New Value(r2.Cells("S")).GetHashCode())
        Assert.NotEqual(New Value(r1.Cells("D")), New Value(r2.Cells("D")))
        Assert.NotEqual(empty, New Value(r1.Cells("D")))
        Assert.Equal(New Value(Nothing), empty)
        ' Numbers compare as numbers (2 before 10, which as text would sort after). The empty
        ' value sorts before a number, and any value is greater than Nothing.
        Assert.Equal({-1, 1, 0, -1, 1}, {New Value(r1.Cells("D")).CompareTo(New Value(r2.Cells("D"))), New Value(r2.Cells("D")).CompareTo(New Value(r1.Cells("D"))),
                                         New Value(r1.Cells("S")).CompareTo(New Value(r2.Cells("S"))), empty.CompareTo(New Value(r1.Cells("D"))),
                                         New Value(r1.Cells("D")).CompareTo(Nothing)})
    End Sub

    <Fact>
    Public Sub TheDoubleComparerPutsTheLargestKeyFirst()
        ' Four keys with a tie; Sort orders them with DoubleComparer.
        Dim pairs = {1.0, 3.0, 2.0, 3.0}.Select(Function(key) New KeyValuePair(Of Double, RowViewCollection)(key, New RowViewCollection)).ToList()
        pairs.Sort(New DoubleComparer)

        Assert.Equal({3.0, 3.0, 2.0, 1.0}, pairs.Select(Function(pair) pair.Key))
        ' Equal keys compare as 0, so ties keep no defined order among themselves.
        Assert.Equal(0, New DoubleComparer().Compare(pairs(0), pairs(1)))
    End Sub

End Class
