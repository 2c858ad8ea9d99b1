Imports System.IO

''' <summary>
''' Receives each log line whose level is among those it asks for.
''' </summary>
Public Interface ILogViewer
    Sub Append(ByVal logTime As Date, ByVal level As Logger.LogLevels, ByVal text As String)
    Function LogLevels() As Integer
End Interface

''' <summary>
''' Writes timestamped lines to a log file and hands them on to an optional viewer.
''' </summary>
Public Class Logger

    <Flags()>
    Public Enum LogLevels
        Debug = 1
        Info = 2
        Warning = 4
        [Error] = 8
        All = Debug Or Info Or Warning Or [Error]
    End Enum

    Private ReadOnly _lock As New Object()
    Private ReadOnly _path As String
    Private ReadOnly _auto_flush As Boolean
    Private _writer As StreamWriter
    Private _viewer As ILogViewer

    Public Sub New(ByVal path As String, ByVal append As Boolean, ByVal autoFlush As Boolean)
        _path = path
        _auto_flush = autoFlush
        Open(append)
    End Sub

    Private Sub Open(ByVal append As Boolean)
        _writer = New StreamWriter(New FileStream(_path, If(append, FileMode.Append, FileMode.Create), FileAccess.Write, FileShare.ReadWrite))
        _writer.AutoFlush = _auto_flush
    End Sub

    Public Sub SetLogViewer(ByVal viewer As ILogViewer, ByVal enabled As Boolean)
        _viewer = If(enabled, viewer, Nothing)
    End Sub

    Public Sub Debug(ByVal format As String, ByVal ParamArray args As Object())
        Write(LogLevels.Debug, format, args)
    End Sub

    Public Sub Info(ByVal format As String, ByVal ParamArray args As Object())
        Write(LogLevels.Info, format, args)
    End Sub

    Public Sub Warn(ByVal format As String, ByVal ParamArray args As Object())
        Write(LogLevels.Warning, format, args)
    End Sub

    Public Sub [Error](ByVal format As String, ByVal ParamArray args As Object())
        Write(LogLevels.Error, format, args)
    End Sub

    Public Sub Exception(ByVal ex As Exception, Optional ByVal level As LogLevels = LogLevels.Error)
        Write(level, ex.ToString(), Nothing)
    End Sub

    Private Sub Write(ByVal level As LogLevels, ByVal format As String, ByVal args As Object())
        Dim text As String = If(args Is Nothing OrElse args.Length = 0, format, String.Format(format, args))
        Dim time As Date = Now
        SyncLock _lock
            If _writer IsNot Nothing Then
                _writer.WriteLine("{0:yyyy-MM-dd HH:mm:ss.fff} [{1}] {2}", time, level, text)
            End If
        End SyncLock
        ' The viewer is called outside the lock: it may wait on another thread that logs too.
        Dim viewer As ILogViewer = _viewer
        If viewer IsNot Nothing AndAlso (viewer.LogLevels() And level) <> 0 Then
            viewer.Append(time, level, text)
        End If
    End Sub

    ''' <summary>
    ''' Bytes written to the log file so far.
    ''' </summary>
    Public Function Size() As Long
        SyncLock _lock
            If _writer Is Nothing Then Return 0
            _writer.Flush()
            Return _writer.BaseStream.Length
        End SyncLock
    End Function

    ''' <summary>
    ''' Moves the current file to target and starts a new one; nothing moves when target is the
    ''' log's own path.
    ''' </summary>
    Public Sub Rotate(ByVal target As String)
        SyncLock _lock
            If String.Equals(Path.GetFullPath(target), Path.GetFullPath(_path), StringComparison.OrdinalIgnoreCase) Then
                _writer.Flush()
                Return
            End If
            _writer.Close()
            If File.Exists(target) Then File.Delete(target)
            File.Move(_path, target)
            Open(False)
        End SyncLock
    End Sub

    Public Sub Close()
        SyncLock _lock
            If _writer IsNot Nothing Then
                _writer.Close()
                _writer = Nothing
            End If
        End SyncLock
    End Sub

End Class
