Imports Datacubist.simplebim.Editor.Core.Template
Imports Seltator.Simplebim.Addon.SeltaDex

''' <summary>
''' Each test writes a model as text lines, populates it through Populate and inspects the
''' SELTATOR:MAT rows with Describe. Describe joins a row's requested cells with "," and separate
''' rows with " / ".
''' </summary>
Public Class PopulateTests
    Private Const HA As String = "IFC:J:IfcObjectDefinition.HasAssociations"

    ''' <summary>Materials and the tables of material lists, layers, layer sets and usages.</summary>
    Private Shared ReadOnly Materials As String() = {
        "row|IFC4:IfcMaterial|M_BRICK", "cell|M_BRICK|IFC4:IfcMaterial.Name|Brick",
        "row|IFC4:IfcMaterial|M_CONC", "cell|M_CONC|IFC4:IfcMaterial.Name|Concrete",
        "row|IFC4:IfcMaterial|M_WOOD", "cell|M_WOOD|IFC4:IfcMaterial.Name|Timber",
        "row|IFC4:IfcMaterial|M_GLASS", "cell|M_GLASS|IFC4:IfcMaterial.Name|Glass",
        "table|IFC4:IfcMaterialList|List", "column|IFC4:IfcMaterialList|IFC4:IfcMaterialList.Materials|Materials|references",
        "table|IFC4:IfcMaterialLayer|Layer", "column|IFC4:IfcMaterialLayer|IFC4:IfcMaterialLayer.Material|Material|reference",
        "column|IFC4:IfcMaterialLayer|IFC4:IfcMaterialLayer.LayerThickness|LayerThickness|length:mm",
        "table|IFC4:IfcMaterialLayerSet|Layer Set", "column|IFC4:IfcMaterialLayerSet|IFC4:IfcMaterialLayerSet.MaterialLayers|Layers|references",
        "table|IFC4:IfcMaterialLayerSetUsage|Usage", "column|IFC4:IfcMaterialLayerSetUsage|IFC4:IfcMaterialLayerSetUsage.ForLayerSet|ForLayerSet|reference"}

    ''' <summary>
    ''' With no thickness, the third line is "#" instead of a LayerThickness cell line, so that
    ''' layer carries no thickness value.
    ''' </summary>
    Private Shared Function Layer(id As String, material As String, thickness As String) As String()
        Return {$"row|IFC4:IfcMaterialLayer|{id}", $"cell|{id}|IFC4:IfcMaterialLayer.Material|{material}",
                If(thickness Is Nothing, "#", $"cell|{id}|IFC4:IfcMaterialLayer.LayerThickness|{thickness}")}
    End Function

    <Fact>
    Public Sub PopulatingSplitsALayeredWallIntoOneRowPerLayerAndRunsAgainWithoutDuplicates()
        ' W1 reaches its layers through usage U, then layer set LS, then L1 (brick, 100) and L2
        ' (concrete, 200); the layer thicknesses add up to the wall's 300.
        Dim view = Populate(Materials.Concat(Layer("L1", "M_BRICK", "100")).Concat(Layer("L2", "M_CONC", "200")).Concat({
            "row|IFC4:IfcMaterialLayerSet|LS", "cell|LS|IFC4:IfcMaterialLayerSet.MaterialLayers|L1,L2",
            "row|IFC4:IfcMaterialLayerSetUsage|U", "cell|U|IFC4:IfcMaterialLayerSetUsage.ForLayerSet|LS",
            "table|IFC4:IfcWall|Wall", $"column|IFC4:IfcWall|{HA}|Associations|references", "column|IFC4:IfcWall|DC:COL:ISEXTERNAL|IsExternal|boolean",
            "column|IFC4:IfcWall|IFC4:Qto.NetVolume|NetVolume|volume:m3", "column|IFC4:IfcWall|DC:QTO:ALL.VOLUME-NET|Volume|volume:m3",
            "column|IFC4:IfcWall|DC:QTO:ALL.THICKNESS|Thickness|length:mm",
            "row|IFC4:IfcWall|W1", $"cell|W1|{HA}|U", "cell|W1|DC:COL:ISEXTERNAL|true", "cell|W1|IFC4:Qto.NetVolume|3",
            "cell|W1|DC:QTO:ALL.VOLUME-NET|6", "cell|W1|DC:QTO:ALL.THICKNESS|300"}).ToArray())

        ' Each layer takes its share of the wall's volumes by layer thickness. Of NetVolume 3, the
        ' 100/300 brick layer gets 1 and the 200/300 concrete layer gets 2; of the calculated
        ' volume 6 they get 2 and 4.
        Assert.Equal("Brick,EXTERNAL WALL,Volume,100,1,2 / Concrete,EXTERNAL WALL,Volume,200,2,4",
                     Describe(view, "W1", "MATERIAL_NAME", "BELONGS_TO_CLASS", "QUANTITY_TYPE", "THICKNESS", "NET_VOLUME", "NET_VOLUME_(CALC)"))
        ' Applying the populate tool again, found among the template modules that Populate
        ' registered, must leave the table at two rows rather than adding copies.
        TemplateEngine.Modules.OfType(Of ToolPopulateMaterialTable).First().Apply(view)
        Assert.Equal(2, view.Model.Tables("SELTATOR:MAT").Rows.Count)
    End Sub

    <Fact>
    Public Sub EachAssociationShapeGivesItsMaterialRows()
        Dim view = Populate(Materials.Concat(Layer("L0A", "M_BRICK", Nothing)).Concat(Layer("L0B", "M_CONC", Nothing)).Concat(Layer("L20", "M_WOOD", "20")).Concat({
            "row|IFC4:IfcMaterialList|ML2", "cell|ML2|IFC4:IfcMaterialList.Materials|M_GLASS,M_WOOD",
            "row|IFC4:IfcMaterialList|ML1", "cell|ML1|IFC4:IfcMaterialList.Materials|M_WOOD",
            "row|IFC4:IfcMaterialLayerSet|LS0", "cell|LS0|IFC4:IfcMaterialLayerSet.MaterialLayers|L0A,L0B",
            "table|IFC4:IfcMaterialConstituentSet|Constituents", "row|IFC4:IfcMaterialConstituentSet|MC",
            "table|IFC4:IfcMaterialProfile|Profile", "row|IFC4:IfcMaterialProfile|MP",
            "table|IFC4:IfcDoorType|Door Type|IFC4:IfcTypeObject", $"column|IFC4:IfcDoorType|{HA}|Associations|references",
            "row|IFC4:IfcDoorType|T1|Type|excluded", $"cell|T1|{HA}|M_CONC",
            "table|IFC4:IfcDoor|Door", $"column|IFC4:IfcDoor|{HA}|Associations|references", "column|IFC4:IfcDoor|IFC:J:IfcObject.IsDefinedBy|Type|references",
            "column|IFC4:IfcDoor|IFC4:Qto.NetArea|NetArea|area:m2",
            "row|IFC4:IfcDoor|LIST2", $"cell|LIST2|{HA}|ML2", "row|IFC4:IfcDoor|LIST1", $"cell|LIST1|{HA}|ML1",
            "row|IFC4:IfcDoor|OWN", $"cell|OWN|{HA}|M_BRICK", "cell|OWN|IFC:J:IfcObject.IsDefinedBy|T1",
            "row|IFC4:IfcDoor|TYPED", "cell|TYPED|IFC:J:IfcObject.IsDefinedBy|T1",
            "row|IFC4:IfcDoor|SKIP", $"cell|SKIP|{HA}|MC,MP,M_WOOD",
            "row|IFC4:IfcDoor|NOTOTAL", $"cell|NOTOTAL|{HA}|LS0", "cell|NOTOTAL|IFC4:Qto.NetArea|2",
            "row|IFC4:IfcDoor|LAYER", $"cell|LAYER|{HA}|L20", "cell|LAYER|IFC4:Qto.NetArea|10",
            "row|IFC4:IfcDoor|NONE"}).ToArray())

        Dim keys = {"MATERIAL_NAME", "COMPOSITE", "QUANTITY_TYPE", "NET_AREA", "NET_VOLUME"}
        ' A material list gives one row whose name joins its materials with "|" and is marked
        ' composite. With no quantities on the door, the type is Area and both values stay empty.
        Assert.Equal("Glass|Timber,Yes,Area,,", Describe(view, "LIST2", keys))
        Assert.Equal("Timber,No,Area,,", Describe(view, "LIST1", keys))
        ' OWN has its own brick and also a type T1 carrying concrete; the element's own
        ' association wins.
        Assert.Equal("Brick,No,Area,,", Describe(view, "OWN", keys))
        ' TYPED has no association of its own, so it takes the material of its type T1.
        Assert.Equal("Concrete,No,Area,,", Describe(view, "TYPED", keys))
        ' The constituent set and profile references give no rows, leaving only the plain material
        ' M_WOOD.
        Assert.Equal("Timber,No,Area,,", Describe(view, "SKIP", keys))
        ' Layers without thickness cannot be shared out, so each of the two layer rows gets the
        ' door's full net area of 2.
        Assert.Equal("Brick,No,Area,2, / Concrete,No,Area,2,", Describe(view, "NOTOTAL", keys))
        ' A single layer with a thickness turns area into volume: 10 m² × 20 mm = 10 × 0.02 = 0.2
        ' m³, so the quantity type becomes Volume.
        Assert.Equal("Timber,No,Volume,10,0.2", Describe(view, "LAYER", keys))
        ' An element with no association still gets one row, under a placeholder material name.
        Assert.Equal("[NO MATERIAL],No,Area,,", Describe(view, "NONE", keys))
        ' T1 is a type object and its row is excluded, so it gets no material rows of its own even
        ' though it has an association.
        Assert.Empty(MaterialRows(view, "T1"))
    End Sub

    <Fact>
    Public Sub QuantitiesAreConvertedAndCalculationErrorsAreJoined()
        Dim view = Populate(Materials.Concat(Layer("L1", "M_BRICK", "100")).Concat({
            "row|IFC4:IfcMaterialLayerSet|LS", "cell|LS|IFC4:IfcMaterialLayerSet.MaterialLayers|L1",
            "table|IFC4:IfcWall|Wall", $"column|IFC4:IfcWall|{HA}|Associations|references",
            "column|IFC4:IfcWall|IFC4:Qto.NetVolume|NetVolume|volume:mm3", "column|IFC4:IfcWall|IFC4:Qto.Width|Width|length:m",
            "column|IFC4:IfcWall|DC:QTO:ALL.VOLUME-NET|Volume|volume:m3", "column|IFC4:IfcWall|DC:QTO:ALL.AREA|Area|area:mm2",
            "column|IFC4:IfcWall|DC:QTO:ALL.THICKNESS|Thickness|length:m",
            "row|IFC4:IfcWall|UNITS", $"cell|UNITS|{HA}|M_BRICK", "cell|UNITS|IFC4:Qto.NetVolume|2000000000", "cell|UNITS|IFC4:Qto.Width|0.25",
            "cell|UNITS|DC:QTO:ALL.VOLUME-NET|2.5", "cell|UNITS|DC:QTO:ALL.AREA|3000000", "cell|UNITS|DC:QTO:ALL.THICKNESS|0.2",
            "row|IFC4:IfcWall|BROKEN", $"cell|BROKEN|{HA}|M_BRICK", "cell|BROKEN|DC:QTO:ALL.THICKNESS|0",
            "row|IFC4:IfcWall|THIN", $"cell|THIN|{HA}|LS", "cell|THIN|DC:QTO:ALL.VOLUME-NET|1", "cell|THIN|DC:QTO:ALL.THICKNESS|0.125", "cell|THIN|DC:QTO:ALL.AREA|8000000",
            "row|IFC4:IfcWall|CLOSE", $"cell|CLOSE|{HA}|LS", "cell|CLOSE|DC:QTO:ALL.VOLUME-NET|1", "cell|CLOSE|DC:QTO:ALL.THICKNESS|0.102", "cell|CLOSE|DC:QTO:ALL.AREA|9800000"}).ToArray())

        ' Values are converted by column unit. NetVolume 2,000,000,000 mm³ becomes 2 m³ and area
        ' 3,000,000 mm² becomes 3 m². Width 0.25 m becomes 250 mm and thickness 0.2 m becomes 200
        ' mm. No warning is raised.
        Assert.Equal("2,2.5,3,250,200,", Describe(view, "UNITS", "NET_VOLUME", "NET_VOLUME_(CALC)", "NET_AREA_(CALC)", "THICKNESS", "THICKNESS_(CALC)", "BROKEN_GEOMETRY"))
        ' BROKEN has no volume, no area and zero thickness; its three messages are joined with ","
        ' in one cell.
        Assert.Equal("Volume calculation error,Area calculation error,Object modeled with zero thickness", Describe(view, "BROKEN", "BROKEN_GEOMETRY"))
        ' The 100 mm layer covers 100 of the 125 mm geometric thickness, which is 80 %, and that
        ' share is reported. The single layer still takes the whole volume 1.
        Assert.Equal("1,Total material layer thicknesses 80 % of geometric thickness", Describe(view, "THIN", "NET_VOLUME_(CALC)", "BROKEN_GEOMETRY"))
        ' Here 100 of 102 mm, about 98 %, raises no message, so the warning limit lies somewhere
        ' between 80 and 98 %.
        Assert.Equal("1,", Describe(view, "CLOSE", "NET_VOLUME_(CALC)", "BROKEN_GEOMETRY"))
    End Sub

    <Fact>
    Public Sub ProfiledElementsTakeTheSmallerProfileSizeAsThickness()
        Dim view = Populate(Materials.Concat({
            $"column|IFC4:IfcBeam|{HA}|Associations|references", "column|IFC4:IfcBeam|DC:QTO:BEAM.PROFILE-WIDTH-BB|Width|length:mm",
            "column|IFC4:IfcBeam|DC:QTO:BEAM.PROFILE-HEIGHT-BB|Height|length:mm",
            $"column|IFC4:IfcColumn|{HA}|Associations|references", "column|IFC4:IfcColumn|DC:QTO:COLUMN.PROFILE-WIDTH-BB|Width|length:mm",
            "column|IFC4:IfcColumn|DC:QTO:COLUMN.PROFILE-DEPTH-BB|Depth|length:mm",
            $"column|IFC4:IfcMember|{HA}|Associations|references", "column|IFC4:IfcMember|DC:QTO:BEAM.PROFILE-WIDTH-BB|Width|length:mm",
            "column|IFC4:IfcMember|DC:QTO:BEAM.PROFILE-HEIGHT-BB|Height|length:mm",
            "row|IFC4:IfcBeam|B1", $"cell|B1|{HA}|M_CONC", "cell|B1|DC:QTO:BEAM.PROFILE-WIDTH-BB|200", "cell|B1|DC:QTO:BEAM.PROFILE-HEIGHT-BB|400",
            "row|IFC4:IfcBeam|B2", $"cell|B2|{HA}|M_CONC", "cell|B2|DC:QTO:BEAM.PROFILE-WIDTH-BB|0", "cell|B2|DC:QTO:BEAM.PROFILE-HEIGHT-BB|400",
            "row|IFC4:IfcColumn|C1", $"cell|C1|{HA}|M_CONC", "cell|C1|DC:QTO:COLUMN.PROFILE-WIDTH-BB|300", "cell|C1|DC:QTO:COLUMN.PROFILE-DEPTH-BB|300",
            "row|IFC4:IfcMember|MB", $"cell|MB|{HA}|M_WOOD", "cell|MB|DC:QTO:BEAM.PROFILE-WIDTH-BB|145", "cell|MB|DC:QTO:BEAM.PROFILE-HEIGHT-BB|45"}).ToArray())

        ' B1 is 200 wide and 400 high, so the smaller size, 200, becomes the thickness.
        Assert.Equal("200,", Describe(view, "B1", "THICKNESS_(CALC)", "BROKEN_GEOMETRY"))
        ' A zero width is not taken as the smaller size: the thickness stays empty and the
        ' zero-thickness message is raised.
        Assert.Equal(",Object modeled with zero thickness", Describe(view, "B2", "THICKNESS_(CALC)", "BROKEN_GEOMETRY"))
        Assert.Equal("300", Describe(view, "C1", "THICKNESS_(CALC)"))
        ' The member is read through the beam profile keys; the smaller of 145 and 45 gives 45.
        Assert.Equal("45", Describe(view, "MB", "THICKNESS_(CALC)"))
    End Sub

    <Fact>
    Public Sub ClassRoleTypeAndStructuralFollowTheElementOrItsContainer()
        Dim view = Populate(Materials.Concat({
            "table|IFC4:IfcBuildingStorey|Storey", $"column|IFC4:IfcBuildingStorey|{HA}|Associations|references", "row|IFC4:IfcBuildingStorey|ST", $"cell|ST|{HA}|M_CONC",
            "table|IFC4:IfcWall|Wall", $"column|IFC4:IfcWall|{HA}|Associations|references", "column|IFC4:IfcWall|IFC4:IfcWall.PredefinedType|PredefinedType|string",
            "column|IFC4:IfcWall|IFC4:IfcObject.ObjectType|ObjectType|string", "column|IFC4:IfcWall|DC:COL:ISEXTERNAL|IsExternal|boolean",
            "column|IFC4:IfcWall|DC:COL:LOADBEARING|LoadBearing|boolean", "column|IFC4:IfcWall|DC:COL:BUILDINGELEMENTCONSTRUCTIONTYPE|Type|string",
            "row|IFC4:IfcWall|WX", $"cell|WX|{HA}|M_BRICK", "cell|WX|IFC4:IfcWall.PredefinedType|SOLIDWALL", "cell|WX|DC:COL:ISEXTERNAL|true",
            "cell|WX|DC:COL:LOADBEARING|true", "cell|WX|DC:COL:BUILDINGELEMENTCONSTRUCTIONTYPE|EW-1",
            "row|IFC4:IfcWall|WI", $"cell|WI|{HA}|M_BRICK", "cell|WI|DC:COL:ISEXTERNAL|false",
            "row|IFC4:IfcWall|WP", $"cell|WP|{HA}|M_BRICK", "cell|WP|IFC4:IfcWall.PredefinedType|USERDEFINED", "cell|WP|IFC4:IfcObject.ObjectType|Garden wall",
            "row|IFC4:IfcWall|WE|Gone|excluded", $"cell|WE|{HA}|M_BRICK",
            "table|IFC4:IfcCovering|Covering", $"column|IFC4:IfcCovering|{HA}|Associations|references", "column|IFC4:IfcCovering|IFC4:IfcCovering.PredefinedType|PredefinedType|string",
            "row|IFC4:IfcCovering|CR", $"cell|CR|{HA}|M_WOOD", "cell|CR|IFC4:IfcCovering.PredefinedType|ROOFING",
            "row|IFC4:IfcCovering|CC", $"cell|CC|{HA}|M_WOOD", "cell|CC|IFC4:IfcCovering.PredefinedType|CEILING",
            "row|IFC4:IfcCovering|CH", $"cell|CH|{HA}|M_WOOD", "box|CH|0|0|2.5|4|5|2.52",
            "row|IFC4:IfcCovering|CW", $"cell|CW|{HA}|M_WOOD", "box|CW|0|0|0|0.02|5|2.5",
            "table|IFC4:IfcSlab|Slab", $"column|IFC4:IfcSlab|{HA}|Associations|references", "column|IFC4:IfcSlab|IFC4:IfcSlab.PredefinedType|PredefinedType|string",
            "column|IFC4:IfcSlab|DC:COL:LOADBEARING|LoadBearing|boolean", "column|IFC4:IfcSlab|DC:CONTAINS|Contains|references",
            "row|IFC4:IfcSlab|SR", $"cell|SR|{HA}|M_CONC", "cell|SR|IFC4:IfcSlab.PredefinedType|ROOF", "cell|SR|DC:COL:LOADBEARING|true",
            "row|IFC4:IfcSlab|SN", $"cell|SN|{HA}|M_CONC",
            "table|IFC4:IfcReinforcingBar|Bar|IFC4:IfcBuildingElementComponent", $"column|IFC4:IfcReinforcingBar|{HA}|Associations|references",
            "column|IFC4:IfcReinforcingBar|DC:CONTAINEDBY|Contained By|reference", "row|IFC4:IfcReinforcingBar|R", $"cell|R|{HA}|M_CONC", "cell|R|DC:CONTAINEDBY|SR",
            "cell|SR|DC:CONTAINS|R", "row|IFC4:IfcReinforcingBar|RL", $"cell|RL|{HA}|M_CONC",
            $"column|IFC4:IfcBeam|{HA}|Associations|references", "column|IFC4:IfcBeam|IFC4:IfcBeam.PredefinedType|PredefinedType|string",
            "row|IFC4:IfcBeam|BL", $"cell|BL|{HA}|M_CONC", "cell|BL|IFC4:IfcBeam.PredefinedType|LINTEL", "row|IFC4:IfcBeam|BN", $"cell|BN|{HA}|M_CONC"}).ToArray())

        Dim keys = {"BELONGS_TO_CLASS", "USED_BY_ROLE", "USED_BY_TYPE", "STRUCTURAL"}
        ' An external wall is classed EXTERNAL WALL. Its predefined type becomes the role and its
        ' construction type the type, and load bearing sets STRUCTURAL to True.
        Assert.Equal("EXTERNAL WALL,SOLIDWALL,EW-1,True", Describe(view, "WX", keys))
        ' IsExternal false gives INTERNAL WALL; without load bearing, STRUCTURAL is False.
        Assert.Equal("INTERNAL WALL,,,False", Describe(view, "WI", keys))
        ' With no IsExternal value the class is plain WALL. A USERDEFINED predefined type is
        ' replaced by the ObjectType text as the role.
        Assert.Equal("WALL,Garden wall,,False", Describe(view, "WP", keys))
        ' A covering's class follows its predefined type, as ROOFING and CEILING show.
        Assert.Equal("ROOF COVERING,ROOFING,,False", Describe(view, "CR", keys))
        Assert.Equal("CEILING COVERING,CEILING,,False", Describe(view, "CC", keys))
        ' Reading the box lines as opposite corners, CH spans 4 × 5 × 0.02 and lies flat, while CW
        ' spans 0.02 × 5 × 2.5 and stands upright.
        Assert.Equal("HORIZONTAL COVERING", Describe(view, "CH", "BELONGS_TO_CLASS"))
        Assert.Equal("WALL COVERING", Describe(view, "CW", "BELONGS_TO_CLASS"))
        ' Without role or load bearing, a slab falls back to its table name.
        Assert.Equal("Slab,,,False", Describe(view, "SN", keys))
        ' Bar R is contained by slab SR and takes SR's class, role and structural flag. SR itself
        ' gets no rows.
        Assert.Equal("ROOF,ROOF,,True", Describe(view, "R", keys))
        ' RL has no container, so it falls back to its table name, Bar.
        Assert.Equal("Bar,,,False", Describe(view, "RL", keys))
        ' A beam's LINTEL predefined type becomes its class; BN, without one, falls back to Beam.
        Assert.Equal("LINTEL", Describe(view, "BL", "BELONGS_TO_CLASS"))
        Assert.Equal("Beam", Describe(view, "BN", "BELONGS_TO_CLASS"))
        ' A storey gets no material rows even though it has an association.
        Assert.Empty(MaterialRows(view, "ST"))
        Assert.Empty(MaterialRows(view, "SR"))
        ' The excluded wall row WE gets no material rows.
        Assert.Empty(MaterialRows(view, "WE"))
    End Sub

    <Fact>
    Public Sub SolidityIsTheVolumeShareOfTheBoxWhenTheBoxIsUnderTheThreshold()
        Dim view = Populate(Materials.Concat({
            "table|IFC4:IfcWall|Wall", $"column|IFC4:IfcWall|{HA}|Associations|references", "column|IFC4:IfcWall|DC:QTO:ALL.VOLUME-NET|Volume|volume:m3",
            "row|IFC4:IfcWall|SOLID", $"cell|SOLID|{HA}|M_BRICK", "cell|SOLID|DC:QTO:ALL.VOLUME-NET|2", "box|SOLID|0|0|0|2.5|2|2",
            "row|IFC4:IfcWall|HOLLOW", $"cell|HOLLOW|{HA}|M_BRICK", "cell|HOLLOW|DC:QTO:ALL.VOLUME-NET|0.5", "box|HOLLOW|0|0|0|2.5|2|2",
            "row|IFC4:IfcWall|EMPTY", $"cell|EMPTY|{HA}|M_BRICK", "cell|EMPTY|DC:QTO:ALL.VOLUME-NET|0.4", "box|EMPTY|0|0|0|2.5|2|2",
            "row|IFC4:IfcWall|OVER", $"cell|OVER|{HA}|M_BRICK", "cell|OVER|DC:QTO:ALL.VOLUME-NET|20", "box|OVER|0|0|0|2.5|2|2",
            "row|IFC4:IfcWall|NOBOX", $"cell|NOBOX|{HA}|M_BRICK", "cell|NOBOX|DC:QTO:ALL.VOLUME-NET|2"}).ToArray())

        ' Solidity is the net volume as a percentage of the box volume. Taking the box as opposite
        ' corners, it holds 2.5 × 2 × 2 = 10, so a volume of 2 gives 20.
        Assert.Equal("20", Describe(view, "SOLID", "SOLIDITY"))
        ' A volume of 0.5 gives 5 %.
        Assert.Equal("5", Describe(view, "HOLLOW", "SOLIDITY"))
        ' A volume of 0.4 gives 4 % and leaves the cell empty, so the cut-off lies between 4 and 5
        ' %.
        Assert.Equal("", Describe(view, "EMPTY", "SOLIDITY"))
        ' A volume of 20 exceeds the box volume of 10, and the value is held at 100.
        Assert.Equal("100", Describe(view, "OVER", "SOLIDITY"))
        ' Without a box, no solidity is given.
        Assert.Equal("", Describe(view, "NOBOX", "SOLIDITY"))
    End Sub

    <Fact>
    Public Sub CopiedColumnsAreAdditionalAndAllButTheEditableColumnsAreReadOnly()
        Dim view = Populate(Materials.Concat({
            "table|IFC4:IfcWall|Wall", $"column|IFC4:IfcWall|{HA}|Associations|references",
            "column|IFC4:IfcWall|IFC4:IfcRoot.Name|Name|string|all", "column|IFC4:IfcWall|IFC4:Pset.FireRating|Fire rating|string|all",
            "column|IFC4:IfcWall|IFC4:Pset.Acoustic|Acoustic rating|string",
            "row|IFC4:IfcWall|W1", $"cell|W1|{HA}|M_BRICK", "cell|W1|IFC4:IfcRoot.Name|Wall 1", "cell|W1|IFC4:Pset.FireRating|EI60", "cell|W1|IFC4:Pset.Acoustic|45 dB"}).ToArray())

        Dim table = view.Model.Tables("SELTATOR:MAT")
        ' Wall columns marked "all" are copied into the material table as ADD: columns named by
        ' their display name in upper case, with spaces turned into underscores.
        Assert.Equal("Wall 1,EI60", Describe(view, "W1", "ADD:NAME", "ADD:FIRE_RATING"))
        ' Acoustic rating lacks "all", so no column is made for it.
        Assert.DoesNotContain(table.Columns, Function(column) column.Key = "SELTATOR:MAT:ADD:ACOUSTIC_RATING")
        Assert.True(table.Columns("SELTATOR:MAT:ADD:FIRE_RATING").Classifications.Contains("SELTATOR:CLASSIFICATION:ADDITIONAL"))
        ' Substring(13) strips the thirteen characters of "SELTATOR:MAT:" from each key.
        Dim readOnlyColumns = table.Columns.Where(Function(column) column.Classifications.Contains("DC:COLREADONLY")).Select(Function(column) column.Key.Substring(13))
        ' Assert.Equal compares the keys in order. Columns outside this list, such as ADD:NAME and
        ' MATERIAL_NAME, are the editable ones.
        Assert.Equal({"USEDBY", "USED_BY_TYPE", "USED_BY_ROLE", "COMPOSITE", "QUANTITY_TYPE", "BROKEN_GEOMETRY", "STRUCTURAL", "SOLIDITY",
                      "THICKNESS", "THICKNESS_(CALC)", "NET_AREA", "NET_AREA_(CALC)", "NET_VOLUME", "NET_VOLUME_(CALC)", "ADD:FIRE_RATING"}, readOnlyColumns)
        Assert.True(table.Classifications.Contains("DC:RESOURCE"))
        ' The material table's view is the add-on's own table view type. It shows a single row
        ' because only wall W1 has a material.
        Dim tableView = view.InScopeTables("SELTATOR:MAT")
        Assert.IsType(Of MaterialTableViewSeltaDex)(tableView)
        Assert.Single(tableView.FilteredInRows)
    End Sub

End Class
