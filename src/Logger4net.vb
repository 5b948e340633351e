Imports System.IO
Imports System.Net
Imports log4net
Imports log4net.Appender
Imports log4net.Layout
Imports log4net.Repository.Hierarchy

''' <summary>
''' Shared helpers that wire log4net loggers to file and syslog appenders in code.
''' </summary>
Public Class Logger4net
    Private Const Pattern As String = "%date [%thread] %-5level %logger - %message%newline"

    Public Shared Sub SetLevel(loggerName As String, level As String)
        Dim repo = CType(LogManager.GetRepository(), Hierarchy)
        CType(repo.GetLogger(loggerName), Logger).Level = repo.LevelMap(level)
        repo.Configured = True
    End Sub

    ''' <summary>
    ''' Date-rolling file appender. MinimalLock opens the file only while writing, so several
    ''' appenders (one per connection) can share one log file.
    ''' </summary>
    Public Shared Function CreateFileAppender(name As String, file As String) As IAppender
        Dim layout As New PatternLayout(Pattern)
        layout.ActivateOptions()
        Dim appender As New RollingFileAppender With {
            .Name = name,
            .File = file.Replace("\"c, Path.DirectorySeparatorChar),
            .AppendToFile = True,
            .RollingStyle = RollingFileAppender.RollingMode.Date,
            .DatePattern = ".yyyy-MM-dd",
            .StaticLogFileName = True,
            .LockingModel = New FileAppender.MinimalLock(),
            .Layout = layout
        }
        appender.ActivateOptions()
        Return appender
    End Function

    ''' <summary>
    ''' Syslog over UDP to host:port.
    ''' </summary>
    Public Shared Function CreateUDPAppender(name As String, host As String, port As String) As IAppender
        Dim address As IPAddress = Nothing
        If Not IPAddress.TryParse(host, address) Then
            address = Dns.GetHostAddresses(host).First(Function(a) a.AddressFamily = Sockets.AddressFamily.InterNetwork)
        End If
        Dim layout As New PatternLayout(Pattern)
        layout.ActivateOptions()
        Dim appender As New RemoteSyslogAppender With {
            .Name = name,
            .RemoteAddress = address,
            .RemotePort = CInt(port),
            .Layout = layout
        }
        appender.ActivateOptions()
        Return appender
    End Function

    ''' <summary>
    ''' The logger stops passing events to the root's console appenders, which every
    ''' BasicConfigurator.Configure call adds again. An appender of the same name and kind is
    ''' replaced, so a restart's OnStart does not add its file appenders a second time.
    ''' </summary>
    Public Shared Sub AddAppender2(log As ILog, appender As IAppender)
        Dim l = CType(log.Logger, Logger)
        l.Additivity = False
        Dim old = l.Appenders.Cast(Of IAppender).FirstOrDefault(Function(a) a.Name = appender.Name AndAlso a.GetType() Is appender.GetType())
        If old IsNot Nothing Then RemoveAppender2(log, old)
        l.AddAppender(appender)
    End Sub

    Public Shared Sub RemoveAppender2(log As ILog, appender As IAppender)
        CType(log.Logger, Logger).RemoveAppender(appender)
        appender.Close()
    End Sub
End Class
