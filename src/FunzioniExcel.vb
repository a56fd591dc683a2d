''' <summary>
''' Cell formatting and opening of the finished workbook, shared by the exporter.
''' </summary>
Public Class FunzioniExcel
    ''' <summary>
    ''' Applies one format to the cell; several formats are applied by calling it once for each code.
    ''' </summary>
    Public Sub FormatCell(ByVal cell As SpreadsheetGear.IRange, ByVal code As ExcelEnum.tFormat)
        Select Case code
            Case ExcelEnum.tFormat.AlineamentoVerticale_Centrato
                cell.VerticalAlignment = SpreadsheetGear.VAlign.Center
            Case ExcelEnum.tFormat.Font_Bold
                cell.Font.Bold = True
            Case ExcelEnum.tFormat.Format_Text
                cell.NumberFormat = "@"
            Case ExcelEnum.tFormat.ACapoAutomatico
                cell.WrapText = True
            Case ExcelEnum.tFormat.AlineamentoOrizzontale_Sinistra
                cell.HorizontalAlignment = SpreadsheetGear.HAlign.Left
            Case ExcelEnum.tFormat.AlineamentoOrizzontale_Centrato
                cell.HorizontalAlignment = SpreadsheetGear.HAlign.Center
            Case ExcelEnum.tFormat.AlineamentoOrizzontale_Destra
                cell.HorizontalAlignment = SpreadsheetGear.HAlign.Right
            Case ExcelEnum.tFormat.Format_Bordato
                cell.Borders.LineStyle = SpreadsheetGear.LineStyle.Continuous
            Case ExcelEnum.tFormat.Format_BordatoGrigio
                ' Header cells: the same border on a light grey fill.
                cell.Borders.LineStyle = SpreadsheetGear.LineStyle.Continuous
                cell.Interior.Color = Drawing.Color.LightGray
            Case ExcelEnum.tFormat.Color_Rosso
                cell.Font.Color = Drawing.Color.Red
            Case ExcelEnum.tFormat.Color_Verde
                cell.Font.Color = Drawing.Color.Green
            Case ExcelEnum.tFormat.Linea_Alto
                cell.Borders(SpreadsheetGear.BordersIndex.EdgeTop).LineStyle = SpreadsheetGear.LineStyle.Continuous
            Case ExcelEnum.tFormat.Linea_Basso
                cell.Borders(SpreadsheetGear.BordersIndex.EdgeBottom).LineStyle = SpreadsheetGear.LineStyle.Continuous
        End Select
    End Sub

    ''' <summary>
    ''' Saves the workbook as a new .xlsx file in the user's temp folder and opens it in the
    ''' spreadsheet program. Errors are left to the caller.
    ''' </summary>
    Public Sub ShowWorkbook(ByVal workbook As SpreadsheetGear.IWorkbook, ByVal settings As Configurazioni.ConfigurazioniSoftware)
        Dim NomeFile As String = IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString & ".xlsx")
        workbook.SaveAs(NomeFile, SpreadsheetGear.FileFormat.OpenXMLWorkbook)
        Process.Start("excel", """" & NomeFile & """")
    End Sub
End Class
