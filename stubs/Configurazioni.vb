' Stand-in for Configurazioni, our company library of settings and standard controls, which this
' repository does not hold: only the members that the library calls.
Imports System.Drawing

Namespace Configurazioni
    Public Class ConfigurazioniSoftware
        Public ReadOnly Constants As New Costanti
        Public Class Costanti
            Public ReadOnly Screen As New Schermo
            Public ReadOnly Messages As New Messaggi
        End Class
        ''' <summary>The screen's DPI over 96: 1 on a standard screen.</summary>
        Public Class Schermo
            Public ReadOnly Width_FattoreMoltiplicativo As Single
            Public ReadOnly Height_FattoreMoltiplicativo As Single
            Friend Sub New()
                Using c As New Control, g As Graphics = c.CreateGraphics
                    Width_FattoreMoltiplicativo = g.DpiX / 96
                    Height_FattoreMoltiplicativo = g.DpiY / 96
                End Using
            End Sub
        End Class
        ''' <summary>Keys of the messages, in Italian.</summary>
        Public Class Messaggi
            Public ReadOnly Attenzione As String = "Attenzione"
        End Class

        Private Shared ReadOnly Inglese As New Dictionary(Of String, String) From {{"Attenzione", "Warning"}}
        ''' <summary>The message's text in the user's language: Italian, otherwise English.</summary>
        Public Function DescrizioniInLingua(messaggio As String) As String
            Return If(Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName = "it", messaggio, Inglese(messaggio))
        End Function

        ''' <summary>The standard dialog look: fixed border, no minimize or maximize box.</summary>
        Public Sub DefinizioneObjStd(form As Form, caption As String)
            form.FormBorderStyle = FormBorderStyle.FixedDialog
            form.MinimizeBox = False
            form.MaximizeBox = False
            form.Text = caption
        End Sub

        ''' <summary>Standard sizes, times the screen factors: buttons 75 x 23, progress bars 23 high.</summary>
        Public Sub ConfigurazioneStandardOggetti(form As Form, oggetti As Object)
            For Each controllo As Control In form.Controls
                If TypeOf controllo Is MyButton Then controllo.Width = 75 * Constants.Screen.Width_FattoreMoltiplicativo
                If TypeOf controllo Is MyButton OrElse TypeOf controllo Is MyProgressBar Then controllo.Height = 23 * Constants.Screen.Height_FattoreMoltiplicativo
            Next
        End Sub
    End Class

    Public Class MyDataGrid
        Inherits C1.Win.C1TrueDBGrid.C1TrueDBGrid
    End Class
    Public Class MyProgressBar
        Inherits ProgressBar
    End Class
    Public Class MyButton
        Inherits Button
    End Class
    Public Class MyDataGridTextColumn
        Inherits C1.Win.C1TrueDBGrid.C1DataColumn
        Public Visibile As Boolean = True
        ''' <summary>Index of the split that shows the column.</summary>
        Public Split As Integer
    End Class
    Public Class MyDataGridNumericColumn
        Inherits MyDataGridTextColumn
    End Class
End Namespace
