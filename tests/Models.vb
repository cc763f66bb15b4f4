Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.simplebim.Editor.Core.Template
Imports Seltator.Simplebim.Addon.SeltaDex

''' <summary>Small models for the add-on, loaded and given the add-on's template as the host does.</summary>
Public Module Models
    Private ReadOnly TemplateLock As New Object

    ''' <summary>The tables that populating always reads, and a material table.</summary>
    Private ReadOnly Base As String() = {
        "units|length|mm",
        "table|IFC4:IfcBeam|Beam", "table|IFC4:IfcColumn|Column", "table|IFC4:IfcMember|Member",
        "table|IFC4:IfcBuildingElementPart|Building Element Part",
        "table|IFC4:IfcMaterial|Material", "column|IFC4:IfcMaterial|IFC4:IfcMaterial.Name|Name|string"}

    ''' <summary>A model file of the lines (fields split by |) after the base tables.</summary>
    Public Function WriteModel(ParamArray lines As String()) As String
        Dim path = IO.Path.GetTempFileName()
        IO.File.WriteAllLines(path, Base.Concat(lines).Select(Function(line) line.Replace("|", vbTab)))
        Return path
    End Function

    ''' <summary>Opens the model in the add-on's model view and imports the add-on's template, which populates the material table.</summary>
    Public Function Populate(ParamArray lines As String()) As ModelViewSeltaDex
        SyncLock TemplateLock
            If TemplateEngine.Modules.Count = 0 Then TemplateEngine.Modules.AddRange({New ToolAddMaterialTable, New ToolPopulateMaterialTable})
        End SyncLock
        Dim view As New ModelViewSeltaDex
        view.LoadModel(Model.Load(WriteModel(lines)))
        TemplateEngine.ApplyTemplateFromFile(view, IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Add-on Templates", "SeltaDex.template"))
        Return view
    End Function

    ''' <summary>The material rows that the row with that id uses.</summary>
    Public Function MaterialRows(view As ModelViewSeltaDex, usedBy As String) As List(Of Row)
        Return view.Model.Tables("SELTATOR:MAT").Rows.Where(Function(row) Cell(row, "USEDBY") = usedBy).ToList()
    End Function

    ''' <summary>The text of a material row's cell, by the column key after SELTATOR:MAT:; Nothing when empty.</summary>
    Public Function Cell(row As Row, key As String) As String
        Return row.Cells($"SELTATOR:MAT:{key}").Value?.ToString()
    End Function

    ''' <summary>The one material row of an element: its material, class and the given cells.</summary>
    Public Function Describe(view As ModelViewSeltaDex, usedBy As String, ParamArray keys As String()) As String
        Return String.Join(" / ", MaterialRows(view, usedBy).Select(Function(row) String.Join(",", keys.Select(Function(key) Cell(row, key)))))
    End Function

End Module
