Imports Quartz
Imports Quartz.Impl
Imports Quartz.Impl.Matchers
Imports Quartz.Logging

Namespace DataSyncService
''' <summary>
''' Holds the shared scheduler used by the jobs. The jobs reach it only through shared members, so
''' job instances need no reference to this object.
''' </summary>
Public Class clsScheduler
    Implements IDisposable

    Private disposedValue As Boolean
    Private Const _sEventLogName As String = "CI Library Warehouse"
    Private Const _sSource As String = "LanleVel Service"
    Public Shared schedFact As ISchedulerFactory
    Public Shared sched As IScheduler

    ''' <summary>
    ''' Quartz log provider that writes Information-level entries and above to the event log. It has
    ''' no nested or mapped contexts, so both context methods return Nothing.
    ''' </summary>
    Private Class EventLogProvider
        Implements ILogProvider

        Private Function GetLogger(name As String) As Logger Implements ILogProvider.GetLogger
            Return Function(level, func, exception, parameters)
                       If level >= LogLevel.Info Then
                           ' A call with no message function only asks whether the level is
                           ' enabled. Returning True answers yes for every level.
                           If func IsNot Nothing Then
                               WriteToEventLog("[" & level & "] " & func() & " - " & parameters.ToString, EventLogEntryType.Information, _sEventLogName, _sSource, False)

                           End If
                       End If
                       Return True
                   End Function
        End Function

        Private Function OpenNestedContext(message As String) As IDisposable Implements ILogProvider.OpenNestedContext

            Return Nothing

        End Function

        Private Function OpenMappedContext(key As String, value As Object, Optional destructure As Boolean = False) As IDisposable Implements ILogProvider.OpenMappedContext

            Return Nothing

        End Function

    End Class

    ''' <summary>
    ''' Data holder for the event log report. Fire times that have no value stay at Date.MinValue
    ''' and print as 0001-01-01 00:00:00.
    ''' </summary>
    Public Class ScheduledJobs
        Public Property Name As String
        Public Property nextFireTime As Date
        Public Property previousFireTime As Date
        Public Property ID As String
    End Class
    <DisallowConcurrentExecution()>
    Public Class SoftwareUpdateJob
        Implements IJob

        Private Function Execute(context As IJobExecutionContext) As Task Implements IJob.Execute
            ' DisallowConcurrentExecution only stops the same job detail from overlapping itself.
            ' This check also stops the catalog job and the update job from running at the same
            ' time.
            If isExecutingJobs(context) Then
                RescheduleJob(context)
                Return Task.FromResult(0)
            End If
            Dim myName As String = context.JobDetail.Description
            WriteToEventLog("Running Scheduled Job: " & myName, EventLogEntryType.Information, _sEventLogName, _sSource, False)
            ' On failure the job returns without calling RescheduleJob. Its one-shot trigger
            ' therefore does not fire again until AddCatalogUpdateSchedule creates it anew.
            If CheckForServerSoftwareUpdate() = False Then
                SetOfflineMode()
                WriteToEventLog("Cancelling Scheduled Job: " & myName, EventLogEntryType.Information, _sEventLogName, _sSource, False)
                sched.Interrupt(context.JobDetail.Key)
                Return Task.FromResult(0)
            End If

            SetOnlineMode()
            ' The trigger has no repeat schedule, so this reschedule alone keeps the update check
            ' recurring.
            RescheduleJob(context)
            WriteToEventLog("Completed Scheduled Job: " & myName, EventLogEntryType.Information, _sEventLogName, _sSource, False)
            Return Task.FromResult(0)

        End Function
    End Class

    <DisallowConcurrentExecution()>
    Public Class CatalogUpdateJob
        Implements IJob
        Private Function Execute(context As IJobExecutionContext) As Task Implements IJob.Execute
            If isExecutingJobs(context) Then
                RescheduleJob(context)
                Return Task.FromResult(0)
            End If
            Dim myName As String = context.JobDetail.Description
            WriteToEventLog("Running Scheduled Job: " & myName, EventLogEntryType.Information, _sEventLogName, _sSource, False)
            ' Skipping does not reschedule the job. The daily cron trigger still fires again at
            ' the next configured time.
            If isAllowed = False Then
                WriteToEventLog("Skipping scheduled job - no authenticated user", EventLogEntryType.Information, _sEventLogName, _sSource, False)
                Return Task.FromResult(0)
            End If
            ' The updater is created on first use and reused on later runs.
            If myUpdater Is Nothing Then
                myUpdater = New clsUpdater()
            End If
            myUpdater.Update()
            WriteToEventLog("Completed Scheduled Job: " & myName, EventLogEntryType.Information, _sEventLogName, _sSource, False)
            Return Task.FromResult(0)

        End Function
    End Class

    Public Sub New()

        WriteToEventLog("Initializing Scheduler", EventLogEntryType.Information, _sEventLogName, _sSource, False)
        schedFact = New StdSchedulerFactory
        ' The scheduler is only fetched here, not started, so it is neither started nor shut down.
        sched = schedFact.GetScheduler().Result

    End Sub

    Public Shared Function isExecutingJobs(context As IJobExecutionContext) As Boolean
        Dim myJobs = sched.GetCurrentlyExecutingJobs().Result.ToList
        ' The calling job's own context is in the list. Without this removal every job would see
        ' itself and always push itself back.
        myJobs.Remove(context)
        If myJobs.Count <> 0 Then
            For Each myJob In myJobs
                WriteToEventLog("Already Executing Job: " & myJob.JobDetail.Description, EventLogEntryType.Information, _sEventLogName, _sSource, False)

            Next
            Return True
        End If
        Return False
    End Function

    Public Sub TurnOffScheduler()
        If sched.IsShutdown = False Then
            WriteToEventLog("Turning Off Scheduler", EventLogEntryType.Information, _sEventLogName, _sSource, False)

            sched.Shutdown().Wait()

        End If
    End Sub

    ''' <summary>
    ''' Pushes the job's trigger back while keeping the same trigger key and schedule. For the daily
    ''' cron trigger, the next fire becomes the first configured time after the new start.
    ''' </summary>
    Private Shared Sub RescheduleJob(context As IJobExecutionContext)
        Dim jobDescr = context.JobDetail.Description
        Dim myRnd = New System.Random()
        ' The upper bound of Next is exclusive, so the delay is 24 to 35 hours. For example, 30
        ' moves a job run at 08:00 to 14:00 two days later.
        Dim myRndHr = myRnd.Next(24, 36)
        Dim myDF = Date.Now.AddHours(myRndHr)

        Dim oldTrig = context.Scheduler.GetTrigger(context.Trigger.Key).Result
        Dim newTrig = oldTrig.GetTriggerBuilder.StartAt(myDF).Build()

        WriteToEventLog("Rescheduling Job: " & jobDescr & " at " & myDF, EventLogEntryType.Information, _sEventLogName, _sSource, False)

        context.Scheduler.RescheduleJob(oldTrig.Key, newTrig)
    End Sub

    Public Sub AddCatalogUpdateSchedule()

        WriteToEventLog("Adding Scheduled Jobs", EventLogEntryType.Information, _sEventLogName, _sSource, False)

        ' Quartz rejects ScheduleJob for a job key that already exists, so earlier copies of Job1
        ' and Job2 are removed first. Deleting a job also removes its triggers.
        DeleteJobs()
        Dim myJobDetailCatalogUpdate As IJobDetail = JobBuilder.Create(Of CatalogUpdateJob)().WithIdentity("Job1", "Group").UsingJobData("ID", 1).WithDescription("CatalogUpdate").Build()
        ' Fires daily at the hour and minute of the Schedule setting. For example, 02:30 fires
        ' every day at 02:30 local time.
        Dim myTriggerCatalogUpdate As ITrigger = TriggerBuilder.Create().WithIdentity("Trigger1", "Triggers").WithSchedule(CronScheduleBuilder.DailyAtHourAndMinute(My.Settings.Schedule.Hour, My.Settings.Schedule.Minute)).Build()

        Dim myJobDetailSoftwareUpdate As IJobDetail = JobBuilder.Create(Of SoftwareUpdateJob)().WithIdentity("Job2", "Group").UsingJobData("ID", 2).WithDescription("SoftwareUpdate").Build()
        Dim myRnd = New System.Random()
        Dim myRndHr = myRnd.Next(24, 36)
        Dim myDF = Date.Now.AddHours(myRndHr)
        ' The update check first fires 24 to 35 hours from now, so it is at least a day after
        ' scheduling.
        Dim myTriggerSoftwareUpdate As ITrigger = TriggerBuilder.Create().WithIdentity("Trigger2", "Triggers").StartAt(myDF).Build()

        WriteToEventLog("Adding Scheduled Job for CatalogUpdate", EventLogEntryType.Information, _sEventLogName, _sSource, False)
        sched.ScheduleJob(myJobDetailCatalogUpdate, myTriggerCatalogUpdate).Wait()
        ' GetNextFireTimeUtc has a value here because ScheduleJob computes the first fire time.
        WriteToEventLog("Added Scheduled Job for CatalogUpdate: " & myTriggerCatalogUpdate.GetNextFireTimeUtc.Value.ToLocalTime.ToString, EventLogEntryType.Information, _sEventLogName, _sSource, False)

        WriteToEventLog("Adding Scheduled Job for SoftwareUpdate", EventLogEntryType.Information, _sEventLogName, _sSource, False)

        sched.ScheduleJob(myJobDetailSoftwareUpdate, myTriggerSoftwareUpdate).Wait()
        WriteToEventLog("Added Scheduled Job for SoftwareUpdate: " & myTriggerSoftwareUpdate.GetNextFireTimeUtc.Value.ToLocalTime.ToString, EventLogEntryType.Information, _sEventLogName, _sSource, False)

    End Sub

    Public Async Sub TurnOnScheduler()
        ' Only a shut-down scheduler is restarted. A scheduler straight from New is neither
        ' started nor shut down, so it falls to the last branch and is not started by this method.
        If Not sched Is Nothing AndAlso sched.IsShutdown = True Then
            WriteToEventLog("Turning On Scheduler", EventLogEntryType.Information, _sEventLogName, _sSource, False)
            Await Start()
            GetScheduledJobs()
            GetRunningJobs()
        ElseIf Not sched Is Nothing AndAlso sched.IsStarted AndAlso Not sched.IsShutdown Then
            ' Scheduler is already running, no need to start
            WriteToEventLog("Scheduler already running - skipping TurnOnScheduler", EventLogEntryType.Information, _sEventLogName, _sSource, False)
        ElseIf sched Is Nothing Then
            ' Scheduler is null, can't turn on
            WriteToEventLog("Scheduler not initialized - cannot turn on", EventLogEntryType.Information, _sEventLogName, _sSource, False)
        Else
            ' Scheduler is in some other state
            WriteToEventLog($"Scheduler in unknown state - IsStarted: {sched.IsStarted}, IsShutdown: {sched.IsShutdown}", EventLogEntryType.Information, _sEventLogName, _sSource, False)
        End If

    End Sub
    Public Async Function Start() As Task
        ' Start the scheduler
        If Not sched Is Nothing AndAlso sched.IsStarted AndAlso Not sched.IsShutdown Then
            ' Scheduler is already running
            WriteToEventLog("Scheduler already started and running - skipping", EventLogEntryType.Information, _sEventLogName, _sSource, False)
            Exit Function
        End If

        WriteToEventLog("Starting Scheduler", EventLogEntryType.Information, _sEventLogName, _sSource, False)
        ' The scheduler is fetched again because a shut-down Quartz scheduler cannot be restarted.
        ' After shutdown the factory hands out a new instance.
        sched = Await schedFact.GetScheduler()
        Await sched.Start()
        ' Jobs are added after Start, so the first fire times are computed against a running
        ' scheduler.
        AddCatalogUpdateSchedule()
    End Function

    Public Async Sub DeleteJobs()
        sched = Await schedFact.GetScheduler()
        Dim myJobKey1 As JobKey = New JobKey("Job1", "Group")
        Dim myJobKey2 As JobKey = New JobKey("Job2", "Group")
        If (Await sched.CheckExists(myJobKey1)) = True Then
            WriteToEventLog("Deleting Scheduled Job: " & myJobKey1.Name, EventLogEntryType.Information, _sEventLogName, _sSource, False)

            Await sched.DeleteJob(myJobKey1)

        End If
        If (Await sched.CheckExists(myJobKey2)) = True Then
            WriteToEventLog("Deleting Scheduled Job: " & myJobKey2.Name, EventLogEntryType.Information, _sEventLogName, _sSource, False)

            Await sched.DeleteJob(myJobKey2)

        End If
    End Sub

    Public Async Sub GetScheduledJobs()
        Try
            ' Check if scheduler is in a valid state before using it
            If sched Is Nothing Then
                WriteToEventLog("Scheduler is null - cannot get scheduled jobs", EventLogEntryType.Warning, _sEventLogName, _sSource, False)
                Return
            End If

            If sched.IsShutdown Then
                WriteToEventLog("Scheduler is shutdown - cannot get scheduled jobs", EventLogEntryType.Warning, _sEventLogName, _sSource, False)
                Return
            End If

            If Not sched.IsStarted Then
                WriteToEventLog("Scheduler is not started - cannot get scheduled jobs", EventLogEntryType.Warning, _sEventLogName, _sSource, False)
                Return
            End If

            For Each myJobGroup In Await sched.GetJobGroupNames
                ' GroupContains matches every group whose name contains this group name, not only
                ' an exact match.
                For Each myJobKey As JobKey In Await sched.GetJobKeys(GroupMatcher(Of JobKey).GroupContains(myJobGroup))
                    Dim myJobDetail = Await sched.GetJobDetail(myJobKey)
                    For Each myTrigger In Await sched.GetTriggersOfJob(myJobKey)
                        Dim mySj As New ScheduledJobs
                        mySj.ID = myJobDetail.JobDataMap.GetInt("ID").ToString
                        mySj.Name = myJobDetail.Description
                        If myTrigger.GetNextFireTimeUtc.HasValue Then
                            ' The fire times are UTC offsets, so their ticks are UTC ticks and can
                            ' be read as a UTC DateTime before conversion to local time.
                            Dim myUTCDate = New DateTime(myTrigger.GetNextFireTimeUtc.Value.Ticks, DateTimeKind.Utc)
                            mySj.nextFireTime = TimeZoneInfo.ConvertTimeFromUtc(myUTCDate, TimeZoneInfo.Local)
                        End If
                        If myTrigger.GetPreviousFireTimeUtc.HasValue Then
                            Dim myUTCDate = New DateTime(myTrigger.GetPreviousFireTimeUtc.Value.Ticks, DateTimeKind.Utc)
                            mySj.previousFireTime = TimeZoneInfo.ConvertTimeFromUtc(myUTCDate, TimeZoneInfo.Local)
                        End If
                        WriteToEventLog($"Scheduled Job: {mySj.ID} - {mySj.Name} - {mySj.nextFireTime.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)} - {mySj.previousFireTime.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)}", EventLogEntryType.Information, _sEventLogName, _sSource, False)
                    Next
                Next
            Next
        Catch ex As Exception
            WriteToEventLog(ex.ToString, EventLogEntryType.Error, _sEventLogName, _sSource, False)
        End Try
    End Sub

    Public Async Sub GetRunningJobs()
        Try
            ' Check if scheduler is in a valid state before using it
            If sched Is Nothing Then
                WriteToEventLog("Scheduler is null - cannot get running jobs", EventLogEntryType.Warning, _sEventLogName, _sSource, False)
                Return
            End If

            If sched.IsShutdown Then
                WriteToEventLog("Scheduler is shutdown - cannot get running jobs", EventLogEntryType.Warning, _sEventLogName, _sSource, False)
                Return
            End If

            If Not sched.IsStarted Then
                WriteToEventLog("Scheduler is not started - cannot get running jobs", EventLogEntryType.Warning, _sEventLogName, _sSource, False)
                Return
            End If

            ' Lists only the jobs that are running right now. An empty list is reported and ends
            ' the method.
            Dim myJs As IReadOnlyCollection(Of IJobExecutionContext) = Await sched.GetCurrentlyExecutingJobs()
            If myJs.Count = 0 Then
                WriteToEventLog("No Schedules Running", EventLogEntryType.Information, _sEventLogName, _sSource, False)
                Return
            End If
            For Each myJ As IJobExecutionContext In myJs
                Dim mySj As New ScheduledJobs
                mySj.ID = myJ.JobDetail.JobDataMap.GetInt("ID").ToString
                mySj.Name = myJ.JobDetail.Description
                If myJ.NextFireTimeUtc.HasValue Then
                    Dim myUTCDate = New DateTime(myJ.NextFireTimeUtc.Value.Ticks, DateTimeKind.Utc)
                    mySj.nextFireTime = TimeZoneInfo.ConvertTimeFromUtc(myUTCDate, TimeZoneInfo.Local)
                End If
                If myJ.PreviousFireTimeUtc.HasValue Then
                    Dim myUTCDate = New DateTime(myJ.PreviousFireTimeUtc.Value.Ticks, DateTimeKind.Utc)
                    mySj.previousFireTime = TimeZoneInfo.ConvertTimeFromUtc(myUTCDate, TimeZoneInfo.Local)
                End If
                WriteToEventLog($"Running Job: {mySj.ID} - {mySj.Name} - {mySj.nextFireTime.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)} - {mySj.previousFireTime.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)}", EventLogEntryType.Information, _sEventLogName, _sSource, False)

            Next
        Catch ex As Exception
            WriteToEventLog($"Error getting running jobs: {ex.Message}", EventLogEntryType.Error, _sEventLogName, _sSource, False)
        End Try
    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' dispose managed state (managed objects)
                If sched IsNot Nothing Then
                    ' This shutdown is not awaited, so running jobs may still be stopping after
                    ' Dispose returns.
                    sched.Shutdown()
                    sched = Nothing
                End If
                If schedFact IsNot Nothing Then
                    schedFact = Nothing
                End If
            End If

            Me.disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in 'Dispose(disposing As Boolean)' method
        Dispose(True)
    End Sub


End Class
End Namespace
