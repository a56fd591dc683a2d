''' <summary>
''' Format codes passed to FunzioniExcel.FormatCell. The exporter applies several codes to one cell
''' by calling FormatCell once for each.
''' </summary>
Public Class ExcelEnum
    Public Enum tFormat As Integer
        AlineamentoVerticale_Centrato = 0
        Font_Bold = 1
        Format_Text = 2
        ACapoAutomatico = 3
        AlineamentoOrizzontale_Sinistra = 4
        AlineamentoOrizzontale_Centrato = 5
        AlineamentoOrizzontale_Destra = 6
        Format_Bordato = 7
        Format_BordatoGrigio = 8
        Color_Rosso = 9
        Color_Verde = 10
        Linea_Alto = 11
        Linea_Basso = 12
    End Enum
End Class
