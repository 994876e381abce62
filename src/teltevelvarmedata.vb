''' <summary>
''' teltevel_data groups five teltevel_flowdata entries under a Lokalitet; each entry holds its flow
''' value, unit and threshold as strings.
''' </summary>
Public Class teltevel_data

    Public Lokalitet As String
    Public Varme As teltevel_flowdata
    Public El As teltevel_flowdata
    Public ElSol As teltevel_flowdata
    Public Biogas As teltevel_flowdata
    Public Indloeb As teltevel_flowdata

End Class
Public Class teltevel_flowdata
    Public Flowdata As String
    Public Enhed As String
    Public Threshold As String
End Class
