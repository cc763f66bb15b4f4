' Stand-in for the Excel library Infragistics.Documents.Excel: the members the add-on calls,
' handing on to NPOI's HSSF, so that a saved workbook is a real Excel 97-2003 .xls file.
Imports System.IO
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util

Namespace Infragistics.Documents.Excel

    Public Enum WorkbookFormat
        Excel97To2003
    End Enum

    Public Class Workbook
        Private ReadOnly _workbook As HSSFWorkbook

        ''' <summary>
        ''' The format argument is ignored here, and the workbook is always an HSSF (.xls) one,
        ''' unlike Infragistics, which creates the workbook in the format passed.
        ''' </summary>
        Public Sub New(format As WorkbookFormat)
            Me.New(New HSSFWorkbook())
        End Sub

        Private Sub New(workbook As HSSFWorkbook)
            _workbook = workbook
            Worksheets = New WorksheetCollection(workbook)
        End Sub

        Public ReadOnly Property Worksheets As WorksheetCollection

        Public Sub Save(fileName As String, options As Object)
            Using stream = File.Create(fileName)
                _workbook.Write(stream)
            End Using
        End Sub

        Public Shared Function Load(fileName As String, options As Object) As Workbook
            Using stream = File.OpenRead(fileName)
                Return New Workbook(New HSSFWorkbook(stream))
            End Using
        End Function
    End Class

    Public Class WorksheetCollection
        Private ReadOnly _workbook As HSSFWorkbook

        Friend Sub New(workbook As HSSFWorkbook)
            _workbook = workbook
        End Sub

        Public Function Add(name As String) As Worksheet
            Return New Worksheet(_workbook.CreateSheet(name))
        End Function

        Default Public ReadOnly Property Item(index As Integer) As Worksheet
            Get
                Return New Worksheet(_workbook.GetSheetAt(index))
            End Get
        End Property
    End Class

    Public Class Worksheet
        Private ReadOnly _sheet As ISheet

        Friend Sub New(sheet As ISheet)
            _sheet = sheet
            Rows = New WorksheetRowCollection(sheet)
        End Sub

        Public ReadOnly Property Rows As WorksheetRowCollection

        ''' <summary>The cell at an address such as "B1".</summary>
        Public Function GetCell(address As String) As WorksheetCell
            Dim reference As New CellReference(address)
            Return Rows(reference.Row).Cells(reference.Col)
        End Function
    End Class

    Public Class WorksheetRowCollection
        Private ReadOnly _sheet As ISheet

        Friend Sub New(sheet As ISheet)
            _sheet = sheet
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As WorksheetRow
            Get
                Return New WorksheetRow(_sheet, index)
            End Get
        End Property
    End Class

    Public Class WorksheetRow
        Friend Sub New(sheet As ISheet, index As Integer)
            Cells = New WorksheetCellCollection(sheet, index)
        End Sub

        Public ReadOnly Property Cells As WorksheetCellCollection
    End Class

    Public Class WorksheetCellCollection
        Private ReadOnly _sheet As ISheet
        Private ReadOnly _row As Integer

        Friend Sub New(sheet As ISheet, row As Integer)
            _sheet = sheet
            _row = row
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As WorksheetCell
            Get
                Return New WorksheetCell(_sheet, _row, index)
            End Get
        End Property
    End Class

    ''' <summary>A cell's value: Nothing when empty, else a String, a Double or a Boolean.</summary>
    Public Class WorksheetCell
        Private ReadOnly _sheet As ISheet
        Private ReadOnly _row As Integer
        Private ReadOnly _column As Integer

        Friend Sub New(sheet As ISheet, row As Integer, column As Integer)
            _sheet = sheet
            _row = row
            _column = column
        End Sub

        Public Property Value As Object
            Get
                Dim cell = _sheet.GetRow(_row)?.GetCell(_column)
                If cell Is Nothing Then Return Nothing
                Select Case cell.CellType
                    Case CellType.String : Return cell.StringCellValue
                    Case CellType.Numeric : Return cell.NumericCellValue
                    Case CellType.Boolean : Return cell.BooleanCellValue
                    Case Else : Return Nothing
                End Select
            End Get
            Set(value As Object)
                Dim row = If(_sheet.GetRow(_row), _sheet.CreateRow(_row))
                Dim cell = If(row.GetCell(_column), row.CreateCell(_column))
                Select Case True
                    Case value Is Nothing : cell.SetBlank()
                    Case TypeOf value Is String : cell.SetCellValue(CStr(value))
                    Case TypeOf value Is Boolean : cell.SetCellValue(CBool(value))
                    Case Else : cell.SetCellValue(Convert.ToDouble(value))
                End Select
            End Set
        End Property
    End Class

End Namespace
