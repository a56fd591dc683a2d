' Tests a grid-to-spreadsheet export: a dialog that drives it, an exporter that writes the grid's
' splits, columns and rows into worksheets, and helpers that format cells and save and open a
' workbook. The helpers build a DataTable and wrap it in a grid whose column captions carry a "T_"
' prefix. Each export is found by listing the temp folder's .xlsx files before and after the
' action and then reading the new file back. That folder listing, the PATH change and the UI
' culture are all process-wide, so the assembly attribute runs the tests one at a time.
Imports OfficeOpenXml
Imports Configurazioni

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ExportTests
    ''' <summary>
    ''' Shared settings object handed to every dialog and exporter built here.
    ''' </summary>
    Private ReadOnly Impostazioni As New ConfigurazioniSoftware

    ''' <summary>A grid on the table's DefaultView, one column per table column.</summary>
    Private Shared Function Griglia(tabella As DataTable) As MyDataGrid
        ' The "T_" prefix makes header cells distinguishable from field names in the assertions.
        Dim g As New MyDataGrid With {.DataSource = tabella.DefaultView}
        For Each c As DataColumn In tabella.Columns
            g.Columns.Add(New MyDataGridTextColumn With {.DataField = c.ColumnName, .Caption = "T_" & c.ColumnName})
        Next
        Return g
    End Function

    ''' <summary>
    ''' Columns keep the given order, which is the left-to-right order they get in the sheet.
    ''' </summary>
    Private Shared Function Tabella(ParamArray colonne() As DataColumn) As DataTable
        Dim t As New DataTable
        t.Columns.AddRange(colonne)
        Return t
    End Function

    ''' <summary>Runs the action and returns the sheets of the one workbook that it saved in the temp folder.</summary>
    Private Shared Function Esporta(azione As Action) As ExcelWorksheets
        ' Snapshot of existing files; the Single below throws, failing the test, when the action
        ' saved no workbook or more than one appeared meanwhile.
        Dim prima As String() = IO.Directory.GetFiles(IO.Path.GetTempPath, "*.xlsx")
        azione()
        Dim nuovo As String = IO.Directory.GetFiles(IO.Path.GetTempPath, "*.xlsx").Except(prima).Single
        Return New ExcelPackage(New IO.FileInfo(nuovo)).Workbook.Worksheets
    End Function

    Private Function Dialogo(griglia As MyDataGrid) As Excel.ExportGrid
        Dim d As New Excel.ExportGrid With {.ConfigurazioniSoftware = Impostazioni, .GridToExport = griglia,
            .TextForm = "Esporta in Excel", .TextOK = "Esporta", .TextAnnulla = "Annulla"}
        ' Shown non-modally so the test keeps control and can inspect controls and click buttons.
        d.Show()
        Return d
    End Function

    Private Shared Function Pulsante(d As Form, testo As String) As Button
        ' Throws unless exactly one button carries that text.
        Return d.Controls.OfType(Of MyButton).Single(Function(b) b.Text = testo)
    End Function

    ''' <summary>
    ''' Two rows, so a progress bar sized on the row count ends at 2.
    ''' </summary>
    Private Shared Function DueRighe() As DataTable
        Dim t As DataTable = Tabella(New DataColumn("Nome", GetType(String)))
        t.Rows.Add("a")
        t.Rows.Add("b")
        Return t
    End Function

    <Fact>
    Public Sub Dialogo_DisponeBarraEPulsantiConLeDidascalie()
        Using d As Excel.ExportGrid = Dialogo(Griglia(DueRighe))
            Dim barra As MyProgressBar = d.Controls.OfType(Of MyProgressBar).Single
            ' The bar runs from 10 to 510 inside a 530-wide form, and its Maximum equals the two
            ' rows.
            Assert.Equal({10, 20, 500, 2}, {barra.Left, barra.Top, barra.Width, barra.Maximum})
            Assert.Equal(435, Pulsante(d, "Annulla").Left)
            ' Esporta sits 105 pixels left of Annulla.
            Assert.Equal(330, Pulsante(d, "Esporta").Left)
            Assert.Equal(530, d.Width)
            Assert.Equal("Esporta in Excel", d.Text)
        End Using
    End Sub

    <Fact>
    Public Sub Annulla_ChiudeSenzaEsportare()
        ' Only the count matters: cancelling must add no workbook.
        Dim prima As Integer = IO.Directory.GetFiles(IO.Path.GetTempPath, "*.xlsx").Length
        Dim d As Excel.ExportGrid = Dialogo(Griglia(DueRighe))
        Pulsante(d, "Annulla").PerformClick()
        Assert.True(d.IsDisposed)
        Assert.Equal(prima, IO.Directory.GetFiles(IO.Path.GetTempPath, "*.xlsx").Length)
    End Sub

    <Fact>
    Public Sub Esporta_ScriveLeRigheEChiudeIlDialogo()
        Dim d As Excel.ExportGrid = Dialogo(Griglia(DueRighe))
        ' The click exports synchronously, since the file is looked for as soon as it returns.
        Dim foglio As ExcelWorksheet = Esporta(Sub() Pulsante(d, "Esporta").PerformClick())(1)
        Assert.Equal({"T_Nome", "a", "b"}, {foglio.Cells("A1").Text, foglio.Cells("A2").Text, foglio.Cells("A3").Text})
        ' One column and header plus two rows: nothing is written past A3.
        Assert.Equal("A1:A3", foglio.Dimension.Address)
        Assert.True(d.IsDisposed)
    End Sub

    <Fact>
    Public Sub EsportazioneStart_ScriveOgniTipoDiColonnaESaltaLeNascoste()
        Dim t As DataTable = Tabella(New DataColumn("Testo", GetType(String)), New DataColumn("Numero", GetType(Double)),
            New DataColumn("Intero", GetType(Integer)), New DataColumn("Data", GetType(DateTime)), New DataColumn("Flag", GetType(Boolean)),
            New DataColumn("Nascosta", GetType(String)))
        Dim giorno As New DateTime(2026, 3, 15, 10, 30, 0)
        ' Written with the platform line break but expected back with only LF, so any CR must be
        ' dropped.
        t.Rows.Add("uno" & Environment.NewLine & "due", 1.5, 7, giorno, True, "n")
        ' A 101-character text with no line break still wraps (A3), while the short text in row 4
        ' does not.
        t.Rows.Add(New String("a"c, 101), DBNull.Value, DBNull.Value, DBNull.Value, False, "n")
        t.Rows.Add("breve", 2.0, 3, giorno, DBNull.Value, "n")
        Dim g As MyDataGrid = Griglia(t)
        ' Index 5 is "Nascosta"; hiding it and adding a column with no DataField must both leave
        ' the sheet at five columns.
        CType(g.Columns(5), MyDataGridTextColumn).Visibile = False
        g.Columns.Add(New MyDataGridTextColumn With {.Caption = "Senza campo"})
        Dim esp As New Excel.ExportToExcel With {.ConfigurazioniSoftware = Impostazioni, .GridToExport = g}
        ' "nascosta" starts True and is ANDed at each progress event, so it stays True only if the
        ' grid was hidden every time.
        Dim avanzamenti As Integer, fine As Integer, nascosta As Boolean = True
        AddHandler esp.ContinuaElaborazione, Sub()
                                                 avanzamenti += 1
                                                 nascosta = nascosta And Not g.Visible
                                             End Sub
        AddHandler esp.ElaborazioneTerminata, Sub() fine += 1

        ' The sheet is fetched by its name "1".
        Dim foglio As ExcelWorksheet = Esporta(AddressOf esp.EsportazioneStart)("1")
        Assert.Equal("A1:E4", foglio.Dimension.Address)
        Assert.Equal({"T_Testo", "T_Numero", "T_Intero", "T_Data", "T_Flag"}, foglio.Cells("A1:E1").Select(Function(c) c.Text))
        ' The integer 7 reads back as the Double 7.0, and the date as its short-date text in the
        ' current culture.
        Assert.Equal({"uno" & vbLf & "due", 1.5, 7.0, giorno.ToString("d"), "X"}, foglio.Cells("A2:E2").Select(Function(c) c.Value))
        ' Empty numeric and date values leave empty cells; False becomes "-".
        Assert.Equal({New String("a"c, 101), Nothing, Nothing, Nothing, "-"}, foglio.Cells("A3:E3").Select(Function(c) c.Value))
        ' An empty Boolean also shows "-".
        Assert.Equal("-", foglio.Cells("E4").Value)
        Assert.Equal({True, True, False}, foglio.Cells("A2:A4").Select(Function(c) c.Style.WrapText))
        Assert.Equal("@", foglio.Cells("A4").Style.Numberformat.Format)
        Assert.Equal(80, foglio.Column(1).Width)
        Assert.Equal(Style.ExcelHorizontalAlignment.Right, foglio.Cells("C3").Style.HorizontalAlignment)
        Assert.Equal(Style.ExcelBorderStyle.Thin, foglio.Cells("C3").Style.Border.Bottom.Style)
        ' Three data rows produce two progress events and a single end event.
        Assert.Equal({2, 1}, {avanzamenti, fine})
        Assert.True(nascosta)
        ' The grid is made visible again after the export.
        Assert.True(g.Visible)
    End Sub

    <Fact>
    Public Sub EsportazioneStart_MetteLeDidascalieDegliSplitESaltaGruppiEPiedi()
        Dim t As DataTable = DueRighe()
        t.Rows.Add("c")
        Dim g As MyDataGrid = Griglia(t)
        ' A second split with its own caption, holding a numeric column bound to the same string
        ' field.
        g.Splits.Add(New C1.Win.C1TrueDBGrid.Split(g) With {.Caption = "Secondo"})
        g.Columns.Add(New MyDataGridNumericColumn With {.DataField = "Nome", .Caption = "Copia", .Split = 1})
        ' Edits below go to the list object that split 0 returned, reshaping the rows the exporter
        ' walks.
        Dim righe As List(Of C1.Win.C1TrueDBGrid.SplitRow) = g.Splits(0).Rows
        ' The first two rows move into a collapsed group row, and a footer row is added at the
        ' end.
        Dim gruppo As New C1.Win.C1TrueDBGrid.SplitRow With {.RowType = C1.Win.C1TrueDBGrid.RowTypeEnum.CollapsedGroupRow}
        gruppo.GroupRows.AddRange(righe.GetRange(0, 2))
        righe.RemoveRange(0, 2)
        righe.Insert(0, gruppo)
        righe.Add(New C1.Win.C1TrueDBGrid.SplitRow With {.RowType = C1.Win.C1TrueDBGrid.RowTypeEnum.FooterRow})
        Dim esp As New Excel.ExportToExcel With {.ConfigurazioniSoftware = Impostazioni, .GridToExport = g}

        Dim foglio As ExcelWorksheet = Esporta(AddressOf esp.EsportazioneStart)(1)
        ' Row 1 holds split captions (the first split has none), row 2 column captions, then a, b,
        ' c once each; no line appears for the group or footer row.
        Assert.Equal(New Object(,) {{Nothing, "Secondo"}, {"T_Nome", "Copia"}, {"a", "a"}, {"b", "b"}, {"c", "c"}, {Nothing, Nothing}}, foglio.Cells("A1:B6").Value)
    End Sub

    <Fact>
    Public Sub EsportazioneStart_ApreUnNuovoFoglioDopoLaRiga65535()
        Dim t As DataTable = Tabella(New DataColumn("N", GetType(Integer)))
        ' 65536 rows: one more than the first sheet takes below its header.
        For i As Integer = 1 To 65536
            t.Rows.Add(i)
        Next
        Dim esp As New Excel.ExportToExcel With {.ConfigurazioniSoftware = Impostazioni, .GridToExport = Griglia(t)}

        Dim fogli As ExcelWorksheets = Esporta(AddressOf esp.EsportazioneStart)
        Assert.Equal({"1", "2"}, fogli.Select(Function(f) f.Name))
        ' Sheet 1 ends with value 65535 in row 65536; sheet 2 repeats the header and holds the
        ' last row.
        Assert.Equal({"T_N", "65535", "T_N", "65536"}, {fogli(1).Cells("A1").Text, fogli(1).Cells("A65536").Text, fogli(2).Cells("A1").Text, fogli(2).Cells("A2").Text})
    End Sub

    <Fact>
    Public Sub EsportazioneStart_InErroreMostraIlMessaggioERiportaLaGriglia()
        ' Italian UI culture makes the warning's title "Attenzione".
        Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo("it-IT")
        Dim g As MyDataGrid = Griglia(DueRighe)
        ' A column bound to a field the table lacks makes the export fail.
        g.Columns.Add(New MyDataGridTextColumn With {.DataField = "Manca"})
        Dim esp As New Excel.ExportToExcel With {.ConfigurazioniSoftware = Impostazioni, .GridToExport = g}
        Dim fine As Integer, titoli As New List(Of String)
        AddHandler esp.ElaborazioneTerminata, Sub() fine += 1
        ' The export blocks on a modal message box; this timer ticks on that box's message loop
        ' and closes every open form, recording titles.
        Using chiudi As New Timer With {.Interval = 200}
            AddHandler chiudi.Tick, Sub()
                                        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
                                            titoli.Add(f.Text)
                                            f.Close()
                                        Next
                                    End Sub
            chiudi.Start()
            esp.EsportazioneStart()
        End Using
        ' Exactly one form, the warning, was open during the export.
        Assert.Equal({"Attenzione"}, titoli)
        ' The end event fires even when the export fails.
        Assert.Equal(1, fine)
        Assert.True(g.Visible)
    End Sub

    <Fact>
    Public Sub FormatCell_ApplicaOgniCodice()
        Dim wb As SpreadsheetGear.IWorkbook = SpreadsheetGear.Factory.GetWorkbook
        Dim f As New Excel.FunzioniExcel
        ' Each code's numeric value picks the column, so consecutive values from 0 fill A1, B1 and
        ' onward.
        For Each codice As Excel.ExcelEnum.tFormat In [Enum].GetValues(GetType(Excel.ExcelEnum.tFormat))
            f.FormatCell(wb.Worksheets(0).Cells(0, codice), codice)
        Next

        ' ShowWorkbook saves into the temp folder, where Esporta picks up the file.
        Dim foglio As ExcelWorksheet = Esporta(Sub() f.ShowWorkbook(wb, Impostazioni))(1)
        With foglio.Cells
            Assert.Equal(Style.ExcelVerticalAlignment.Center, .Item("A1").Style.VerticalAlignment)
            Assert.True(.Item("B1").Style.Font.Bold)
            Assert.Equal("@", .Item("C1").Style.Numberformat.Format)
            Assert.True(.Item("D1").Style.WrapText)
            Assert.Equal({"Left", "Center", "Right"}, .Item("E1:G1").Select(Function(c) c.Style.HorizontalAlignment.ToString))
            For Each bordato As String In {"H1", "I1"}
                With .Item(bordato).Style.Border
                    Assert.Equal({Style.ExcelBorderStyle.Thin, Style.ExcelBorderStyle.Thin, Style.ExcelBorderStyle.Thin, Style.ExcelBorderStyle.Thin},
                                 {.Left.Style, .Top.Style, .Right.Style, .Bottom.Style})
                End With
            Next
            ' H1 gets borders only, while I1 gets borders plus a fill.
            Assert.Equal(Style.ExcelFillStyle.None, .Item("H1").Style.Fill.PatternType)
            Assert.Equal("FFD3D3D3", .Item("I1").Style.Fill.BackgroundColor.Rgb)
            Assert.Equal({"FFFF0000", "FF008000"}, .Item("J1:K1").Select(Function(c) c.Style.Font.Color.Rgb))
            ' L1 has only a top border and M1 only a bottom one.
            Assert.Equal({Style.ExcelBorderStyle.Thin, Style.ExcelBorderStyle.None}, {.Item("L1").Style.Border.Top.Style, .Item("L1").Style.Border.Bottom.Style})
            Assert.Equal({Style.ExcelBorderStyle.None, Style.ExcelBorderStyle.Thin}, {.Item("M1").Style.Border.Top.Style, .Item("M1").Style.Border.Bottom.Style})
        End With
    End Sub

    <Fact>
    Public Sub ShowWorkbook_SalvaUnNuovoFileEloApreNelProgramma()
        Dim wb As SpreadsheetGear.IWorkbook = SpreadsheetGear.Factory.GetWorkbook
        ' The added sheet is the second one, and zero-based Cells(1, 2) is C2.
        wb.Worksheets.Add().Cells(1, 2).Value = "valore"
        ' A spreadsheet program of the test's own, first on PATH, notes the file it is asked to open.
        Dim cartella As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString)).FullName
        Dim aperto As String = IO.Path.Combine(cartella, "aperto")
        ' The script writes its first argument, the path it was asked to open, into "aperto".
        IO.File.WriteAllText(IO.Path.Combine(cartella, "excel"), "#!/bin/sh" & vbLf & "echo ""$1"" > " & aperto & vbLf)
        ' The script needs the execute bit to be found on PATH.
        Process.Start("chmod", "+x " & cartella & "/excel").WaitForExit()
        Dim path As String = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", cartella & ":" & path)
        Try
            Call New Excel.FunzioniExcel().ShowWorkbook(wb, Impostazioni)
        Finally
            ' PATH is restored even on failure so later tests do not meet the script.
            Environment.SetEnvironmentVariable("PATH", path)
        End Try
        ' The program is started without waiting, so this polls up to 50 × 100 ms = 5 s for its
        ' output.
        For i As Integer = 1 To 50
            If IO.File.Exists(aperto) AndAlso New IO.FileInfo(aperto).Length > 0 Then Exit For
            Threading.Thread.Sleep(100)
        Next

        Dim file As String = IO.File.ReadAllText(aperto).TrimEnd
        ' GetTempPath ends with a separator and GetDirectoryName does not, hence the appended one.
        Assert.Equal(IO.Path.GetTempPath, IO.Path.GetDirectoryName(file) & IO.Path.DirectorySeparatorChar)
        Assert.EndsWith(".xlsx", file)
        Dim fogli As ExcelWorksheets = New ExcelPackage(New IO.FileInfo(file)).Workbook.Worksheets
        ' The new workbook's own sheet plus the added one.
        Assert.Equal(2, fogli.Count)
        Assert.Equal("valore", fogli(2).Cells("C2").Value)
    End Sub
End Class
