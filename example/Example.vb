Imports System.Windows.Forms

''' <summary>
''' The caller's part: shows ExportGrid on the first table of the DataSet XML file named by the
''' first argument, one grid column per table column.
''' </summary>
Module Example
    Sub Main(ByVal args() As String)
        Dim Dati As New DataSet
        Dati.ReadXml(args(0))
        Dim Tabella As DataTable = Dati.Tables(0)

        Dim Griglia As New Configurazioni.MyDataGrid
        Griglia.DataSource = Tabella.DefaultView
        For Each Colonna As DataColumn In Tabella.Columns
            Dim ColonnaGriglia As Configurazioni.MyDataGridTextColumn
            If Colonna.DataType Is GetType(Double) OrElse Colonna.DataType Is GetType(Integer) Then
                ColonnaGriglia = New Configurazioni.MyDataGridNumericColumn
            Else
                ColonnaGriglia = New Configurazioni.MyDataGridTextColumn
            End If
            ColonnaGriglia.DataField = Colonna.ColumnName
            ColonnaGriglia.Caption = Colonna.ColumnName
            Griglia.Columns.Add(ColonnaGriglia)
        Next

        Dim Dialogo As New Excel.ExportGrid
        Dialogo.ConfigurazioniSoftware = New Configurazioni.ConfigurazioniSoftware
        Dialogo.GridToExport = Griglia
        Dialogo.TextForm = "Esporta in Excel"
        Dialogo.TextOK = "Esporta"
        Dialogo.TextAnnulla = "Annulla"
        Application.Run(Dialogo)
    End Sub
End Module
