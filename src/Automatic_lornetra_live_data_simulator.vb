''' <summary>
''' Produces randomized readings for simulated live flow data and classifies each one as a GREEN,
''' ORANGE or RED status string. Each Create function draws a number from CreateDynamicData using
''' the shared Rand. It formats that number with thousands grouping into a teltevel_flowdata
''' together with a unit, then passes it with its own hard-coded bands to getThreshold. getThreshold
''' and CreateNullData use no random state, and the SQL-backed data publisher also calls them for
''' real readings.
''' </summary>
Module Automatic_lornetra_live_data_simulator
    ''' <summary>
    ''' Created once for the module and reused, so rapid successive calls keep drawing from one
    ''' sequence.
    ''' </summary>
    Dim Rand As New Random
    ''' <summary>
    ''' Adds an integer from Rand.Next, which lies from StartRange to StopRange minus one, to a
    ''' fraction in [0,1). It then rounds with Math.Round's default round-half-to-even, so 41.5
    ''' becomes 42 and 42.5 also becomes 42, and the top draw can round up to StopRange itself. If
    ''' StopRange is below StartRange, Next throws and the result is 0.
    ''' </summary>
    Function CreateDynamicData(ByVal StartRange As Integer, ByVal StopRange As Integer, ByVal Seperator As String) As Double
        Dim y As Double
        Try

            y = Math.Round(Rand.Next(StartRange, StopRange) + Rand.NextDouble(), 0)

        Catch ex As Exception
            y = 0
        Finally

        End Try
        Return (y)
    End Function

