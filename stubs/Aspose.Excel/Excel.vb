' Stand-in for the paid Aspose.Excel library, which can't be had here: only the members that
' ezWebReports calls, writing real Excel 97-2000 (.xls) files through NPOI (Apache-2.0).

Public Enum FileFormatType
    Excel2000
End Enum

Public Enum TextAlignmentType
    Left
    Center
    Right
    Top
End Enum

Public Enum BackgroundType
    None
    Solid
End Enum

Public Class Excel
    Private ReadOnly Book As New HSSFWorkbook()
    Private ReadOnly Sheets As New List(Of Worksheet)
    Public ReadOnly Property Styles As New Styles

    ' The licence file and the page are taken and not read: this stand-in has no licence.
    Public Sub New(ByVal LicenseFile As String, ByVal Page As System.Web.UI.Page)
    End Sub

    Public ReadOnly Property Worksheets(ByVal Index As Short) As Worksheet
        Get
            While Sheets.Count <= Index
                Sheets.Add(New Worksheet(Book.CreateSheet("Sheet" & (Sheets.Count + 1))))
            End While
            Return Sheets(Index)
        End Get
    End Property

    Public Sub Save(ByVal FileName As String, ByVal Format As FileFormatType)
        Dim Made As New Dictionary(Of Style, ICellStyle)
        For Each Sheet As Worksheet In Sheets
            Sheet.Cells.Write(Book, Made)
        Next
        Using Output As New IO.FileStream(FileName, IO.FileMode.Create)
            Book.Write(Output)
        End Using
    End Sub
End Class

Public Class Worksheet
    Public ReadOnly Property Cells As Cells

    Friend Sub New(ByVal Sheet As ISheet)
        Cells = New Cells(Sheet)
    End Sub
End Class

Public Class Range
End Class

Public Class Cells
    Private ReadOnly Sheet As ISheet
    Private ReadOnly Used As New Dictionary(Of ICell, Cell)

    Friend Sub New(ByVal Sheet As ISheet)
        Me.Sheet = Sheet
    End Sub

    Default Public ReadOnly Property Item(ByVal Row As Integer, ByVal Column As Integer) As Cell
        Get
            Dim Target As ICell = GetRow(Row).GetCell(Column, MissingCellPolicy.CREATE_NULL_AS_BLANK)
            If Not Used.ContainsKey(Target) Then Used(Target) = New Cell(Target)
            Return Used(Target)
        End Get
    End Property

    Public Sub SetColumnWidth(ByVal Column As Integer, ByVal Width As Double)
        Sheet.SetColumnWidth(Column, CInt(Math.Min(255, Width) * 256))
    End Sub

    Public Sub SetRowHeight(ByVal Row As Integer, ByVal Height As Double)
        GetRow(Row).HeightInPoints = CSng(Height)
    End Sub

    Private Function GetRow(ByVal Row As Integer) As IRow
        Return If(Sheet.GetRow(Row), Sheet.CreateRow(Row))
    End Function

    ' Styles are turned into the workbook's cell styles when the file is saved, as they stand then.
    Friend Sub Write(ByVal Book As HSSFWorkbook, ByVal Made As Dictionary(Of Style, ICellStyle))
        For Each Pair As KeyValuePair(Of ICell, Cell) In Used
            If Pair.Value.Style Is Nothing Then Continue For
            If Not Made.ContainsKey(Pair.Value.Style) Then Made(Pair.Value.Style) = Pair.Value.Style.Make(Book)
            Pair.Key.CellStyle = Made(Pair.Value.Style)
        Next
    End Sub
End Class

