''' <summary>
''' Writes the visible columns of the grid's split 0 rows into one SpreadsheetGear workbook.
''' EsportazioneStart, NuovoFoglio and FormattaFoglio share the cursor nRiga/nColonna, the current
''' Worksheet and ColonneDaAdattare.
''' </summary>
Public Class ExportToExcel
    ''' <summary>
    ''' Must be set before EsportazioneStart; the error message box and ShowWorkbook both use it.
    ''' </summary>
    Public ConfigurazioniSoftware As Configurazioni.ConfigurazioniSoftware

    Private _GridToExport As Configurazioni.MyDataGrid
    Public Property GridToExport() As Configurazioni.MyDataGrid
        Get
            Return _GridToExport
        End Get
        Set(ByVal value As Configurazioni.MyDataGrid)
            _GridToExport = value
        End Set
    End Property

    ''' <summary>
    ''' Writes the header, then one sheet row per data row, skipping group and footer rows, formats
    ''' the last sheet and opens the workbook; ElaborazioneTerminata is always raised at the end.
    ''' </summary>
    Public Sub EsportazioneStart()
        Try
            ' Reset so NuovoFoglio starts from the first sheet. The workbook is created with the
            ' instance, so a second export reuses existing sheets by index.
            nWorksheets = 0
            Call NuovoFoglio()
            '*****************************************
            'Scrittura del Work
            '*****************************************
            GridToExport.Visible = False
            ' i walks the grid rows. Each group or footer row met raises the stop bound by one, so
            ' it is passed over without cutting the data rows. Example: RowCount 3 with one group
            ' row at index 0 visits indexes 0 to 3 and stops when i reaches 4.
            Dim i As Integer = 0
            Dim Righe_Aggiuntive As Integer = 0
            Do
                ' A collapsed group row is expanded so that its child rows follow it and are
                ' reached by later values of i.
                If GridToExport.Splits(0).Rows(i).RowType = C1.Win.C1TrueDBGrid.RowTypeEnum.CollapsedGroupRow Then
                    GridToExport.ExpandGroupRow(i)
                    Righe_Aggiuntive = Righe_Aggiuntive + 1
                ElseIf GridToExport.Splits(0).Rows(i).RowType = C1.Win.C1TrueDBGrid.RowTypeEnum.ExpandedGroupRow Then
                    Righe_Aggiuntive = Righe_Aggiuntive + 1
                ElseIf GridToExport.Splits(0).Rows(i).RowType = C1.Win.C1TrueDBGrid.RowTypeEnum.FooterRow Then

                    Righe_Aggiuntive = Righe_Aggiuntive + 1
                Else
                    ' Making row i current is what makes Celle.Value return this row's values in
                    ' the column loop.
                    GridToExport.Row = i
                    With Worksheet
                        ' Sheet columns are numbered from 0 and advance only for visible columns
                        ' with a DataField, the same rule NuovoFoglio used for the headers, so
                        ' values line up under their captions.
                        nColonna = 0
                        For Each Celle As C1.Win.C1TrueDBGrid.C1DataColumn In GridToExport.Columns
                            Dim Visibile As Boolean = True
                            ' Only the two custom column types can be hidden; any other column
                            ' type counts as visible.
                            If TypeOf Celle Is Configurazioni.MyDataGridTextColumn Then
                                Visibile = CType(Celle, Configurazioni.MyDataGridTextColumn).Visibile
                            ElseIf TypeOf Celle Is Configurazioni.MyDataGridNumericColumn Then
                                Visibile = CType(Celle, Configurazioni.MyDataGridNumericColumn).Visibile
                            End If
                            If Visibile Then
                                If Celle.DataField.Length > 0 Then
                                    ' The cell's format is chosen from the DataTable column type.
                                    ' A type outside String, Double, Integer, DateTime and Boolean
                                    ' gets no value but still gets a bordered cell and takes a
                                    ' column.
                                    If CType(GridToExport.DataSource, DataView).Table.Columns(Celle.DataField).DataType Is GetType(String) Then

                                        'Controllo se c'è a capo
                                        If Celle.Value.ToString.Contains(Environment.NewLine) Then
                                            ' CRLF is turned into LF and wrapping is switched on.
                                            ' The column is recorded as "@n@" (column 3 gives
                                            ' "@3@"); FormattaFoglio strips the first and last
                                            ' characters to read the number back.
                                            .Cells(nRiga, nColonna).Value = Celle.Value.ToString.Replace(Environment.NewLine, vbLf)
                                            ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.ACapoAutomatico)
                                            If ColonneDaAdattare.Contains("@" & nColonna & "@") = False Then
                                                ColonneDaAdattare.Add("@" & nColonna & "@")
                                            End If
                                        ElseIf Celle.Value.ToString.Length > 100 Then

                                            ' Text longer than 100 characters is wrapped the same
                                            ' way even without line breaks.
                                            .Cells(nRiga, nColonna).Value = Celle.Value
                                            ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.ACapoAutomatico)
                                            If ColonneDaAdattare.Contains("@" & nColonna & "@") = False Then
                                                ColonneDaAdattare.Add("@" & nColonna & "@")
                                            End If
                                        Else
                                            ' Short strings are written as text, with the format
                                            ' applied before the value is set.
                                            ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Format_Text)
                                            .Cells(nRiga, nColonna).Value = Celle.Value
                                        End If

                                        ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.AlineamentoOrizzontale_Sinistra)
                                    ElseIf CType(GridToExport.DataSource, DataView).Table.Columns(Celle.DataField).DataType Is GetType(Double) OrElse CType(GridToExport.DataSource, DataView).Table.Columns(Celle.DataField).DataType Is GetType(Integer) Then
                                        ' A DBNull number leaves the cell empty, but the alignment
                                        ' and border are still applied.
                                        If Celle.Value IsNot DBNull.Value Then
                                            .Cells(nRiga, nColonna).Value = Celle.Value
                                        End If

                                        ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.AlineamentoOrizzontale_Destra)
                                    ElseIf CType(GridToExport.DataSource, DataView).Table.Columns(Celle.DataField).DataType Is GetType(DateTime) Then
                                        ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Format_Text)
                                        ' The date is written as text in the current culture's
                                        ' short date format, without the time.
                                        If Celle.Value IsNot DBNull.Value Then .Cells(nRiga, nColonna).Value = Convert.ToDateTime(Celle.Value.ToString).Date.ToString("d")
                                        ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.AlineamentoOrizzontale_Destra)
                                    ElseIf CType(GridToExport.DataSource, DataView).Table.Columns(Celle.DataField).DataType Is GetType(Boolean) Then
                                        ' Booleans become "X" for true, and "-" for false or
                                        ' DBNull.
                                        If Celle.Value Is DBNull.Value OrElse CType(Celle.Value, Boolean) = False Then
                                            .Cells(nRiga, nColonna).Value = "-"
                                        Else
                                            .Cells(nRiga, nColonna).Value = "X"
                                        End If
                                        ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.AlineamentoOrizzontale_Centrato)
                                    End If
                                    ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.AlineamentoVerticale_Centrato)
                                    ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Format_Bordato)
                                    nColonna = nColonna + 1
                                End If
                            End If
                        Next

                        ' Raised once per written data row; its handler turns it into the public
                        ' ContinuaElaborazione that drives the dialog's bar.
                        RaiseEvent ThreadTerminato()
                        nRiga = nRiga + 1
                        ' nRiga also counts header rows. With one split the header is row 0 and
                        ' data fills rows 1 to 65535; after row 65535 nRiga becomes 65536 and a
                        ' new sheet with its own header begins.
                        If nRiga > 65535 Then
                            Call NuovoFoglio()
                        End If
                    End With
                End If
                i = i + 1
            Loop While (i <> GridToExport.RowCount + Righe_Aggiuntive)
            ' Only the last sheet is formatted here; earlier sheets are formatted by NuovoFoglio
            ' before it moves on.
            Call FormattaFoglio()

            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            Call ExcelFunctions.ShowWorkbook(Workbook, ConfigurazioniSoftware)
        Catch ex As Exception
            ' The error is shown with a localized title and is not rethrown, so execution
            ' continues to the Finally block and the end event.
            System.Windows.Forms.MessageBox.Show(ex.Message, ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Stop)
        Finally
            ' The grid was hidden during the export; it is shown again on success or failure.
            GridToExport.Visible = True
        End Try
        RaiseEvent ElaborazioneTerminata()
    End Sub

    '********************
    Private Event ThreadTerminato()
    Public Event ElaborazioneTerminata()
    Public Event ContinuaElaborazione()
    ''' <summary>
    ''' Set to 0 only here, so the count carries over if the same instance exports again.
    ''' </summary>
    Private NumeroRigheEsportate As Long = 0
    ''' <summary>
    ''' One workbook per instance; every sheet of an export is added to it.
    ''' </summary>
    Private ReadOnly Workbook As SpreadsheetGear.IWorkbook = SpreadsheetGear.Factory.GetWorkbook
    Private Worksheet As SpreadsheetGear.IWorksheet
    Private nWorksheets As Integer
    ''' <summary>
    ''' Next sheet row to write; NuovoFoglio leaves it on the first data row.
    ''' </summary>
    Private nRiga As Integer
    Private nColonna As Integer
    ''' <summary>
    ''' Holds the wrapped-text columns of the current sheet only; NuovoFoglio clears it after
    ''' formatting the previous sheet.
    ''' </summary>
    Private ReadOnly ColonneDaAdattare As New System.Collections.Specialized.StringCollection
    Private ReadOnly ExcelFunctions As New FunzioniExcel
    Private ReadOnly ExcelEnum As New Excel.ExcelEnum
    Private Sub clsThread_ThreadTerminato() Handles Me.ThreadTerminato
        NumeroRigheEsportate = NumeroRigheEsportate + 1
        ' With Count rows this raises ContinuaElaborazione Count - 1 times; ElaborazioneTerminata
        ' then fills the rest of the bar.
        If NumeroRigheEsportate < CType(GridToExport.DataSource, DataView).Count Then
            RaiseEvent ContinuaElaborazione()
        End If
    End Sub

    ''' <summary>
    ''' Formats the previous sheet first, then takes the existing sheet at the next index or adds
    ''' one, names it "1", "2" and so on, and writes the header.
    ''' </summary>
    Private Sub NuovoFoglio()
        If nWorksheets > 0 Then Call FormattaFoglio()
        nWorksheets = nWorksheets + 1
        If nWorksheets > Me.Workbook.Worksheets.Count Then
            Me.Worksheet = Workbook.Worksheets.Add
        Else
            Me.Worksheet = Workbook.Worksheets(nWorksheets - 1)
        End If
        Me.Worksheet.Name = nWorksheets.ToString
        ' With more than one split, the header goes on row 1 so that row 0 is free for split
        ' captions.
        If GridToExport.Splits.Count > 1 Then
            nRiga = 1
        Else
            nRiga = 0
        End If
        nColonna = 0
        ColonneDaAdattare.Clear()
        With Worksheet
            For Each Celle As C1.Win.C1TrueDBGrid.C1DataColumn In GridToExport.Columns
                Dim Visibile As Boolean = True
                Dim Split As Integer = 0
                If TypeOf Celle Is Configurazioni.MyDataGridTextColumn Then
                    Dim MycolTextBox As Configurazioni.MyDataGridTextColumn = CType(Celle, Configurazioni.MyDataGridTextColumn)
                    Visibile = MycolTextBox.Visibile
                    Split = MycolTextBox.Split
                ElseIf TypeOf Celle Is Configurazioni.MyDataGridNumericColumn Then
                    Dim MycolNumeric As Configurazioni.MyDataGridNumericColumn = CType(Celle, Configurazioni.MyDataGridNumericColumn)
                    Visibile = MycolNumeric.Visibile
                    Split = MycolNumeric.Split
                End If
                If Visibile Then
                    If Celle.DataField.Length > 0 Then
                        'Scrittura Intestazione
                        ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Format_Text)
                        .Cells(nRiga, nColonna).Value = Celle.Caption
                        ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.AlineamentoOrizzontale_Centrato)
                        ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Format_BordatoGrigio)
                        ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Font_Bold)
                        ' The split's caption is written one row above the column caption, over
                        ' each column that belongs to that split. nRiga is then restored.
                        If Split > 0 Then
                            nRiga = nRiga - 1
                            ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Format_Text)
                            .Cells(nRiga, nColonna).Value = GridToExport.Splits(Split).Caption
                            ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.AlineamentoOrizzontale_Centrato)
                            ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Format_BordatoGrigio)
                            ExcelFunctions.FormatCell(.Cells(nRiga, nColonna), Excel.ExcelEnum.tFormat.Font_Bold)
                            nRiga = nRiga + 1
                        End If
                        nColonna = nColonna + 1
                    End If
                End If

            Next
        End With
        ' The first data row follows the header: row 1 for a single split, row 2 with more than
        ' one.
        Me.nRiga = Me.nRiga + 1
    End Sub
    ''' <summary>
    ''' Autofits all columns, then fixes wrapped columns at width 80 and autofits the rows so that
    ''' wrapped text gets its height.
    ''' </summary>
    Private Sub FormattaFoglio()
        With Worksheet
            .UsedRange.Columns.AutoFit()
            If ColonneDaAdattare.Count > 0 Then
                For ri As Integer = 1 To nRiga
                    Dim s As String
                    Dim c As Integer
                    For Each s In ColonneDaAdattare
                        ' "@12@" gives Substring(1, 2) = "12", which parses to 12.
                        c = Integer.Parse(s.Substring(1, s.Length - 2))
                        .Cells(0, c).EntireColumn.ColumnWidth = 80
                    Next
                Next

                ' Row heights are autofitted only when the sheet has wrapped columns.
                .UsedRange.Rows.AutoFit()
            End If
        End With

    End Sub
End Class
