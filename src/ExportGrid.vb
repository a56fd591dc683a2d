Imports System.Windows.Forms

''' <summary>
''' Dialog that hosts a progress bar and two buttons. On OK it hands the grid to an ExportToExcel
''' instance, advances the bar on each ContinuaElaborazione event and closes itself on
''' ElaborazioneTerminata.
''' </summary>
Public Class ExportGrid
    ''' <summary>
    ''' Must be set before the form is shown, because Load reads its screen factors and btnOK_Click
    ''' passes it on to the exporter.
    ''' </summary>
    Public ConfigurazioniSoftware As Configurazioni.ConfigurazioniSoftware
    Private ReadOnly ExcelFunctions As New FunzioniExcel

    Private _GridToExport As Configurazioni.MyDataGrid
    ''' <summary>
    ''' Must be set before Load, which casts its DataSource to a DataView to size the progress bar;
    ''' any other kind of source makes that CType throw.
    ''' </summary>
    Public Property GridToExport() As Configurazioni.MyDataGrid
        Get
            Return _GridToExport
        End Get
        Set(ByVal value As Configurazioni.MyDataGrid)
            _GridToExport = value
        End Set
    End Property

    Private _TextForm As String
    ''' <summary>
    ''' Caption applied in Load after DefinizioneObjStd has run, so it is the caption the user sees.
    ''' </summary>
    Public Property TextForm() As String
        Get
            Return _TextForm
        End Get
        Set(ByVal value As String)
            _TextForm = value
        End Set
    End Property

    Private _TextOK As String
    ''' <summary>
    ''' Text of the button that starts the export; applied to btnOK in Load.
    ''' </summary>
    Public Property TextOK() As String
        Get
            Return _TextOK
        End Get
        Set(ByVal value As String)
            _TextOK = value
        End Set
    End Property
    Private _TextAnnulla As String
    ''' <summary>
    ''' Text of the button that closes the dialog without exporting.
    ''' </summary>
    Public Property TextAnnulla() As String
        Get
            Return _TextAnnulla
        End Get
        Set(ByVal value As String)
            _TextAnnulla = value
        End Set
    End Property

    ''' <summary>
    ''' These controls are built in code rather than in InitializeComponent, and only reach the form
    ''' when Load adds them.
    ''' </summary>
    Private ReadOnly ProgressExport As New Configurazioni.MyProgressBar
    Private ReadOnly btnOK As New Configurazioni.MyButton
    Private ReadOnly btnAnnulla As New Configurazioni.MyButton
    '**************************************************************
    '   Costructor
    '**************************************************************
    Private ReadOnly EsportaGrid As New ExportToExcel
    ''' <summary>
    ''' The exporter is created with the form, so its two events are wired once per dialog instance,
    ''' before any export can start.
    ''' </summary>
    Public Sub New()

        ' Chiamata richiesta da Progettazione Windows Form.
        InitializeComponent()

        ' Aggiungere il codice di inizializzazione dopo la chiamata a InitializeComponent.
        AddHandler EsportaGrid.ElaborazioneTerminata, AddressOf Me.frmElaborazioneTerminata
        AddHandler EsportaGrid.ContinuaElaborazione, AddressOf Me.frmElaborazioneContinua
    End Sub

    '**************************************************************
    '   GESTIONE_EVENTI
    '**************************************************************
    Private Sub ExportGrid_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        AddHandler Me.btnAnnulla.Click, AddressOf btnAnnulla_Click
        AddHandler Me.btnOK.Click, AddressOf btnOK_Click

        ' Hidden while controls are added and positioned, then shown again at the end of Load.
        Me.Visible = False
        ConfigurazioniSoftware.DefinizioneObjStd(Me, "")
        Me.Text = TextForm

        With ProgressExport
            .Top = 20 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo
            .Left = 10 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
            .Width = 500 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
            ' One step per DataView row: the exporter signals once per written data row, and group
            ' and footer rows are not counted.
            .Maximum = CType(Me.GridToExport.DataSource, DataView).Count
        End With
        Me.Controls.Add(Me.ProgressExport)
        With btnOK
            .Text = Me.TextOK
        End With
        Me.Controls.Add(Me.btnOK)

        With btnAnnulla
            .Text = Me.TextAnnulla
        End With
        Me.Controls.Add(Me.btnAnnulla)

        ' Must run after the bar's Top, Left and Width are set, since the buttons and the form
        ' size are computed from them.
        Call ConfiguraOggetti()
        Me.Visible = True
    End Sub

    Private Sub ConfiguraOggetti()
        '----------------------
        'Configurazione Form
        '----------------------
        Call Me.ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)
        With Me.btnAnnulla

            ' With factor 1, bar Left 10 and Width 500, the bar ends at 510; a Cancel button 75
            ' wide gets Left 435, 20 pixels below the bar.
            .Top = Me.ProgressExport.Top + Me.ProgressExport.Height + CInt(20 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo)
            .Left = Me.ProgressExport.Left + Me.ProgressExport.Width - Me.btnAnnulla.Width
        End With
        With Me.btnOK
            .Top = Me.btnAnnulla.Top
            ' Continuing that example, OK sits 30 pixels to the left of Cancel: 435 - 75 - 30 =
            ' 330.
            .Left = Me.btnAnnulla.Left - Me.btnOK.Width - CInt(30 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)
        End With
        With Me
            ' Form width is Cancel's right edge plus 20 (510 + 20 = 530 in the example); height
            ' adds a 45 pixel margin below the buttons.
            .Width = Me.btnAnnulla.Left + Me.btnAnnulla.Width + CInt(20 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)
            .Height = Me.btnAnnulla.Top + Me.btnAnnulla.Height + CInt(45 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo)

            .CenterToScreen()
        End With
    End Sub
    Private Sub btnAnnulla_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The export runs synchronously on the UI thread inside this handler, so the wait cursor
        ' stays until EsportazioneStart returns.
        Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
        Me.ProgressExport.Visible = True
        With EsportaGrid
            ' Settings are copied on every click because the exporter reads them only when
            ' EsportazioneStart runs.
            .ConfigurazioniSoftware = Me.ConfigurazioniSoftware
            .GridToExport = Me.GridToExport
            .EsportazioneStart()
        End With
        Me.Cursor = System.Windows.Forms.Cursors.Default
    End Sub
    '**************************************************************
    '   WORK
    '**************************************************************
    Public Delegate Sub Thread_NewRow()
    Public Delegate Sub Thread_end()
    Private Sub frmElaborazioneContinua()

        ' The guard stops the bar at Maximum. Refresh is needed because the UI thread is busy in
        ' the export loop and would not repaint the bar otherwise.
        If Me.ProgressExport.Maximum > Me.ProgressExport.Value Then
            Me.ProgressExport.Value = Me.ProgressExport.Value + 1
        End If
        Me.ProgressExport.Refresh()
    End Sub

    Private Sub frmElaborazioneTerminata()
        ' Raised once when the export ends, whether it succeeded or failed, so the bar is filled
        ' and the dialog closes either way.
        Me.ProgressExport.Value = Me.ProgressExport.Maximum
        Me.Close()

    End Sub
    '**************************************************************
    '   End work
    '**************************************************************
End Class
