' Plain holder for one Jobs row as DataRowToJob fills it: source server credentials and table, the
' destination table base name that gets a "_1" suffix when used, and sampling settings such as
' Samples, Resolution and Digits.
Imports System.ComponentModel.Design

Public Class lornetra_live_job
    Public JobID As Integer
    Public JobText As String
    Public Active As Boolean
    Public SourceID As Integer

    Public SourceSrv As String
    Public SourceDB As String
    Public SourceTable As String
    Public SourceUsr As String
    Public SourcePW As String

    Public DestinationDB As String
    Public DestinationTable As String

    Public Samples As Integer
    Public Resolution As Integer
    Public Interval As Integer
    Public Offset As Integer
    Public Filter As String

    Public Digits As Integer

    ' Not going to be sent to client, therefore no mapping needed.
    Public Scheduler As lornetra_live_Scheduler
End Class
