' Stand-in for SpreadsheetGear, the commercial workbook library, which no registry serves: only the
' members that the library calls, handing the real work on to EPPlus 4.5.3.3. Rows and columns are
' numbered from 0, as in SpreadsheetGear; EPPlus counts from 1.
Imports OfficeOpenXml

Namespace SpreadsheetGear
    Public Enum FileFormat
        OpenXMLWorkbook
    End Enum
    Public Enum HAlign
        Left = 1
        Center = 2
        Right = 4
    End Enum
    Public Enum VAlign
        Center = 1
    End Enum
    Public Enum LineStyle
        None
        Continuous
    End Enum
    ''' <summary>Each edge's place among the four that IBorders holds.</summary>
    Public Enum BordersIndex
        EdgeTop = 1
        EdgeBottom = 3
    End Enum

    Public Class Factory
        ''' <summary>A new workbook with one sheet, "Sheet1".</summary>
        Public Shared Function GetWorkbook() As IWorkbook
            Dim wb As New IWorkbook
            wb.Worksheets.Add()
            Return wb
        End Function
    End Class

    Public Class IWorkbook
        Friend ReadOnly Package As New ExcelPackage
        Public ReadOnly Property Worksheets As New IWorksheets(Me)

        ''' <summary>
        ''' The format argument is ignored. EPPlus always saves an Open XML workbook, which is also
        ''' what SpreadsheetGear writes for OpenXMLWorkbook.
        ''' </summary>
        Public Sub SaveAs(fileName As String, format As FileFormat)
            Package.SaveAs(New IO.FileInfo(fileName))
        End Sub
    End Class

    Public Class IWorksheets
        Private ReadOnly _workbook As IWorkbook
        Friend Sub New(workbook As IWorkbook)
            _workbook = workbook
        End Sub
        Private ReadOnly Property Fogli As ExcelWorksheets
            Get
                Return _workbook.Package.Workbook.Worksheets
            End Get
        End Property
        Public ReadOnly Property Count As Integer
            Get
                Return Fogli.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As IWorksheet
            Get
                Return New IWorksheet(Fogli.ElementAt(index))
            End Get
        End Property
        Public Function Add() As IWorksheet
            Return New IWorksheet(Fogli.Add("Sheet" & (Count + 1)))
        End Function
    End Class

    Public Class IWorksheet
        Private ReadOnly _foglio As ExcelWorksheet
        Friend Sub New(foglio As ExcelWorksheet)
            _foglio = foglio
        End Sub
        Public Property Name As String
            Get
                Return _foglio.Name
            End Get
            Set(value As String)
                _foglio.Name = value
            End Set
        End Property
        Public ReadOnly Property Cells(row As Integer, column As Integer) As IRange
            Get
                Return New IRange(_foglio.Cells(row + 1, column + 1))
            End Get
        End Property
        ''' <summary>From the first to the last cell that holds a value or a format.</summary>
        Public ReadOnly Property UsedRange As IRange
            Get
                Return New IRange(_foglio.Cells(If(_foglio.Dimension Is Nothing, "A1", _foglio.Dimension.Address)))
            End Get
        End Property
    End Class

    Public Class IRange
        Private ReadOnly _celle As ExcelRange
        Private ReadOnly _righe As Boolean
        Friend Sub New(celle As ExcelRange, Optional righe As Boolean = False)
            _celle = celle
            _righe = righe
        End Sub
        Public WriteOnly Property Value As Object
            Set(value As Object)
                _celle.Value = If(value Is DBNull.Value, Nothing, value)
            End Set
        End Property
        Public ReadOnly Property EntireColumn As IRange
            Get
                Return New IRange(_celle.Worksheet.Cells(1, _celle.Start.Column, ExcelPackage.MaxRows, _celle.End.Column))
            End Get
        End Property
        Public WriteOnly Property ColumnWidth As Double
            Set(value As Double)
                For c As Integer = _celle.Start.Column To _celle.End.Column
                    _celle.Worksheet.Column(c).Width = value
                Next
            End Set
        End Property
        Public ReadOnly Property Columns As IRange
            Get
                Return New IRange(_celle)
            End Get
        End Property
        Public ReadOnly Property Rows As IRange
            Get
                Return New IRange(_celle, True)
            End Get
        End Property
        ''' <summary>
        ''' Columns: width to the widest value. Rows: height to the most lines a cell wraps to, at
        ''' 15 points a line.
        ''' </summary>
        Public Sub AutoFit()
            If Not _righe Then
                _celle.AutoFitColumns()
                Return
            End If
            ' Row heights here are only estimated, unlike SpreadsheetGear, which measures the text
            ' in the cells' fonts. Each row gets 15 points per line. A wrapped cell counts one
            ' line for each LF-separated piece, plus one more for each full column width of
            ' characters in that piece. Cells without wrapping count as one line. Example: width
            ' 80 and a 200-character piece give 1 + 200 \ 80 = 3 lines, so the row is 45 points.
            For r As Integer = _celle.Start.Row To _celle.End.Row
                Dim righe As Integer = 1
                For c As Integer = _celle.Start.Column To _celle.End.Column
                    Dim cella As ExcelRange = _celle.Worksheet.Cells(r, c)
                    If cella.Style.WrapText Then
                        Dim larghezza As Integer = Math.Max(1, CInt(_celle.Worksheet.Column(c).Width))
                        righe = Math.Max(righe, cella.Text.Split(ChrW(10)).Sum(Function(l) 1 + l.Length \ larghezza))
                    End If
                Next
                _celle.Worksheet.Row(r).Height = 15 * righe
            Next
        End Sub

        Public WriteOnly Property HorizontalAlignment As HAlign
            Set(value As HAlign)
                _celle.Style.HorizontalAlignment = value
            End Set
        End Property
        Public WriteOnly Property VerticalAlignment As VAlign
            Set(value As VAlign)
                _celle.Style.VerticalAlignment = value
            End Set
        End Property
        Public WriteOnly Property WrapText As Boolean
            Set(value As Boolean)
                _celle.Style.WrapText = value
            End Set
        End Property
        Public WriteOnly Property NumberFormat As String
            Set(value As String)
                _celle.Style.Numberformat.Format = value
            End Set
        End Property
        Public ReadOnly Property Font As IFont
            Get
                Return New IFont(_celle.Style.Font)
            End Get
        End Property
        Public ReadOnly Property Interior As IInterior
            Get
                Return New IInterior(_celle.Style.Fill)
            End Get
        End Property
        Public ReadOnly Property Borders As IBorders
            Get
                With _celle.Style.Border
                    Return New IBorders(.Left, .Top, .Right, .Bottom)
                End With
            End Get
        End Property
    End Class

    Public Class IFont
        Private ReadOnly _font As Style.ExcelFont
        Friend Sub New(font As Style.ExcelFont)
            _font = font
        End Sub
        Public WriteOnly Property Bold As Boolean
            Set(value As Boolean)
                _font.Bold = value
            End Set
        End Property
        Public WriteOnly Property Color As System.Drawing.Color
            Set(value As System.Drawing.Color)
                _font.Color.SetColor(value)
            End Set
        End Property
    End Class

    Public Class IInterior
        Private ReadOnly _fill As Style.ExcelFill
        Friend Sub New(fill As Style.ExcelFill)
            _fill = fill
        End Sub
        Public WriteOnly Property Color As System.Drawing.Color
            Set(value As System.Drawing.Color)
                _fill.PatternType = Style.ExcelFillStyle.Solid
                _fill.BackgroundColor.SetColor(value)
            End Set
        End Property
    End Class

    ''' <summary>All four edges of a range, or the one edge that Item picks.</summary>
    Public Class IBorders
        Private ReadOnly _bordi As Style.ExcelBorderItem()
        Friend Sub New(ParamArray bordi As Style.ExcelBorderItem())
            _bordi = bordi
        End Sub
        Default Public ReadOnly Property Item(index As BordersIndex) As IBorders
            Get
                Return New IBorders(_bordi(index))
            End Get
        End Property
        Public WriteOnly Property LineStyle As LineStyle
            Set(value As LineStyle)
                For Each bordo As Style.ExcelBorderItem In _bordi
                    bordo.Style = If(value = SpreadsheetGear.LineStyle.Continuous, Style.ExcelBorderStyle.Thin, Style.ExcelBorderStyle.None)
                Next
            End Set
        End Property
    End Class
End Namespace
