''' <summary>
''' Data holder for a unit string and three low/high integer threshold pairs labelled green, orange
''' and red.
''' </summary>
Public Class teltevel_job
    Public JobId As Integer
    Public enhed As String
    Public ThresholdGreenLow As Integer
    Public ThresholdGreenHigh As Integer
    Public ThresholdOrangeLow As Integer
    Public ThresholdOrangeHigh As Integer
    Public ThresholdRedLow As Integer
    Public ThresholdRedHigh As Integer
End Class
