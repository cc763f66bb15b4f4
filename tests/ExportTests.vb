Imports System.Reflection
Imports Infragistics.Documents.Excel
Imports Seltator.Simplebim.Addon.SeltaDex

''' <summary>The export behind the save dialog, reached as the dialog's OK does: ExportToExcelFile.</summary>
Public Class ExportTests
    ''' <summary>
    ''' Key of the association column through which an element row refers, by row id, to its
    ''' material row (M_BRICK, M_GLASS).
    ''' </summary>
    Private Const HA As String = "IFC:J:IfcObjectDefinition.HasAssociations"

    ''' <summary>
    ''' The column lines give the table, column key, display name and data type. Name columns carry
    ''' an extra "all" field; PopulateTests shows that such columns are copied into the material
    ''' table, and here that copied column becomes the last export column.
    ''' </summary>
    Private Shared ReadOnly Elements As String() = {
        "row|IFC4:IfcMaterial|M_BRICK", "cell|M_BRICK|IFC4:IfcMaterial.Name|Brick",
        "row|IFC4:IfcMaterial|M_GLASS", "cell|M_GLASS|IFC4:IfcMaterial.Name|Glass",
        "table|IFC4:IfcWall|Wall", $"column|IFC4:IfcWall|{HA}|Associations|references", "column|IFC4:IfcWall|DC:COL:ISEXTERNAL|IsExternal|boolean",
        "column|IFC4:IfcWall|DC:COL:BUILDINGELEMENTCONSTRUCTIONTYPE|Type|string", "column|IFC4:IfcWall|IFC4:IfcWall.PredefinedType|PredefinedType|string",
        "column|IFC4:IfcWall|IFC4:Qto.NetVolume|NetVolume|volume:m3", "column|IFC4:IfcWall|IFC4:Qto.Width|Width|length:mm",
        "column|IFC4:IfcWall|DC:QTO:ALL.VOLUME-NET|Volume|volume:m3", "column|IFC4:IfcWall|DC:QTO:ALL.AREA|Area|area:m2",
        "column|IFC4:IfcWall|DC:QTO:ALL.THICKNESS|Thickness|length:mm", "column|IFC4:IfcWall|IFC4:IfcRoot.Name|Name|string|all",
        "table|IFC4:IfcWindow|Window", $"column|IFC4:IfcWindow|{HA}|Associations|references", "column|IFC4:IfcWindow|DC:COL:BUILDINGELEMENTCONSTRUCTIONTYPE|Type|string",
        "column|IFC4:IfcWindow|IFC4:IfcWindow.PredefinedType|PredefinedType|string", "column|IFC4:IfcWindow|DC:QTO:ALL.AREA|Area|area:m2",
        "column|IFC4:IfcWindow|DC:QTO:ALL.THICKNESS|Thickness|length:mm", "column|IFC4:IfcWindow|IFC4:IfcRoot.Name|Name|string|all"}

    ''' <summary>
    ''' Derives the IFC quantities from the calculated ones so an export shows which set it used:
    ''' NetVolume is volume/2, Width is thickness+1 and Area is volume*5. For example, Wall("W1", 4,
    ''' 200) gives NetVolume 2, Width 201 and Area 20.
    ''' </summary>
    Private Shared Function Wall(id As String, volume As Double, thickness As Integer, Optional type As String = "T1") As String()
        Return {$"row|IFC4:IfcWall|{id}", $"cell|{id}|{HA}|M_BRICK", $"cell|{id}|DC:COL:ISEXTERNAL|true", $"cell|{id}|DC:COL:BUILDINGELEMENTCONSTRUCTIONTYPE|{type}",
                $"cell|{id}|IFC4:Qto.NetVolume|{volume / 2}", $"cell|{id}|IFC4:Qto.Width|{thickness + 1}", $"cell|{id}|DC:QTO:ALL.VOLUME-NET|{volume}",
                $"cell|{id}|DC:QTO:ALL.AREA|{volume * 5}", $"cell|{id}|DC:QTO:ALL.THICKNESS|{thickness}", $"cell|{id}|IFC4:IfcRoot.Name|Wall"}
    End Function

    ''' <summary>
    ''' Windows get no IFC quantities. Each name cell equals the id, so merged names such as WN1;
    ''' WN2; WN3 show in the export.
    ''' </summary>
    Private Shared Function Window(id As String, area As Double, thickness As Integer, type As String, role As String) As String()
        Return {$"row|IFC4:IfcWindow|{id}", $"cell|{id}|{HA}|M_GLASS", $"cell|{id}|DC:COL:BUILDINGELEMENTCONSTRUCTIONTYPE|{type}",
                $"cell|{id}|IFC4:IfcWindow.PredefinedType|{role}", $"cell|{id}|DC:QTO:ALL.AREA|{area}", $"cell|{id}|DC:QTO:ALL.THICKNESS|{thickness}",
                $"cell|{id}|IFC4:IfcRoot.Name|{id}"}
    End Function

    ''' <summary>Exports the view's materials to a new file and reads the DATA sheet back, a row of cell texts a line.</summary>
    Private Shared Function Export(view As ModelViewSeltaDex) As List(Of String)
        ' Every export goes to a fresh temporary folder, so no earlier file is ever overwritten or
        ' read back.
        Dim path = IO.Path.Combine(Host.NewFolder(), "materials.xls")
        Assert.True(ExportTo(view, path))
        ' Only the first worksheet of the written file is read.
        Dim sheet = Workbook.Load(path, Nothing).Worksheets(0)
        Dim lines As New List(Of String)
        Dim row = 0
        ' Reading stops at the first row whose first cell is empty, giving the header line plus
        ' one line per exported material line.
        While sheet.Rows(row).Cells(0).Value IsNot Nothing
            ' Seventeen columns are read although there are sixteen headers, so every line ends
            ' with "|". Convert.ToString turns an empty cell into "", and the invariant culture
            ' keeps decimals as 1.5.
            lines.Add(String.Join("|", Enumerable.Range(0, 17).Select(Function(column) Convert.ToString(sheet.Rows(row).Cells(column).Value, Globalization.CultureInfo.InvariantCulture))))
            row += 1
        End While
        Return lines
    End Function

    ''' <summary>
    ''' The export method is private, so it is called by reflection. Reflection writes the method's
    ''' ByRef exception argument back into the args array, from which it is then read.
    ''' </summary>
    Private Shared Function ExportTo(view As ModelViewSeltaDex, path As String, Optional ByRef failure As Exception = Nothing) As Boolean
        Dim args As Object() = {path, Nothing}
        Dim result = CBool(GetType(ModelViewSeltaDex).GetMethod("ExportToExcelFile", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(view, args))
        ' On success the second argument stays Nothing.
        failure = DirectCast(args(1), Exception)
        Return result
    End Function

    <Fact>
    Public Sub ExportWritesTheMergedMaterialsToTheDataSheetOfAnXlsFile()
        ' W1 and W2 share class, material, thickness 200 and type T1, so they merge into one line.
        ' Quantity is 2 + 3 = 5, area is 10 + 15 = 25 and volume is 5.
        Dim view = Populate(Elements.Concat(Wall("W1", 2, 200)).Concat(Wall("W2", 3, 200)).Concat(Window("WN1", 1.5, 80, "A", "WINDOW")).ToArray())

        Dim lines = Export(view)

        Assert.Equal("CLASS|IFCMATERIAL|QUANTITY|QTY_TYPE|AREA_M2|THICKNESS|WARNINGS|STRUCTURAL|COMPOSITE|TYPE|ROLE|FULL_NAME|EPDNUMBER|VOLUME_M3|SOLIDITY|Name|", lines(0))
        Assert.Equal({"EXTERNAL WALL|Brick|5|M3|25|200||FALSE|False|T1||||5||Wall|", "Window|Glass|1.5|M2|1.5|80||FALSE|False|A|WINDOW|||||WN1|"}, lines.Skip(1))
    End Sub

    <Fact>
    Public Sub MaterialsMergeOnlyWhenEqualButWindowsMergeWhateverTheirThicknessTypeAndRole()
        ' W2 differs from W1 only in thickness and W3 only in type, so the three walls stay on
        ' three lines, each with volume 2 and area 10.
        Dim view = Populate(Elements.Concat(Wall("W1", 2, 200)).Concat(Wall("W2", 2, 300)).Concat(Wall("W3", 2, 200, "T2")).
            Concat(Window("WN1", 1.5, 80, "A", "WINDOW")).Concat(Window("WN2", 2, 90, "B", "SKYLIGHT")).Concat(Window("WN3", 1, 90, "B", "SKYLIGHT")).ToArray())

        Dim lines = Export(view)

        ' The three windows merge despite their different thickness, type and role. Quantity and
        ' area are 1.5 + 2 + 1 = 4.5, thickness stays WN1's 80, and distinct types, roles and
        ' names are joined with "; ".
        Assert.Equal({"EXTERNAL WALL|Brick|2|M3|10|200||FALSE|False|T1||||2||Wall|",
                      "EXTERNAL WALL|Brick|2|M3|10|300||FALSE|False|T1||||2||Wall|",
                      "EXTERNAL WALL|Brick|2|M3|10|200||FALSE|False|T2||||2||Wall|",
                      "Window|Glass|4.5|M2|4.5|80||FALSE|False|A; B|WINDOW; SKYLIGHT|||||WN1; WN2; WN3|"}, lines.Skip(1))
    End Sub

    <Fact>
    Public Sub TheQuantityOptionSwitchesBetweenTheIfcAndTheCalculatedQuantities()
        Dim view = Populate(Elements.Concat(Wall("W1", 4, 200)).ToArray())

        ' With IFC quantities the quantity is NetVolume 2 (= 4/2), the area is empty because the
        ' wall table has no IFC area column, and the thickness is Width 201.
        view.RibbonToolClick("SELTADEX_PREPARE", "QTY_IFC")
        Assert.Equal("EXTERNAL WALL|Brick|2|M3||201||FALSE|False|T1||||2||Wall|", Export(view)(1))
        ' Switching back gives the calculated values: volume 4, area 20 and thickness 200. Running
        ' both exports on the same view shows the option set on the ribbon persists until changed.
        view.RibbonToolClick("SELTADEX_PREPARE", "QTY_DC")
        Assert.Equal("EXTERNAL WALL|Brick|4|M3|20|200||FALSE|False|T1||||4||Wall|", Export(view)(1))
    End Sub

    <Fact>
    Public Sub ValuesTheUserTypesReachTheExportAndSolidityGivesTheNetVolume()
        Dim view = Populate(Elements.Concat(Wall("W1", 4, 200)).Concat(Wall("W2", 4, 200)).ToArray())
        ' The typed values are added to every material row after populating; both walls still
        ' merge into one line with quantity 8 and area 40.
        For Each row In view.Model.Tables("SELTATOR:MAT").Rows
            row.Cells.Add("SELTATOR:MAT:FULL_NAME_SELTADEX", "Brick, red")
            row.Cells.Add("SELTATOR:MAT:EPDNUMBER", "EPD-7")
            row.Cells.Add("SELTATOR:MAT:SOLIDITYUSER", 50.0)
        Next

        ' A solidity of 50 puts VOLUME_M3 at 4, half of the merged volume 8.
        Assert.Equal({"EXTERNAL WALL|Brick|8|M3|40|200||FALSE|False|T1||Brick, red|EPD-7|4|50|Wall|"}, Export(view).Skip(1))
    End Sub

    <Fact>
    Public Sub ASaveThatFailsReportsFailure()
        Dim view = Populate(Elements.Concat(Wall("W1", 4, 200)).ToArray())
        Dim failure As Exception = Nothing

        ' No folder can be created under /proc, so writing fails. The export returns False and
        ' passes the exception back through the ByRef argument instead of throwing.
        Assert.False(ExportTo(view, "/proc/no-such-folder/materials.xls", failure))
        Assert.NotNull(failure)
    End Sub

End Class
