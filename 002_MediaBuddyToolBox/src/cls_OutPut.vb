''' <summary>
''' Plain data holder with no logic.
''' </summary>
Class cls_OutPut
#Region "Properties"
    Public Property Type As String = "" 'Type die hier verarbeitet wird
    Public Property File As String = "" 'Datei die hier verarbeitet wird
    Public Property Percent As String = "" 'Prozent der Verarbeitung (als Text)
    ''' <summary>
    ''' Percent_Value and Percent are set separately, so callers must keep the number and its
    ''' text in step.
    ''' </summary>
    Public Property Percent_Value As Double = 0 'Prozent (als Wert)
    Public Property Endtime As String = "" 'Endzeit der Verarbeitung
    Public Property Runtime As String = "" 'Dauer der Verarbeitung
    Public Property FPS As String = "" 'Aktuelle Bilder pro Sekunde
    Public Property Seperator As String = "|" 'Trenner
#End Region


End Class