#Region "Lornetra Live Simulation Data"
    ''' <summary>
    ''' Bands overlap here: GREEN covers 0 to 399 and ORANGE 200 to 399, but getThreshold tests
    ''' GREEN first. So 300 gives GREEN, ORANGE is never returned, and any draw of 400 or more is
    ''' RED.
    ''' </summary>
    Function CreateRL_BiogasData() As teltevel_flowdata
        Dim GreenThreshold As Integer = 0
        Dim GreenHighThreshold As Integer = 400
        Dim OrangeThreshold As Integer = 200
        Dim OrangeHighThreshold As Integer = 400
        Dim RedThreshold As Integer = 0


        Dim tmpData As New teltevel_flowdata
        Try


            With tmpData
                ' The number is formatted with group separators, e.g. 12345 to "12,345" under a
                ' comma-grouping culture, and getThreshold receives this string through its Double
                ' parameter by implicit conversion.
                Dim Data As String = CreateDynamicData(0, 100000, "").ToString("###,#0")
                .Enhed = "m3/h"
                .Flowdata = Data
                .Threshold = getThreshold(Data, GreenThreshold, GreenHighThreshold, OrangeThreshold, OrangeHighThreshold, RedThreshold)
            End With
            ' Assigning the function name sets the return value; if anything above throws, this is
            ' skipped and the caller receives Nothing.
            CreateRL_BiogasData = tmpData
        Catch ex As Exception
        End Try

    End Function
    ''' <summary>
    ''' KWH readings are GREEN below 10000, ORANGE from 10000 to 19999 and RED from 20000 up, so a
    ''' draw of 15000 gives ORANGE.
    ''' </summary>
    Function CreateRD_ElSolData() As teltevel_flowdata
        Dim GreenThreshold As Integer = 0
        Dim GreenHighThreshold As Integer = 10000
        Dim OrangeThreshold As Integer = 10000
        Dim OrangeHighThreshold As Integer = 20000
        Dim RedThreshold As Integer = 0
        Dim tmpData As New teltevel_flowdata
        Try


            With tmpData
                Dim Data As String = CreateDynamicData(0, 100000, "").ToString("###,#0")
                .Enhed = "KWH"
                .Flowdata = Data
                .Threshold = getThreshold(Data, GreenThreshold, GreenHighThreshold, OrangeThreshold, OrangeHighThreshold, RedThreshold)
            End With
            CreateRD_ElSolData = tmpData
        Catch ex As Exception
        End Try
    End Function
    Function CreateRD_ElData() As teltevel_flowdata
        Dim GreenThreshold As Integer = 0
        Dim GreenHighThreshold As Integer = 10000
        Dim OrangeThreshold As Integer = 10000
        Dim OrangeHighThreshold As Integer = 20000
        Dim RedThreshold As Integer = 0
        Dim tmpData As New teltevel_flowdata
        Try


            With tmpData
                Dim Data As String = CreateDynamicData(0, 100000, "").ToString("###,#0")
                .Enhed = "KWH"
                .Flowdata = Data
                .Threshold = getThreshold(Data, GreenThreshold, GreenHighThreshold, OrangeThreshold, OrangeHighThreshold, RedThreshold)
            End With
            CreateRD_ElData = tmpData
        Catch ex As Exception
        End Try
    End Function
    Function CreateRA_ElData() As teltevel_flowdata
        Dim GreenThreshold As Integer = 0
        Dim GreenHighThreshold As Integer = 10000
        Dim OrangeThreshold As Integer = 10000
        Dim OrangeHighThreshold As Integer = 20000
        Dim RedThreshold As Integer = 0
        Dim tmpData As New teltevel_flowdata
        Try


            With tmpData
                Dim Data As String = CreateDynamicData(0, 100000, "").ToString("###,#0")
                .Enhed = "KWH"
                .Flowdata = Data
                .Threshold = getThreshold(Data, GreenThreshold, GreenHighThreshold, OrangeThreshold, OrangeHighThreshold, RedThreshold)
            End With
            CreateRA_ElData = tmpData
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' RedThreshold is 20000 here, but getThreshold only uses it in its all-zero test, so RED is
    ''' simply everything from 20000 up (25000 gives RED).
    ''' </summary>
    Function CreateRD_IndloebData() As teltevel_flowdata
        Dim GreenThreshold As Integer = 0
        Dim GreenHighThreshold As Integer = 10000
        Dim OrangeThreshold As Integer = 10000
        Dim OrangeHighThreshold As Integer = 20000
        Dim RedThreshold As Integer = 20000
        Dim tmpData As New teltevel_flowdata
        Try


            With tmpData
                Dim Data As String = CreateDynamicData(0, 100000, "").ToString("###,#0")
                .Enhed = "m3/h"
                .Flowdata = Data
                .Threshold = getThreshold(Data, GreenThreshold, GreenHighThreshold, OrangeThreshold, OrangeHighThreshold, RedThreshold)
            End With
            CreateRD_IndloebData = tmpData
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' GREEN ends at 23000 exclusive, so a draw of exactly 23000 is ORANGE and 30000 is RED.
    ''' </summary>
    Function CreateRL_IndloebData() As teltevel_flowdata
        Dim GreenThreshold As Integer = 0
        Dim GreenHighThreshold As Integer = 23000
        Dim OrangeThreshold As Integer = 23000
        Dim OrangeHighThreshold As Integer = 30000
        Dim RedThreshold As Integer = 30000
        Dim tmpData As New teltevel_flowdata
        Try


            With tmpData
                Dim Data As String = CreateDynamicData(0, 100000, "").ToString("###,#0")
                .Enhed = "m3/h"
                .Flowdata = Data
                .Threshold = getThreshold(Data, GreenThreshold, GreenHighThreshold, OrangeThreshold, OrangeHighThreshold, RedThreshold)
            End With
            CreateRL_IndloebData = tmpData
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' A draw of 12000 is ORANGE, while 15000 already reaches OrangeHigh and is RED.
    ''' </summary>
    Function CreateRA_IndloebData() As teltevel_flowdata
        Dim GreenThreshold As Integer = 0
        Dim GreenHighThreshold As Integer = 10000
        Dim OrangeThreshold As Integer = 10000
        Dim OrangeHighThreshold As Integer = 15000
        Dim RedThreshold As Integer = 15000
        Dim tmpData As New teltevel_flowdata
        Try


            With tmpData
                Dim Data As String = CreateDynamicData(0, 100000, "").ToString("###,#0")
                .Enhed = "m3/h"
                .Flowdata = Data
                .Threshold = getThreshold(Data, GreenThreshold, GreenHighThreshold, OrangeThreshold, OrangeHighThreshold, RedThreshold)
            End With
            CreateRA_IndloebData = tmpData
        Catch ex As Exception
        End Try
    End Function
#End Region
#Region "Other Functions"

    ''' <summary>
    ''' Placeholder reading shown as "-" with a GREEN status; it is Nothing only if building the
    ''' object throws.
    ''' </summary>
    Function CreateNullData() As teltevel_flowdata


        Dim tmpData As teltevel_flowdata = Nothing
        Try


            tmpData = New teltevel_flowdata With {
                .Enhed = "-",
                .Flowdata = "-",
                .Threshold = "GREEN"
            }
        Catch ex As Exception
        End Try
        Return tmpData
    End Function
    ''' <summary>
    ''' Bands are half-open (low inclusive, high exclusive) and are checked GREEN then ORANGE, so
    ''' the first match wins when they overlap, and anything outside both is RED. RedLow only takes
    ''' part in the all-zero test, which forces GREEN when no bands are set. With bands
    ''' 0/10000/10000/20000: 9999 gives GREEN, 10000 ORANGE and 20000 RED.
    ''' </summary>
    Function getThreshold(ByVal Value As Double, ByVal GreenLow As Integer, ByVal GreenHigh As Integer, ByVal OrangeLow As Integer, ByVal OrangeHigh As Integer, ByVal RedLow As Integer) As String
        Dim tmpResult As String
        Try
            If GreenLow = 0 And GreenHigh = 0 And OrangeLow = 0 And OrangeHigh = 0 And RedLow = 0 Then
                tmpResult = "GREEN"
            Else
                If Value >= GreenLow And Value < GreenHigh Then
                    tmpResult = "GREEN"
                Else
                    If Value >= OrangeLow And Value < OrangeHigh Then
                        tmpResult = "ORANGE"
                    Else
                        tmpResult = "RED"
                    End If
                End If
            End If

        Catch ex As Exception
            ' A failure during the comparison reports GREEN instead of propagating to the caller.
            tmpResult = "GREEN"
        End Try
        Return tmpResult
    End Function
#End Region
End Module
