''' <summary>
''' XmlSerializer reads these public fields, so element names in LORNETRA-LIVE.conf must match them.
''' </summary>
Public Class lornetra_live_configuration
    Public DatabaseServer As String
    Public Database As String
    Public DatabaseUsr As String
    Public DatabasePW As String
End Class
