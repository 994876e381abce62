''' <summary>
''' Groups five teltevel_job settings under one Lokalitet, one per measurement field.
''' </summary>
Public Class teltevel_job_conf
    Public Lokalitet As String
    Public Varme As teltevel_job
    Public El As teltevel_job
    Public ElSol As teltevel_job
    Public Biogas As teltevel_job
    Public Indloeb As teltevel_job
End Class
