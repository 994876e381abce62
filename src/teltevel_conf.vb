''' <summary>
''' Holds an integer listener port and a list, created empty, of per-location job settings.
''' </summary>
Public Class teltevel_conf
    Public APIPortListener As Integer
    Public Jobs As New List(Of teltevel_job_conf)
End Class