Public Class Cell
    Private ReadOnly Target As ICell
    Public Property Style As Style

    Friend Sub New(ByVal Target As ICell)
        Me.Target = Target
    End Sub

    ''' <summary>
    ''' Booleans and dates are written as their text, unlike Aspose.Excel, whose PutValue stores a
    ''' boolean or a date as a boolean or date value in the cell.
    ''' </summary>
    Public Sub PutValue(ByVal Value As Object)
        If Value Is Nothing OrElse IsDBNull(Value) Then
            Target.SetBlank()
        ElseIf TypeOf Value Is String OrElse TypeOf Value Is Char OrElse TypeOf Value Is Boolean OrElse TypeOf Value Is Date Then
            Target.SetCellValue(CStr(Value))
        Else
            Target.SetCellValue(Convert.ToDouble(Value))
        End If
    End Sub
End Class

Public Class Styles
    Private ReadOnly Items As New List(Of Style)

    Public Function Add() As Integer
        Items.Add(New Style)
        Return Items.Count - 1
    End Function

    Default Public ReadOnly Property Item(ByVal Index As Integer) As Style
        Get
            Return Items(Index)
        End Get
    End Property
End Class

Public Class Font
    Public Property Name As String = "Arial"
    Public Property Size As Integer = 10
    Public Property Color As System.Drawing.Color = System.Drawing.Color.Black
    Public Property IsBold As Boolean
    Public Property IsItalic As Boolean
End Class

Public Class Style
    Public Property Name As String
    Public ReadOnly Property Font As New Font
    Public Property HorizontalAlignment As TextAlignmentType = TextAlignmentType.Left
    Public Property VerticalAlignment As TextAlignmentType = TextAlignmentType.Top
    Public Property Pattern As BackgroundType = BackgroundType.None
    Public Property ForegroundColor As System.Drawing.Color = System.Drawing.Color.Empty
    Public Property IsTextWrapped As Boolean
    Public Property Number As Integer
    Public Property Custom As String

    Friend Function Make(ByVal Book As HSSFWorkbook) As ICellStyle
        Dim Made As ICellStyle = Book.CreateCellStyle()
        Dim MadeFont As IFont = Book.CreateFont()
        MadeFont.FontName = Font.Name
        MadeFont.FontHeightInPoints = Font.Size
        MadeFont.Color = ColorIndex(Book, Font.Color)
        MadeFont.IsBold = Font.IsBold
        MadeFont.IsItalic = Font.IsItalic
        Made.SetFont(MadeFont)
        Select Case HorizontalAlignment
            Case TextAlignmentType.Center : Made.Alignment = NPOI.SS.UserModel.HorizontalAlignment.Center
            Case TextAlignmentType.Right : Made.Alignment = NPOI.SS.UserModel.HorizontalAlignment.Right
            Case Else : Made.Alignment = NPOI.SS.UserModel.HorizontalAlignment.Left
        End Select
        Select Case VerticalAlignment
            Case TextAlignmentType.Center : Made.VerticalAlignment = NPOI.SS.UserModel.VerticalAlignment.Center
            Case TextAlignmentType.Top : Made.VerticalAlignment = NPOI.SS.UserModel.VerticalAlignment.Top
            Case Else : Made.VerticalAlignment = NPOI.SS.UserModel.VerticalAlignment.Bottom
        End Select
        ' Pattern is never read here: a solid fill is written whenever ForegroundColor is set. In
        ' Aspose.Excel, by contrast, the foreground colour shows only once Pattern is made solid.
        If Not ForegroundColor.IsEmpty Then
            Made.FillForegroundColor = ColorIndex(Book, ForegroundColor)
            Made.FillPattern = FillPattern.SolidForeground
        End If
        Made.WrapText = IsTextWrapped
        If Custom <> "" Then
            Made.DataFormat = Book.CreateDataFormat().GetFormat(Custom)
        ElseIf Number <> 0 Then
            Made.DataFormat = CShort(Number)
        End If
        Return Made
    End Function

    Private Shared Function ColorIndex(ByVal Book As HSSFWorkbook, ByVal Color As System.Drawing.Color) As Short
        Return Book.GetCustomPalette().FindSimilarColor(Color.R, Color.G, Color.B).Indexed
    End Function
End Class
