Imports QuareTor.Logging

''' <summary>
''' In-memory table of UTC deadlines and timestamps, keyed by the constants below. Values are
''' persisted as tick counts through the settings store.
''' </summary>
Public Class TimeTable

    Public Const NEXT_SYNC As String = "next_sync"                          ' next time to check the sync
    Public Const LAST_SYNC As String = "last_sync"                          ' last time a sync had been done
    Public Const NEXT_LOGIN As String = "next_login"                        ' next time to retrieve new login
    Public Const NEXT_REINDEX As String = "next_reindex"                    ' next time to reindex the files
    Public Const NEXT_SEND_SCHEDULER_STATE As String = "next_send_scheduler_state"    ' next time to send it schedule to QuareTor
    Public Const NEXT_SOFTWARE_UPDATE As String = "next_software_update"    ' next time to check for product updates
    Public Const NEXT_HOUSE_KEEPING As String = "next_house_keeping"        ' next time to do house keeping
    Public Const NEXT_RECORDER_UPDATE As String = "next_recorder_update"    ' next time to update the recorders
    Public Const NEXT_CHECK_SCHEDULED As String = "next_check_scheduled"    ' next time to query scheduled items
    Public Const NEXT_DISABLE_INBAND As String = "next_disable_inband"      ' next time to disable in band
    Public Const LAST_SCHEDULER_UPDATE As String = "last_scheduler_update"  ' last recorder change received
    Public Const NEXT_SUBMIT_REPORT As String = "next_submit_report"        ' next time to submit a report
    Public Const NEXT_FULL_SYNC As String = "next_full_sync"                ' next time to sync tasks full program details
    Public Const NEXT_INTERNET_CHECK As String = "next_internet_check"      ' next time to check the internet connection

    ''' <summary>
    ''' Used when a time was never stored or cannot be read back. A key holding the epoch always
    ''' counts as expired.
    ''' </summary>
    Public Shared ReadOnly UNIX_EPOCH As DateTime = New DateTime(1970, 1, 1, 0, 0, 0, 0, DateTimeKind.Utc)

    ' EVENTS ----------------------------------------------------------------------------------------
    Public Delegate Sub OnTimeTableChangedEventHandler(key As String)
    Public Shared Event OnTimeTableChanged As OnTimeTableChangedEventHandler

    ' GET / SET -------------------------------------------------------------------------------------
    Public Shared Sub SetTimeout(key As String, mins As Integer, Optional saveValue As Boolean = True)
        ' The deadline is now plus mins, in UTC. For example, mins = 30 at 10:00 UTC gives 10:30
        ' UTC. Zero or negative mins makes the key expire at once. With saveValue False the new
        ' time is lost on restart unless Save or SaveAll runs later. The event is raised after the
        ' save.
        Dim timeout_utc As DateTime = DateTime.UtcNow.AddMinutes(mins)
        _timers(key) = timeout_utc
        If (saveValue) Then Save(key)
        Log.Debug("{0} set to {1} Localtime", key, timeout_utc.ToLocalTime().ToString("dd/MM/yyyy HH:mm"))
        RaiseEvent OnTimeTableChanged(key)
    End Sub


    Public Shared Function Expired(key As String) As Boolean
        ' A deadline equal to the current time already counts as expired.
        Return DateTime.Compare(GetTimeout(key), DateTime.UtcNow) <= 0
    End Function

    Public Shared ReadOnly Property GetTimeout(key As String) As DateTime
        Get
            ' A key that was never loaded or set holds Nothing, which CDate turns into
            ' DateTime.MinValue, so it reads as expired. NEXT_LOGIN, NEXT_REINDEX,
            ' NEXT_SUBMIT_REPORT and NEXT_FULL_SYNC are not part of LoadAll.
            Return CDate(_timers.Item(key))
        End Get
    End Property

    Public Shared ReadOnly Property GetLastSchedulerUpdate() As DateTime
        Get
            Return GetTimeout(LAST_SCHEDULER_UPDATE)
        End Get
    End Property

    Public Shared ReadOnly Property GetNextSyncTime() As DateTime
        Get
            Return GetTimeout(NEXT_SYNC)
        End Get
    End Property

    Public Shared ReadOnly Property GetLastSyncTime() As DateTime
        Get
            Return GetTimeout(LAST_SYNC)
        End Get
    End Property

    ''' <summary>
    ''' Records when the last successful sync happened
    ''' </summary>
    Public Shared Sub SetLastSyncTime(ByVal syncTime As DateTime)
        ' Neither saves nor raises OnTimeTableChanged. On Save, a Local or Unspecified value is
        ' converted to UTC as if it were local time.
        _timers(LAST_SYNC) = syncTime
    End Sub

    ''' <summary>
    ''' Makes a sync and an internet check due immediately and pushes the full sync one day out.
    ''' Nothing is saved or announced until Save or SaveAll runs.
    ''' </summary>
    Public Shared Sub ResetSync()
        _timers(NEXT_INTERNET_CHECK) = DateTime.UtcNow
        _timers(LAST_SYNC) = UNIX_EPOCH      ' We have not synced in EVER
        _timers(NEXT_SYNC) = DateTime.UtcNow
        _timers(NEXT_FULL_SYNC) = DateTime.UtcNow.AddDays(1)
    End Sub

    Private Shared _timers As Hashtable = New Hashtable
    Public Shared Function Load(key As String) As DateTime
        ' Default to the epoch date
        Dim epoch_ticks As Long = UNIX_EPOCH.Ticks
        Dim time_date_utc As DateTime = New DateTime
        Try
            ' The stored value is a tick count. A count outside DateTime's range throws, and the
            ' catch falls back to the epoch.
            time_date_utc = New DateTime(Common.SafeLoadSetting(Of Long)(key, epoch_ticks), DateTimeKind.Utc)
        Catch ex As Exception
            time_date_utc = New DateTime(epoch_ticks, DateTimeKind.Utc)
        End Try
        _timers(key) = time_date_utc
        Return time_date_utc
    End Function

    Public Shared Sub LoadAll()

        ' what time we are reading though
        Load(NEXT_SYNC)
        Load(LAST_SYNC)
        Load(NEXT_SEND_SCHEDULER_STATE)
        Load(NEXT_SOFTWARE_UPDATE)
        Load(NEXT_HOUSE_KEEPING)
        Load(NEXT_RECORDER_UPDATE)
        Load(NEXT_CHECK_SCHEDULED)
        Load(NEXT_DISABLE_INBAND)
        Load(LAST_SCHEDULER_UPDATE)
        Load(NEXT_INTERNET_CHECK)

    End Sub

    Public Shared Sub Save(key As String)
        ' Written as UTC ticks so that Load can rebuild the value with DateTimeKind.Utc.
        SaveSetting(key, CDate(_timers.Item(key)).ToUniversalTime.Ticks)
    End Sub

    Public Shared Sub SaveAll()
        ' Lists the same keys as LoadAll, so every saved time is read back on the next load.
        Save(NEXT_SYNC)
        Save(LAST_SYNC)
        Save(NEXT_SEND_SCHEDULER_STATE)
        Save(NEXT_SOFTWARE_UPDATE)
        Save(NEXT_HOUSE_KEEPING)
        Save(NEXT_RECORDER_UPDATE)
        Save(NEXT_CHECK_SCHEDULED)
        Save(NEXT_DISABLE_INBAND)
        Save(LAST_SCHEDULER_UPDATE)
        Save(NEXT_INTERNET_CHECK)
    End Sub

End Class
