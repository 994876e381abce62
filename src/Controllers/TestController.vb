' Web API controller serving teltevel_data taken from LiveData. GetValues returns all of it, or
' Nothing if reading it throws. GetLokalitet returns the first entry whose Lokalitet matches the
' argument, ignoring case.
Imports System.Web.Http

Namespace Controllers
    Public Class TestController
        Inherits ApiController

        ' GET biofoslive
        Public Function GetValues() As IEnumerable(Of teltevel_data)
            Try
                Return LiveData
            Catch ex As Exception
                Return Nothing
            End Try

        End Function

        Public Function GetLokalitet(ByVal lokalitet As String) As teltevel_data
            For Each l As teltevel_data In LiveData
                If l.Lokalitet.ToLower = lokalitet.ToLower Then
                    Return l
                End If
            Next

        End Function

    End Class
End Namespace
