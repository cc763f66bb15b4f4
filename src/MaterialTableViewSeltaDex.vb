' Table editor that wraps each model column and row in a plain ColumnView or RowView bound to this
' editor. It shows every column and row because both filters return True.
Imports Datacubist.simplebim.Developer.Core
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModel
Imports Datacubist.simplebim.Developer.Core.DataCube.DataModelView
Imports Datacubist.simplebim.Editor.Desktop.Modules.Basic

Public Class MaterialTableViewSeltaDex
    Inherits TableViewEditor

    Public Sub New(model As ModelView, modelTable As Table)
        MyBase.New(model, modelTable)
    End Sub

    ''' <summary>
    ''' No subclass of ColumnView is used, so columns behave exactly as the base editor defines
    ''' them.
    ''' </summary>
    Protected Overrides Function GetNewColumn(modelColumn As ColumnBase) As ColumnView
        Return New ColumnView(Me, modelColumn)
    End Function

    Protected Overrides Function GetNewRow(modelRow As Row) As RowView
        Return New RowView(Me, modelRow)
    End Function

    Protected Overrides Function ColumnFilter(item As ColumnView) As Boolean
        Return True
    End Function

    Protected Overrides Function RowFilter(item As RowView) As Boolean
        Return True
    End Function

End Class
