''' <summary>
''' Builds the published live data from SQL. For each configured location it reads up to five
''' measures (Biogas, El, ElSol, Indloeb, Varme), formats and classifies each, and merges the result
''' into Program.LiveData. A missing configuration entry leaves that field unassigned, and a JobId
''' of 0 or a job that is not found yields CreateNullData's placeholder. Otherwise the collected
''' value is fetched through lornetra_live_db and classified by getThreshold with that entry's
''' bands. ReplaceTelteVelData then adds a new location or overwrites the fields of the entry with
''' the same Lokalitet.
''' </summary>
Module teltevel_web_data_publish
    Sub TelteVelDataGetter()
        Try
            ' Without a loaded configuration nothing is read, and LiveData keeps its previous
            ' contents.
            If IsNothing(Program.LornetraApiLiveConfiguration) = False Then
                
                For Each job As teltevel_job_conf In Program.LornetraApiLiveConfiguration.Jobs
                    
                    ' A new object per job, so values from one location never carry into another;
                    ' fields whose configuration entry is Nothing are never assigned here.
                    Dim tmpData As New teltevel_data
                    tmpData.Lokalitet = job.Lokalitet

                    'Start Job Data Collection from SQL
                    If IsNothing(job.Biogas) = False Then
                        ' JobId 0 marks the measure as configured but unassigned; a placeholder is
                        ' used and no database call is made.
                        If job.Biogas.JobId = 0 Then
                            tmpData.Biogas = CreateNullData()
                        Else
                            ' The job lookup and the value fetch share
                            ' Program.TelteVelSQLConnection; if the lookup returns Nothing, the
                            ' placeholder below is used.
                            Dim jobData As lornetra_live_job = lornetra_live_db.getLornetraLiveJobByID(job.Biogas.JobId, Program.TelteVelSQLConnection)
                            If IsNothing(jobData) = False Then
                                Dim tmpFlowData As New teltevel_flowdata
                                Dim val As Double = lornetra_live_db.getCollectedDataByJobId(jobData, Program.TelteVelSQLConnection)
                                tmpFlowData.Enhed = job.Biogas.enhed
                                ' The display text is rounded to a whole number with grouping,
                                ' while the threshold uses the unrounded value. So 399.6 shows
                                ' "400" yet is GREEN against a GreenHigh of 400, and 0 shows "0"
                                ' because of the final 0 placeholder.
                                tmpFlowData.Flowdata = val.ToString("###,#0")
                                tmpFlowData.Threshold = getThreshold(val, job.Biogas.ThresholdGreenLow, job.Biogas.ThresholdGreenHigh, job.Biogas.ThresholdOrangeLow, job.Biogas.ThresholdOrangeHigh, job.Biogas.ThresholdRedLow)
                                tmpData.Biogas = tmpFlowData
                            Else
                                Console.WriteLine("BIOGAS Could Not get Job " & job.Biogas.JobId & " Creating Null Data")
                                tmpData.Biogas = CreateNullData()
                            End If
                        End If
                    End If
                    ' El, ElSol, Indloeb and Varme repeat the Biogas steps with their own
                    ' configuration entry, unit, bands and log label.
                    If IsNothing(job.El) = False Then
                        If job.El.JobId = 0 Then
                            tmpData.El = CreateNullData()
                        Else
                            Dim jobData As lornetra_live_job = lornetra_live_db.getLornetraLiveJobByID(job.El.JobId, Program.TelteVelSQLConnection)
                            If IsNothing(jobData) = False Then
                                Dim tmpFlowData As New teltevel_flowdata
                                Dim val As Double = lornetra_live_db.getCollectedDataByJobId(jobData, Program.TelteVelSQLConnection)
                                tmpFlowData.Enhed = job.El.enhed
                                tmpFlowData.Flowdata = val.ToString("###,#0")
                                tmpFlowData.Threshold = getThreshold(val, job.El.ThresholdGreenLow, job.El.ThresholdGreenHigh, job.El.ThresholdOrangeLow, job.El.ThresholdOrangeHigh, job.El.ThresholdRedLow)
                                tmpData.El = tmpFlowData
                            Else
                                Console.WriteLine("EL Could Not get Job " & job.El.JobId & " Creating Null Data")
                                tmpData.El = CreateNullData()
                            End If
                        End If
                    End If
                    If IsNothing(job.ElSol) = False Then
                        If job.ElSol.JobId = 0 Then
                            tmpData.ElSol = CreateNullData()
                        Else
                            Dim jobData As lornetra_live_job = lornetra_live_db.getLornetraLiveJobByID(job.ElSol.JobId, Program.TelteVelSQLConnection)
                            If IsNothing(jobData) = False Then
                                Dim tmpFlowData As New teltevel_flowdata
                                Dim val As Double = lornetra_live_db.getCollectedDataByJobId(jobData, Program.TelteVelSQLConnection)
                                tmpFlowData.Enhed = job.ElSol.enhed
                                tmpFlowData.Flowdata = val.ToString("###,#0")
                                tmpFlowData.Threshold = getThreshold(val, job.ElSol.ThresholdGreenLow, job.ElSol.ThresholdGreenHigh, job.ElSol.ThresholdOrangeLow, job.ElSol.ThresholdOrangeHigh, job.ElSol.ThresholdRedLow)
                                tmpData.ElSol = tmpFlowData
                            Else
                                Console.WriteLine("ELSol Could Not get Job " & job.ElSol.JobId & " Creating Null Data")
                                tmpData.ElSol = CreateNullData()
                            End If
                        End If
                    End If
                    If IsNothing(job.Indloeb) = False Then
                        If job.Indloeb.JobId = 0 Then
                            tmpData.Indloeb = CreateNullData()
                        Else
                            Dim jobData As lornetra_live_job = lornetra_live_db.getLornetraLiveJobByID(job.Indloeb.JobId, Program.TelteVelSQLConnection)
                            If IsNothing(jobData) = False Then
                                Dim tmpFlowData As New teltevel_flowdata
                                Dim val As Double = lornetra_live_db.getCollectedDataByJobId(jobData, Program.TelteVelSQLConnection)
                                tmpFlowData.Enhed = job.Indloeb.enhed
                                tmpFlowData.Flowdata = val.ToString("###,#0")
                                tmpFlowData.Threshold = getThreshold(val, job.Indloeb.ThresholdGreenLow, job.Indloeb.ThresholdGreenHigh, job.Indloeb.ThresholdOrangeLow, job.Indloeb.ThresholdOrangeHigh, job.Indloeb.ThresholdRedLow)
                                tmpData.Indloeb = tmpFlowData
                            Else
                                Console.WriteLine("Indloeb Could Not get Job " & job.Indloeb.JobId & " Creating Null Data")
                                tmpData.Indloeb = CreateNullData()
                            End If
                        End If
                    End If
                    If IsNothing(job.Varme) = False Then
                        If job.Varme.JobId = 0 Then
                            tmpData.Varme = CreateNullData()
                        Else
                            Dim jobData As lornetra_live_job = lornetra_live_db.getLornetraLiveJobByID(job.Varme.JobId, Program.TelteVelSQLConnection)
                            If IsNothing(jobData) = False Then
                                Dim tmpFlowData As New teltevel_flowdata
                                Dim val As Double = lornetra_live_db.getCollectedDataByJobId(jobData, Program.TelteVelSQLConnection)
                                tmpFlowData.Enhed = job.Varme.enhed
                                tmpFlowData.Flowdata = val.ToString("###,#0")
                                tmpFlowData.Threshold = getThreshold(val, job.Varme.ThresholdGreenLow, job.Varme.ThresholdGreenHigh, job.Varme.ThresholdOrangeLow, job.Varme.ThresholdOrangeHigh, job.Varme.ThresholdRedLow)
                                tmpData.Varme = tmpFlowData
                            Else
                                Console.WriteLine("Varme Could Not get Job " & job.Varme.JobId & " Creating Null Data")
                                tmpData.Varme = CreateNullData()
                            End If
                        End If
                    End If
                    'End Job Data Collection from SQL

                    ReplaceTelteVelData(tmpData)

                Next
            End If
        Catch ex As Exception
            ' An exception anywhere abandons the remaining jobs; locations already merged keep
            ' their new values.
            Console.WriteLine("Error in TelteVelDataGetter " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Existing entries are updated field by field in place, so the list keeps its size and order,
    ''' and every entry with a matching Lokalitet receives the same values.
    ''' </summary>
    Sub ReplaceTelteVelData(ByVal data As teltevel_data)
        Try
            If CheckIfLokalitetExist(data.Lokalitet) = False Then
                Program.LiveData.Add(data)
            Else
                For Each liveJob As teltevel_data In Program.LiveData
                    If liveJob.Lokalitet = data.Lokalitet Then
                        liveJob.Biogas = data.Biogas
                        liveJob.El = data.El
                        liveJob.ElSol = data.ElSol
                        liveJob.Indloeb = data.Indloeb
                        liveJob.Varme = data.Varme
                    End If
                Next
            End If
        Catch ex As Exception
        Finally
            ' Clears only this method's copy of the reference; an object already added to LiveData
            ' stays there.
            data = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Linear scan by Lokalitet; any exception during the scan reports False, which makes
    ''' ReplaceTelteVelData append the data.
    ''' </summary>
    Private Function CheckIfLokalitetExist(ByVal lokalitet As String) As Boolean
        Try
            For Each liveJob As teltevel_data In Program.LiveData
                If liveJob.Lokalitet = lokalitet Then
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
End Module
