' Runs as a service that hosts a list of TZDUnit delay players and connects them to a LiteDB user
' store, log4net loggers, a Settings.xml file, a licence check, a web server, a TCP control
' server, a GPIO link, blade connections and an optional emberplus listener. OnStart reads the
' global settings and mail groups and starts the TCP control server. It then runs LoadSettings on
' its own STA thread, which checks the licence, builds one TZDUnit per DelayUnit node up to the
' licensed count and, on the first load only, starts the web, command list, GPIO, blade and
' listener threads. Units report back through shared handlers (SaveSettings, UpdateAxia, UpdateWS,
' UpdateEmber), while incoming GPIO and blade lines are parsed and routed to the units whose
' control ports match. SaveSettings rebuilds the XML from in-memory state and LoadPlayerSettings
' reads it back by element name and child position, so the two must change together.
Option Compare Text
Imports System.IO
Imports System.ServiceProcess
Imports System.Timers
Imports TreeksLicensingLibrary2.EasyIntegration
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Threading
Imports log4net
Imports log4net.Config
Imports System.Xml
Imports LiteDB
Imports MailKit.Net.Smtp

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class TimeZoneDelay
    Inherits System.ServiceProcess.ServiceBase

    Private components As System.ComponentModel.IContainer

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Components are released only when disposing is true; the base Dispose sits in
            ' Finally so it still runs if a component throws.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase
        ' One instance is handed to ServiceBase.Run, which passes it to the service control
        ' manager and blocks until the service ends.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New TimeZoneDelay}
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    Friend WithEvents TimeZoneDelayService As System.ServiceProcess.ServiceController

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TimeZoneDelayService = New System.ServiceProcess.ServiceController()
        '
        'TimeZoneDelayService
        '
        Me.ServiceName = "TimeZoneDelayService"
    End Sub

    ''' <summary>
    ''' Opened by LoadDatabase and passed to the web server in StartHttp; TryLoadCert and StartHttp
    ''' also use its sslcertificates collection.
    ''' </summary>
    Public db As LiteDatabase
    <JsonIgnore>
    Public AxiaGPIOThread As Thread 'Axia VDL Monitor Thread
    Public LicenceCheck As Thread 'Licence Checking Thread
    Public axiagpio As TCPConnection 'Axia VDL TCPConnection
    Public WSThread As Thread 'Wheatstone Status Monitor Thread
    <JsonIgnore>
    Public HTTPThread As Thread 'HTTP Server for the WebInterface
    <JsonIgnore>
    Public WebSocket As Thread 'Websocket object to handle the status updates for websockets
    <JsonIgnore>
    Public TZDUnitThread As Thread 'Server thread for Loading Delay Units
    <JsonIgnore>
    Public TcpControlThread As Thread 'Server thread for handling tcpControl connections
    Public emberplusthread As Thread
    <JsonIgnore>
    Public commandListThread As Thread
    Public TCPControlPort As Integer = 5002
    ''' <summary>
    ''' The same list object is passed to the TCP control server, web server, command list,
    ''' emberplus listener, ASIO output and every reload; additions and bulk clears take SyncLock on
    ''' it.
    ''' </summary>
    Public TZDUnits As New DelayList(Of TZDUnit) 'List of current TZDUnit Objects loaded by the service
    <JsonIgnore>
    Public Shared logger As ILog 'Log4net logger object
    Public axialogger As ILog 'used to log axia related activities
    Public wslogger As ILog 'Used to log Wheatstone requests/responses

    ''' <summary>
    ''' LoadSettings sets a 24-hour interval and CheckLogPurge as the handler on first load;
    ''' CheckLogPurge stops and restarts it around each purge.
    ''' </summary>
    Public logpurge As New Timers.Timer 'Timer object to handle purging of log files AFTER so many dayss 
    ''' <summary>
    ''' Declared WithEvents so SendWSHeartBeat handles its Elapsed every 30000 ms once StartWS has
    ''' started it.
    ''' </summary>
    Public WithEvents wsheartbeat As New Timers.Timer(30000)
    Public http As Http 'Local HTTP Server for Status Updates and JSON api
    ''' <summary>
    ''' LoadSettings arms it with a 24-hour interval for expiring, demo or missing licences; each
    ''' tick runs CheckLicence, and DisableLicenceCheckTimer stops it.
    ''' </summary>
    Public licencetimer As New Timers.Timer 'Licence Checking Timer
    Public webTheme As Integer = 0 'Theme for Web Console
    Public WebPort As Integer = 83 'Port for Web Console - Default Port
    <JsonIgnore>
    Public smtpClient As SmtpClient
    ''' <summary>
    ''' This queue is handed to ccAsioOut when LoadSettings creates it; units add their output index
    ''' to it through their ClearAsioOutput event.
    ''' </summary>
    Public AsioClear As New Queue(Of AsioClearObject) 'Queue used to store which delay units need to have their outputs cleared
    Public tcpControlServer As tcpServer 'tcpServer object - Handles Sevice and Build Server Data Output

    ''' <summary>
    ''' GetMailGroups appends to this list on every start, so OnStop clears it; mailsettings wraps
    ''' the same list and SaveSettings writes it back.
    ''' </summary>
    Public mailGroups As New List(Of EmailGroup) 'List of email groups - Delay units send messages to selected groups depending on what Unit treshold (Delay catchup)

    ''' <summary>
    ''' These six values are filled by GetMailGroups and copied once into an EmailServerSettings in
    ''' OnStart; SaveSettings writes from that copy, not from these fields.
    ''' </summary>
    Public mailServer As String = ""
    Public mailPort As String = ""
    Public mailAuth As Boolean = False
    Public mailUser As String = ""
    Public mailPass As String = ""
    Public mailFrom As String = ""
    Private _serverTimeZone As String = "00:00"
    ''' <summary>
    ''' Passed as the first argument to each TLLInterface created in LoadSettings and
    ''' CheckLicenceThreaded.
    ''' </summary>
    Dim bytInitChunk As Byte() = System.Text.Encoding.ASCII.GetBytes("LICENSE_INIT_CHUNK_PLACEHOLDER")
    Dim mailsettings As EmailSettings 'EmailSettings object to pass to TZDUnits and also the web interface enabling changes to the email groups
    ''' <summary>
    ''' Stored as sortingMode; OnStart accepts either the member name or its number.
    ''' </summary>
    Public Enum Sorting
        NAME_ASC
        NAME_DESC
        ID_ASC
        ID_DESC
    End Enum
    Public sortingoptions As Sorting = Sorting.ID_DESC
    ''' <summary>
    ''' Age limit in days for CheckLogPurge; a file goes only when its age is strictly greater than
    ''' this.
    ''' </summary>
    Public keepsLogsForDays As Integer = 14
    Public tlli As TreeksLicensingLibrary2.EasyIntegration.TLLInterface
    ''' <summary>
    ''' Licensed unit count from Helpers.GetPlayerCount; LoadSettings loads at most this many
    ''' DelayUnit nodes, so zero loads none.
    ''' </summary>
    Public PlayerCount As Integer = 0
    ''' <summary>
    ''' Created once on first load in LoadSettings and assigned to each unit, the web server and the
    ''' TCP control server; CheckLicenceThreaded updates its isValid and PlayerCount.
    ''' </summary>
    Private Shared EPLicence As Licence
    ''' <summary>
    ''' Port number to the last five-character pin state, filled from GPO and GPI lines and cleared
    ''' whenever the GPIO link drops or errors.
    ''' </summary>
    Public gpolist As New Dictionary(Of Integer, String)
    Public gpilist As New Dictionary(Of Integer, String)
    ''' <summary>
    ''' Consecutive name-resolution failures seen by CheckLicenceThreaded; the expiry answer and a
    ''' successful answer reset it, a revocation does not.
    ''' </summary>
    Public licencConnectFail As Integer = 0
    Public defaultEncodingRate As Integer = 320
    Public useSSL As Boolean = False
    Public sslCertPath As String = ""
    Dim sslcert As System.Security.Cryptography.X509Certificates.X509Certificate2
    ''' <summary>
    ''' Holds the GPIO link state (useAxia, AxiaConnected and the counters from a VER reply) and is
    ''' sent whole to web clients after each VER reply.
    ''' </summary>
    Public AxiaGpioObj As New AxiaGPIO
    Public sslCertPass As String = ""
    ''' <summary>
    ''' OnStart may set this from the settings file before LoadSettings runs; LoadSettings switches
    ''' it to WAVEOUT when no ASIO driver is found.
    ''' </summary>
    Public waveMode As TZDUnit.WaveOutputMode = TZDUnit.WaveOutputMode.WAVEOUT
    Public _asioout As ccAsioOut 'ccAsioOut object - load ASIO Driver and Audio Inputs to playback audio
    ''' <summary>
    ''' Maps each blade group to its connection; wsServerGroup lists the groups to connect, and
    ''' StartWS adds an entry for any group missing here. Lookups use the group objects held in
    ''' wsServerGroup as keys.
    ''' </summary>
    Public wheatstoneblades As New Dictionary(Of WSServerGroup, TCPConnection)
    Public wsServerGroup As New List(Of WSServerGroup)
    Public sliocount As Integer = 0
    Public useEmberPlus As Boolean = False
    Public emberplus As GlowListener
    Public sampleRateRecording As New Queue(Of sampleRateRecord)

    ''' <summary>
    ''' Default buffer for new units and the value SaveSettings stores as fileStorageBuffer; 24
    ''' hours, which TimeSpan writes as 1.00:00:00.
    ''' </summary>
    Public _defaultBufferSize As TimeSpan = New TimeSpan(24, 0, 0)
    Public _defaultFiles As Integer = 16
    ''' <summary>
    ''' Default folder for new units and the folder that receives samplerate.bin; starts as the
    ''' application directory.
    ''' </summary>
    Public _defaultLocations As String = My.Application.Info.DirectoryPath

    ''' <summary>
    ''' Created on commandListThread by startCommandList; OnStop stops it only when it exists.
    ''' </summary>
    Public commandTimer As threadedCommandList

    ''' <summary>
    ''' Backing field for syslogEnabled; changes go through the property so the UDP appender follows
    ''' the flag.
    ''' </summary>
    Private _syslogEnabled As Boolean = False
    Public syslogServer As String = "127.0.0.1"
    Public syslogPort As String = "514"
    ''' <summary>
    ''' The UDP appender currently attached to logger, if any; enableUDPAppender replaces it.
    ''' </summary>
    Dim udpAppender As log4net.Appender.IAppender

    Public asioDriver As String = ""

    ''' <summary>
    ''' Counts RestartService events from the control server; BeginTcpServer restarts only while the
    ''' count is below 6, so the fifth event is the last that restarts and the sixth does nothing.
    ''' </summary>
    Public tcpControlFail As Integer = 0

    ''' <summary>
    ''' LoadSettings fills this from the serverTimeZone node, and SaveSettings writes it back when
    ''' that node exists.
    ''' </summary>
    Public Property serverTimeZone As String
        Get
            Return _serverTimeZone
        End Get
        Set(value As String)
            _serverTimeZone = value
        End Set
    End Property

    Public Property syslogEnabled As Boolean
        Get
            Return _syslogEnabled
        End Get
        Set(value As Boolean)
            ' Assigning the current value does nothing, so changing syslogServer or syslogPort
            ' while enabled needs updateUDPAppender. True attaches a UDP appender to syslogServer
            ' and syslogPort; False detaches it.
            If value = _syslogEnabled Then
                Return
            Else
                If value = True Then
                    _syslogEnabled = True
                    enableUDPAppender(syslogServer, syslogPort)
                Else
                    _syslogEnabled = False
                    disableUDPAppender()
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' The order matters: the database opens first, the loggers exist before CreateSettings logs,
    ''' the settings file gives ports and modes, mail groups and blade groups are loaded, then the
    ''' TCP server and the unit loader start on their own threads so OnStart itself does not wait
    ''' for units.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Debugger.Launch is not implemented under Mono and would stop the start there.
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then Debugger.Launch()
        ' An argument containing delaystart is read as /delaystart=<ms>; for /delaystart=5000 the
        ' prefix is stripped and the text 5000 is converted for Thread.Sleep, delaying start by 5
        ' seconds. Text that is not a number throws.
        If args.Count > 0 Then
            For i = 0 To args.Count - 1
                If args(i).Contains("delaystart") = True Then
                    System.Threading.Thread.Sleep(args(i).Replace("/delaystart=", ""))
                End If
            Next
        End If



        LoadDatabase()
        logger = LogManager.GetLogger("TimeDelayLogger")
        BasicConfigurator.Configure()
        ' Each named logger gets its own level and file: the main logger takes every level into
        ' logs, the GPIO and blade loggers take INFO and above into logs\externalcontrol.
        Logger4net.SetLevel("TimeDelayLogger", "ALL")
        Dim delayFileAppender As log4net.Appender.IAppender = Logger4net.CreateFileAppender("DelayLogger", System.AppDomain.CurrentDomain.BaseDirectory & "\logs\TimeZoneDelayService.log")
        Logger4net.AddAppender2(logger, delayFileAppender)

        axialogger = LogManager.GetLogger("AxiaLogger")
        BasicConfigurator.Configure()
        Logger4net.SetLevel("AxiaLogger", "INFO")
        Dim axiaFileAppender As log4net.Appender.IAppender = Logger4net.CreateFileAppender("AxiaLogger", System.AppDomain.CurrentDomain.BaseDirectory & "\logs\externalcontrol\axia.log")
        Logger4net.AddAppender2(axialogger, axiaFileAppender)

        wslogger = LogManager.GetLogger("WheatstoneLogger")
        BasicConfigurator.Configure()
        Logger4net.SetLevel("WheatstoneLogger", "INFO")
        Dim wheatstoneFileAppender As log4net.Appender.IAppender = Logger4net.CreateFileAppender("WheatstoneLogger", System.AppDomain.CurrentDomain.BaseDirectory & "\logs\externalcontrol\wheatstone.log")
        Logger4net.AddAppender2(wslogger, wheatstoneFileAppender)

        logger.Info("Starting Timzone Delay Service")
        logger.Info(System.Reflection.Assembly.GetExecutingAssembly.GetName.Version)
        ' A missing Settings.xml is written with defaults before loading; LoadSettings repeats the
        ' same check on its own thread.
        If Not File.Exists(My.Application.Info.DirectoryPath & "\Settings.xml") Then
            CreateSettings()
        End If

        Dim doc As XmlDocument = New XmlDocument()
        doc.Load(My.Application.Info.DirectoryPath & "\Settings.xml")
        ' Every global node is optional here and an absent one keeps the field default (WebPort
        ' 83, TCPControlPort 5002, waveMode WAVEOUT); text is converted implicitly, so a
        ' non-numeric port throws and stops OnStart.
        If doc.SelectSingleNode("/configuration/globalSettings/webPort") IsNot Nothing Then
            WebPort = doc.SelectSingleNode("/configuration/globalSettings/webPort").InnerText
        End If
        If doc.SelectSingleNode("/configuration/globalSettings/asioDriver") IsNot Nothing Then
            asioDriver = doc.SelectSingleNode("/configuration/globalSettings/asioDriver").InnerText
        End If
        If doc.SelectSingleNode("/configuration/globalSettings/waveMode") IsNot Nothing Then
            ' [Enum].Parse takes the member name, such as ASIO, or its number; CInt turns the
            ' boxed result into the enum value.
            waveMode = CInt([Enum].Parse(GetType(TZDUnit.WaveOutputMode), doc.SelectSingleNode("/configuration/globalSettings/waveMode").InnerText))
        End If
        If doc.SelectSingleNode("/configuration/globalSettings/tcpControl") IsNot Nothing Then
            TCPControlPort = doc.SelectSingleNode("/configuration/globalSettings/tcpControl").InnerText
        End If
        If doc.SelectSingleNode("/configuration/globalSettings/sortingMode") IsNot Nothing Then
            sortingoptions = CInt([Enum].Parse(GetType(Sorting), doc.SelectSingleNode("/configuration/globalSettings/sortingMode").InnerText))
        End If
        If doc.SelectSingleNode("/configuration/globalSettings/useSSL") IsNot Nothing Then
            useSSL = doc.SelectSingleNode("/configuration/globalSettings/useSSL").InnerText
        End If
        If doc.SelectSingleNode("/configuration/globalSettings/sslCertPath") IsNot Nothing Then
            sslCertPath = doc.SelectSingleNode("/configuration/globalSettings/sslCertPath").InnerText
        End If
        If doc.SelectSingleNode("/configuration/globalSettings/sslCertPass") IsNot Nothing Then
            sslCertPass = doc.SelectSingleNode("/configuration/globalSettings/sslCertPass").InnerText
        End If
        ' GetMailGroups must run before mailsettings is built below; GetWSBlades only fills
        ' wsServerGroup, and connections come later from StartWS.
        GetMailGroups(doc)
        GetWSBlades(doc)

        ' mailsettings is made once here and passed to every unit and the web server, so it has to
        ' exist before the loader thread starts creating units.
        Dim serverSettings As New EmailServerSettings With {.mailfrom = Me.mailFrom, .auth = Me.mailAuth, .pass = Me.mailPass, .port = Me.mailPort, .server = Me.mailServer, .user = Me.mailUser}
        mailsettings = New EmailSettings With {
            .emailGroups = mailGroups,
            .Server = serverSettings
        }

        AddHandler TZDUnits.OnAdd, AddressOf TZDUnits_OnAdd
        AddHandler TZDUnits.Empty, AddressOf TZDUnits_Empty

        doc = Nothing

        ' The control server starts before units are loaded and holds the same TZDUnits list,
        ' which fills in as LoadSettings runs.
        LoadTcpControlPorts()

        ' reload False tells LoadSettings to also set up the timers, the licence and the web,
        ' GPIO, blade and listener threads.
        TZDUnitThread = New Threading.Thread(AddressOf LoadSettings)
        TZDUnitThread.SetApartmentState(ApartmentState.STA)

        TZDUnitThread.Start(New ReloadSettings With {.delayunits = TZDUnits, .reload = False})
    End Sub

    ''' <summary>
    ''' Stops the web server, aborts its thread and runs StartHttp on a new thread, which reloads
    ''' the certificate and port. If any step throws, for example because http is Nothing, the catch
    ''' still starts a new thread.
    ''' </summary>
    Sub ReloadWebServer()
        Try
            http.Stop()

            HTTPThread.Abort()
            HTTPThread = Nothing
            http = Nothing

            HTTPThread = New Threading.Thread(AddressOf Me.StartHttp)
            HTTPThread.Start()

        Catch ex As Exception
            HTTPThread = New Threading.Thread(AddressOf Me.StartHttp)
            HTTPThread.Start()
        End Try

    End Sub

    ''' <summary>
    ''' disableUDPAppender runs first so repeated calls leave one UDP appender attached, now sending
    ''' to host and port.
    ''' </summary>
    Sub enableUDPAppender(ByVal host As String, Optional port As String = "514")
        disableUDPAppender()
        udpAppender = Nothing
        udpAppender = Logger4net.CreateUDPAppender("DelayLogger", host, port)
        Logger4net.AddAppender2(logger, udpAppender)
        logger.Debug("External Syslog Enabled")
    End Sub

    Sub disableUDPAppender()
        ' Nothing is removed when no UDP appender has been created yet.
        If udpAppender IsNot Nothing Then
            Logger4net.RemoveAppender2(logger, udpAppender)
        End If
    End Sub

    Sub updateUDPAppender(ByVal host As String, Optional port As String = "514")
        enableUDPAppender(host, port)
    End Sub
    ''' <summary>
    ''' Opens tzdserver.db beside the executable with Upgrade=true and makes sure an account named
    ''' admin exists; when none is found one is inserted with isAdmin set and the default password
    ''' stored through PasswordHash.Encode.
    ''' </summary>
    Sub LoadDatabase()
        ' A restart opens the file again; LiteDB holds it exclusively until disposed.
        db?.Dispose()
        db = New LiteDatabase("Filename=" & System.AppDomain.CurrentDomain.BaseDirectory & "\tzdserver.db;Upgrade=true")

        ' Get a collection (or create, if doesn't exist)
        Dim users = db.GetCollection(Of tzduser)("users")

        ' EnsureIndex leaves an existing index as it is, so calling it on every start does not
        ' rebuild it.
        users.EnsureIndex(Function(x) x.Username)
        ' Skip 0 and limit Integer.MaxValue return every match; a count below one means no admin
        ' exists.
        If users.Find(Function(x) x.Username.Equals("admin"), 0, Integer.MaxValue).Count < 1 Then
            Dim newUser = New tzduser With {
                            .isAdmin = True,
                            .Username = "admin",
                            .Password = PasswordHash.Encode("password")
                        }
            users.Insert(newUser)
        End If
    End Sub
    ''' <summary>
    ''' Starts BeginTcpServer on a new thread with the port as its argument; the RestartService
    ''' handler calls this again to bring the server back.
    ''' </summary>
    Sub LoadTcpControlPorts()
        TcpControlThread = New System.Threading.Thread(AddressOf BeginTcpServer)
        TcpControlThread.Start(TCPControlPort)

    End Sub

    ''' <summary>
    ''' Builds the control server over the shared unit list, relays its websocket text to the web
    ''' server and restarts it on RestartService. Any exception, including one from Listen, is
    ''' swallowed and ends this thread.
    ''' </summary>
    Sub BeginTcpServer(port As Integer)
        Try
            tcpControlServer = New tcpServer(port, TZDUnits)
            tcpControlServer.EPLicence = EPLicence
            ' http is checked on each message because the web server starts later than this and
            ' can be replaced by ReloadWebServer.
            AddHandler tcpControlServer.WebsocketSend, Sub(str As String)
                                                     If Not http Is Nothing Then
                                                         http.BroadcastMessage(str)
                                                     End If
                                                 End Sub
            ' Each restart stops the current listener and starts a fresh thread and server on
            ' TCPControlPort.
            AddHandler tcpControlServer.RestartService, Sub()
                                                      tcpControlFail += 1
                                                      If tcpControlFail < 6 Then
                                                          StopBdsControlServer()

                                                          LoadTcpControlPorts()

                                                      End If
                                                  End Sub

            tcpControlServer.Listen()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' All six mail nodes must exist; a missing one throws and the catch skips the rest, including
    ''' every group. Each mailGroup needs name and guid children, and its addresses sit under an
    ''' element spelled addresss, matching what SaveSettings writes.
    ''' </summary>
    Private Sub GetMailGroups(doc As XmlDocument)
        Try
            mailServer = doc.SelectSingleNode("/configuration/globalSettings/mailServer").InnerText
            mailPort = doc.SelectSingleNode("/configuration/globalSettings/mailPort").InnerText
            mailAuth = doc.SelectSingleNode("/configuration/globalSettings/mailAuth").InnerText
            mailUser = doc.SelectSingleNode("/configuration/globalSettings/mailUser").InnerText
            mailPass = doc.SelectSingleNode("/configuration/globalSettings/mailPass").InnerText
            mailFrom = doc.SelectSingleNode("/configuration/globalSettings/mailFrom").InnerText

            Dim mailgroupNodes As XmlNodeList = doc.SelectNodes("/configuration/globalSettings/mailGroups/mailGroup")
            For i = 0 To mailgroupNodes.Count - 1
                Dim newGroup As New EmailGroup(mailgroupNodes(i).SelectSingleNode("name").InnerText, mailgroupNodes(i).SelectSingleNode("guid").InnerText)
                Dim addressNodes As XmlNodeList = mailgroupNodes(i).SelectNodes("addresss/address")
                For y = 0 To addressNodes.Count - 1
                    newGroup.Add(addressNodes(y).InnerText)
                Next
                mailGroups.Add(newGroup)
            Next
        Catch ex As Exception

        End Try
    End Sub

    Public Sub StartAxiaGPIO()
        If axiagpio IsNot Nothing Then
            axiagpio.Disconnect()
            axiagpio = Nothing
        End If
        axiagpio = New TCPConnection("127.0.0.1", 93)
        AddHandler axiagpio.Connected, AddressOf AxiaGpioConnected
        AddHandler axiagpio.Disconnected, AddressOf AxiaGpioDisconnected
        AddHandler axiagpio.SockError, AddressOf AxiaGpioSocketError
        AddHandler axiagpio.DataReceived, AddressOf AxiaGpioDataReceived
        axiagpio.Connect()
    End Sub

    Public Sub AxiaGpioConnected(sender As TCPConnection)
        AxiaGpioObj.AxiaConnected = True
        AxiaGpioObj.connection = axiagpio
        axialogger.Info("Axia GPIO Connected")
        ' LOGIN, VER, ADD GPI, ADD GPO and CFG GPO go out in one block, each ended by CRLF; the
        ' replies are parsed by AxiaGpioDataReceived.
        axiagpio.SendData(vbCrLf & "LOGIN user" & vbCrLf & "VER" & vbCrLf & "ADD GPI" & vbCrLf & "ADD GPO" & vbCrLf & "CFG GPO" & vbCrLf)
        ' Each unit then resends its current GPO state over the new link.
        SendStatusUpdate()
    End Sub

    ''' <summary>
    ''' Stored pin states are cleared because they cannot be trusted while disconnected. A reconnect
    ''' is attempted after 5 seconds and repeats on every later drop, while useAxia is on.
    ''' </summary>
    Public Sub AxiaGpioDisconnected(sender As TCPConnection)
        AxiaGpioObj.AxiaConnected = False
        axialogger.Error("Axia GPIO Disconnected")
        gpilist.Clear()
        gpolist.Clear()
        ' Execute is not awaited: the handler returns at once and the lambda runs 5000 ms later,
        ' reading useAxia at that moment, so StopAxiaGPIO clearing it prevents the reconnect.
        Execute(Sub() If AxiaGpioObj.useAxia Then StartAxiaGPIO(), 5000)
    End Sub

    ''' <summary>
    ''' Asks every loaded unit to resend its snake-mode GPO state.
    ''' </summary>
    Public Sub SendStatusUpdate()
        For i = 0 To TZDUnits.Count - 1
            TZDUnits(i).UpdateSnakeModeGPO()
        Next
    End Sub

    ''' <summary>
    ''' Wraps one raw line as [{"axiamsg":[{"axiamsg":line}]}] for web clients; any failure is
    ''' ignored and the line is dropped.
    ''' </summary>
    Public Sub SendAxiaWebSocket(Data As String)
        Try
            Dim jarray As New JArray
            Dim msgarray As New JArray
            msgarray.Add(New JObject(New JProperty("axiamsg", Data)))
            jarray.Add(New JObject(New JProperty("axiamsg", msgarray)))
            If Not http Is Nothing Then
                http.BroadcastMessage(jarray.ToString())
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Recovers as a disconnect does: stored pin states are cleared and a new link is tried after 5
    ''' seconds if useAxia is still on.
    ''' </summary>
    Public Sub AxiaGpioSocketError(sender As String, conn As TCPConnection)
        axialogger.Error("Axia Socket Error - " & sender)
        gpilist.Clear()
        gpolist.Clear()
        Execute(Sub() If AxiaGpioObj.useAxia Then StartAxiaGPIO(), 5000)
    End Sub

    ''' <summary>
    ''' Returns True when the unit with this guid is found and exactly one DelayUnit node carries
    ''' its PlayerID, otherwise Nothing with nothing changed. The unit is rebuilt from Settings.xml,
    ''' not from memory, and LoadPlayerSettings gives it a new guid and places it at the end of the
    ''' list.
    ''' </summary>
    Public Function ReloadPlayer(guid As String)
        Dim result As Object = Nothing
        ' Under Option Compare Text this = ignores case, so an upper-case guid string still
        ' matches.
        Dim unit = TZDUnits.Find(Function(x) x.TZDUnitGuid.ToString = guid)
        If unit IsNot Nothing Then
            logger.Info("Reloading Player " & unit.TZDUnitName)
            Dim playerid As Integer = unit.playerid
            Dim doc As New XmlDocument
            doc.Load(My.Application.Info.DirectoryPath & "\Settings.xml")
            ' playerid is an integer, so the query reads e.g. //DelayUnit[Settings/PlayerID='3'];
            ' two nodes with the same ID give a count of 2 and the reload is skipped.
            Dim playerNodes As XmlNodeList = doc.SelectNodes("//DelayUnit[Settings/PlayerID='" & playerid & "']")
            If playerNodes.Count = 1 Then
                Dim jarray As New JArray
                ' Web clients are told about the reload under the old guid before the unit stops.
                jarray.Add(New JObject(New JProperty("msg", "{""guid"":""" & guid & """, ""status"":""reload""}")))
                http.BroadcastMessage(jarray.ToString())
                unit.StopTZDUnit()
                TZDUnits.Remove(unit)
                ' Index 0 of the filtered node list is the single matching node.
                LoadPlayerSettings(playerNodes, doc, 0)
                ' As in LoadSettings and AddNewPlayer, the listed unit's channels are mapped.
                If waveMode = TZDUnit.WaveOutputMode.ASIO Then
                    If _asioout IsNot Nothing Then
                        _asioout.LoadDelayUnits()
                    End If
                End If
                result = True
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Stops and removes every unit under the list lock, stops the ASIO output and reloads all
    ''' units on a new STA thread with reload True, so timers, licence and service threads are not
    ''' started twice. Returns True at once, before loading finishes.
    ''' </summary>
    Public Function ReloadAllPlayers()
        logger.Info("Reload All Players")
        SyncLock TZDUnits
            For i = 0 To TZDUnits.Count - 1
                TZDUnits(i).StopTZDUnit()
            Next
            TZDUnits.Clear()
        End SyncLock
        If Not _asioout Is Nothing Then
            _asioout.StopAsio()
        End If
        TZDUnitThread = Nothing
        TZDUnitThread = New Threading.Thread(AddressOf LoadSettings)
        TZDUnitThread.SetApartmentState(ApartmentState.STA)
        TZDUnitThread.Start(New ReloadSettings With {.delayunits = TZDUnits, .reload = True})
        Return True
    End Function

    ''' <summary>
    ''' One receive can carry several lines; splitting on CR and LF yields the lines plus empty
    ''' pieces between each CR and LF, and every piece, empty or not, is echoed to web clients.
    ''' </summary>
    Public Sub AxiaGpioDataReceived(sender As TCPConnection, Data As String, BytesReceived As Long)
        Dim saveRequired As Boolean = False
        axialogger.Info("AXIA Receieve - " & Data)
        Dim msgs As String() = Data.Split(New Char() {ControlChars.Cr, ControlChars.Cr, ControlChars.Lf})
        For i = 0 To msgs.Count - 1
            SendAxiaWebSocket(msgs(i))
            ' Order matters: the VER reply is tested first because it contains NGPI and NGPO, CFG
            ' GPO comes before GPI and GPO because it also contains GPO, and GPI is tested before
            ' GPO.
            If msgs(i).Contains("VER LWRP") Then
                ' Helpers.get_lwrpval pulls each named field from the VER line into AxiaGpioObj,
                ' which is then serialized and broadcast.
                AxiaGpioObj.ngpo = Helpers.get_lwrpval(msgs(i), "NGPO")
                AxiaGpioObj.ngpi = Helpers.get_lwrpval(msgs(i), "NGPI")
                AxiaGpioObj.nsrc = Helpers.get_lwrpval(msgs(i), "NSRC")
                AxiaGpioObj.ndst = Helpers.get_lwrpval(msgs(i), "NDST")
                AxiaGpioObj.lwrp = Helpers.get_lwrpval(msgs(i), "LWRP")
                AxiaGpioObj.devn = Helpers.get_lwrpval(msgs(i), "DEVN")
                AxiaGpioObj.sysv = Helpers.get_lwrpval(msgs(i), "SYSV")
                Dim jarray As New JArray
                jarray.Add(New JObject(New JProperty("axiagpio", JsonConvert.SerializeObject(AxiaGpioObj))))
                If Not http Is Nothing Then
                    http.BroadcastAxiaMessage(jarray.ToString())
                End If
            ElseIf msgs(i).Contains("CFG GPO") Then
                ProcessCFGGPO(msgs(i))
                Dim jarray As New JArray
                Dim msgarray As New JArray
                msgarray.Add(New JObject(New JProperty("axiamsg", msgs(i))))
                jarray.Add(New JObject(New JProperty("axiamsg", msgarray)))
                http?.BroadcastMessage(jarray.ToString())
                ' A CFG GPO line changes snakeMode on control ports, so settings are saved once
                ' after all lines are handled.
                saveRequired = True
            ElseIf msgs(i).Contains("GPI") Then
                UpdateGlobalGPI(msgs(i))
            ElseIf msgs(i).Contains("GPO") Then
                ProcessGPOMessage(msgs(i))
            End If
        Next
        If saveRequired Then
            SaveSettings()
        End If
    End Sub

    ''' <summary>
    ''' For a line CFG GPO 12 followed by fields, the prefix is removed, the text before the first
    ''' space gives port 12, and the SRCA field from Helpers.get_lwrpval, with double quotes
    ''' removed, becomes snakeMode on every port-12 control port of every unit. A line that fails to
    ''' parse is ignored.
    ''' </summary>
    Public Sub ProcessCFGGPO(msg As String)
        Dim snakeMode As String
        Try
            msg = msg.Replace("CFG GPO ", "")
            Dim port As String = Left(msg, msg.IndexOf(" "))
            snakeMode = Helpers.get_lwrpval(msg, "SRCA")
            snakeMode = snakeMode.Replace("""", "")
            For i = 0 To TZDUnits.Count - 1
                Dim ControlPorts = TZDUnits(i).ControlPorts.FindAll(Function(x) x._port = CInt(port))
                If Not ControlPorts Is Nothing Then
                    For y = 0 To ControlPorts.Count - 1
                        ControlPorts(y).snakeMode = snakeMode
                    Next
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Keeps the last five characters as the port's state, e.g. 12 hlhhh stores hlhhh under 12,
    ''' replacing any earlier entry; CFG lines are not stored.
    ''' </summary>
    Public Sub UpdateGlobalGPO(msg As String)
        msg = msg.Replace("GPO ", "")
        Dim port As String = Left(msg, msg.IndexOf(" "))
        Dim state As String = Right(msg, 5)
        If Not msg.Contains("CFG") Then
            If gpolist.ContainsKey(CInt(port)) Then
                gpolist(CInt(port)) = state
            Else
                gpolist.Add(CInt(port), state)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same parsing as UpdateGlobalGPO for GPI lines, without the CFG filter; a line with no space
    ''' or a non-numeric port throws to the caller.
    ''' </summary>
    Public Sub UpdateGlobalGPI(msg As String)
        msg = msg.Replace("GPI ", "")
        Dim port As String = Left(msg, msg.IndexOf(" "))
        Dim state As String = Right(msg, 5)
        If gpilist.ContainsKey(CInt(port)) Then
            gpilist(CInt(port)) = state
        Else
            gpilist.Add(CInt(port), state)
        End If
    End Sub

    ''' <summary>
    ''' For GPO 12 hLhhH the prefix is removed, the port is 12 and the state is hLhhH; each unit
    ''' with a control port 12 gets every pin whose state letter is an uppercase L or H. Any parse
    ''' failure is ignored.
    ''' </summary>
    Public Sub ProcessGPOMessage(msg As String)
        Dim pinstate As Integer
        Try
            msg = msg.Replace("GPO ", "")
            Dim port As String = Left(msg, msg.IndexOf(" "))
            Dim state As String = Right(msg, 5)
            ' UpdateGlobalGPO receives the already-stripped text; its own Replace finds nothing
            ' and it reads the same port and state.
            UpdateGlobalGPO(msg)
            ' A unit is collected once if any of its control ports uses this port; its matching
            ' ports are then looked up again per pin.
            Dim controlledUnits As New List(Of TZDUnit)
            For i = 0 To TZDUnits.Count - 1
                If TZDUnits(i).ControlPorts.Find(Function(x) x._port = CInt(port)) IsNot Nothing Then
                    controlledUnits.Add(TZDUnits(i))
                End If
            Next
            For i = 0 To controlledUnits.Count - 1
                For pin = 1 To 5
                    ' 76 and 72 are the ASCII codes of uppercase L and H; Asc is not affected by
                    ' Option Compare Text, so lowercase l and h (108 and 104) are skipped. For
                    ' hLhhH only pins 2 and 5 are passed on.
                    pinstate = Asc(GetChar(state, pin))
                    If pinstate = 76 Or pinstate = 72 Then
                        Dim ControlPorts = controlledUnits(i).ControlPorts.FindAll(Function(y) y._port = CInt(port))
                        If Not ControlPorts Is Nothing Then
                            Helpers.ProcessDelayControl(controlledUnits(i), ControlPorts, pinstate, pin, False)
                        End If
                    End If
                Next
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Calls StartLoad for every listed unit, each on its own thread, so the loads run side by
    ''' side.
    ''' </summary>
    Private Sub StartTZDUnits()
        For i = 0 To TZDUnits.Count - 1
            Dim t As New Threading.Thread(AddressOf StartTZDUnit)
            t.Start(TZDUnits(i))
        Next
    End Sub

    Public Sub StartTZDUnit(delay As TZDUnit)
        delay.StartLoad()
    End Sub

    ''' <summary>
    ''' The stop and start cycle runs on a separate thread so the caller is not blocked while OnStop
    ''' tears down the web and control servers.
    ''' </summary>
    Public Sub Restart()
        Dim t As New Threading.Thread(AddressOf RestartThread)
        t.Start()
    End Sub

    Public Sub RestartThread()
        OnStop()
        Dim args() As String = New String() {}
        ' OnStart gets an empty argument list, so no delaystart wait happens on a restart.
        OnStart(args)
    End Sub

    ''' <summary>
    ''' Writes the ASIO input sample-rate history to samplerate.bin in _defaultLocations; with no
    ''' ASIO output nothing is written.
    ''' </summary>
    Public Sub WriteSampleList()
        If _asioout IsNot Nothing Then
            Helpers.WriteToBinaryFile(Of List(Of sampleRateRecord))(_defaultLocations & "\samplerate.bin", _asioout.sampleRateIn.getSampleRate, False)
        End If
    End Sub

    Protected Overrides Sub OnStop()
        ' The sample list is saved first, while _asioout still exists to read it from.
        WriteSampleList()
        If Not _asioout Is Nothing Then
            _asioout.StopAsio()
        End If
        For i = 0 To TZDUnits.Count - 1
            TZDUnits(i).StopTZDUnit()
        Next
        If http IsNot Nothing Then
            http.Stop()
            HTTPThread.Abort()
            HTTPThread = Nothing
        End If
        If commandTimer IsNot Nothing Then
            commandTimer.Stop()
            commandListThread.Abort()
            commandListThread = Nothing
        End If
        If axiagpio IsNot Nothing Then
            axiagpio.Disconnect()
            axiagpio.Dispose()
            AxiaGPIOThread.Abort()
            AxiaGPIOThread = Nothing
        End If
        ' OnStart reads the mail groups and blades again, and StartWS gives each blade a new connection.
        wsheartbeat.Stop()
        For Each kvp As KeyValuePair(Of WSServerGroup, TCPConnection) In wheatstoneblades
            kvp.Value.Disconnect()
            kvp.Value.Dispose()
        Next
        wheatstoneblades.Clear()
        wsServerGroup.Clear()
        mailGroups.Clear()
        ' The loader and control threads are aborted before the control server stops listening;
        ' TZDUnits is cleared last so a following OnStart begins with an empty list.
        TZDUnitThread.Abort()
        TZDUnitThread = Nothing
        TcpControlThread.Abort()
        TcpControlThread = Nothing
        tcpControlServer.StopListening()
        tcpControlServer = Nothing
        TZDUnits.Clear()
    End Sub

    ''' <summary>
    ''' Sends msg to the first blade whose group guid equals server; Option Compare Text makes the
    ''' comparison ignore case, and with no match nothing is sent.
    ''' </summary>
    Public Sub UpdateWS(msg As String, server As String)
        For Each kvp As KeyValuePair(Of WSServerGroup, TCPConnection) In wheatstoneblades
            If kvp.Key._guid = server Then
                kvp.Value.SendData(msg)
                Exit For
            End If
        Next
    End Sub


    ''' <summary>
    ''' Helpers.GetNextID returns -1 when it has no ID to give, and then no unit is created or
    ''' saved.
    ''' </summary>
    Public Sub AddNewPlayer()
        Dim newid As Integer = -1

        newid = Helpers.GetNextID(TZDUnits)

        If newid <> -1 Then
            Dim newsettings As New TZDUnitSettings
            ' New units start from the global defaults for buffer length, storage folder and file
            ' count.
            Dim newplayer As New TZDUnit(newsettings, logger, newid, mailsettings, Me) With {
                .bufferSize = _defaultBufferSize,
                .filestorage = _defaultLocations,
                .filestoragecount = _defaultFiles
            }
            AddHandler newplayer.UpdateWS, AddressOf UpdateWS
            AddHandler newplayer.UpdateAxia, AddressOf UpdateAxia
            AddHandler newplayer.UpdateEmber, AddressOf UpdateEmber
            AddHandler newplayer.SaveSettings, Sub()
                                                   SaveSettings()
                                               End Sub
            AddHandler newplayer.BroadcastMessage, Sub(message As String)
                                                       If Not http Is Nothing Then
                                                           http.BroadcastMessage(message)
                                                       End If
                                                   End Sub
            AddHandler newplayer.BroadcastPllMessage, Sub(message As String)
                                                          If Not http Is Nothing Then
                                                              http.BroadcastPllMessage(message)
                                                          End If
                                                      End Sub
            newplayer.EPLicence = EPLicence
            If waveMode = TZDUnit.WaveOutputMode.ASIO Then
                newplayer.WaveOutMode = TZDUnit.WaveOutputMode.ASIO
            End If
            AddHandler newplayer.ClearAsioOutput, Sub(index As Integer)
                                                      AsioClear.Enqueue(New AsioClearObject(index))
                                                  End Sub
            newplayer.TZDUnitGuid = Guid.NewGuid
            ' The name follows the ID, so ID 3 gives TZDUnit 3.
            newplayer.TZDUnitName = "TZDUnit " & newplayer.playerid
            ' Both branches set the global wave mode; only with an ASIO output are its input and
            ' output objects shared with the unit.
            If _asioout IsNot Nothing Then
                newplayer.asioinputs = _asioout.input
                newplayer.asiooutputs = _asioout.output
                newplayer.WaveOutMode = waveMode
            Else
                newplayer.WaveOutMode = waveMode
            End If


            ' The unit is listed under the lock before StartLoad so other threads can find it, and
            ' saved at the end so the file includes it.
            SyncLock (TZDUnits)
                TZDUnits.Add(newplayer)
            End SyncLock

            newplayer.StartLoad()
            ' Channels are mapped once the new unit is listed and has its device names.
            If waveMode = TZDUnit.WaveOutputMode.ASIO Then
                If _asioout IsNot Nothing Then
                    _asioout.LoadDelayUnits()
                End If
            End If
            SaveSettings()

        End If
    End Sub

    ''' <summary>
    ''' Stops, removes and saves the unit with this guid; an unknown guid changes nothing and saves
    ''' nothing.
    ''' </summary>
    Public Sub DeletePlayer(guid As String)

        Dim unit = TZDUnits.Find(Function(x) x.TZDUnitGuid.ToString = guid)

        If Not unit Is Nothing Then
            unit.StopTZDUnit()
            TZDUnits.Remove(unit)
            SaveSettings()
        End If

    End Sub
    ''' <summary>
    ''' Loads the current Settings.xml, overwrites global nodes that exist, appends missing ones
    ''' with defaults, then removes and rebuilds every blade, mail group and DelayUnit node from
    ''' memory and saves. globalSettings, mailGroups, TimeZoneDelay and the six mail nodes must
    ''' already be there, as CreateSettings writes them.
    ''' </summary>
    Sub SaveSettings()
        Dim doc As XmlDocument = New XmlDocument()
        doc.Load(My.Application.Info.DirectoryPath & "\Settings.xml")

        If (doc.SelectSingleNode("/configuration/globalSettings/webPort") IsNot Nothing) Then
            doc.SelectSingleNode("/configuration/globalSettings/webPort").InnerText = WebPort
        End If

        If (doc.SelectSingleNode("/configuration/globalSettings/tcpControl") IsNot Nothing) Then
            doc.SelectSingleNode("/configuration/globalSettings/tcpControl").InnerText = TCPControlPort
        End If

        If (doc.SelectSingleNode("/configuration/globalSettings/sortingMode") IsNot Nothing) Then
            doc.SelectSingleNode("/configuration/globalSettings/sortingMode").InnerText = sortingoptions
        Else
            doc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("sortingMode", sortingoptions, doc))
        End If

        If (doc.SelectSingleNode("/configuration/globalSettings/serverTimeZone") IsNot Nothing) Then
            doc.SelectSingleNode("/configuration/globalSettings/serverTimeZone").InnerText = serverTimeZone
        Else
            ' A missing serverTimeZone node is appended as 00:00 whatever the property holds; the
            ' next save writes the property value into it.
            doc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("serverTimeZone", "00:00", doc))
        End If

        ' Mail values come from mailsettings.Server, the object handed to the web server and
        ' units, not from the mailServer fields.
        doc.SelectSingleNode("/configuration/globalSettings/mailServer").InnerText = mailsettings.Server.server
        doc.SelectSingleNode("/configuration/globalSettings/mailPort").InnerText = mailsettings.Server.port
        doc.SelectSingleNode("/configuration/globalSettings/mailAuth").InnerText = mailsettings.Server.auth
        doc.SelectSingleNode("/configuration/globalSettings/mailUser").InnerText = mailsettings.Server.user
        doc.SelectSingleNode("/configuration/globalSettings/mailPass").InnerText = mailsettings.Server.pass
        doc.SelectSingleNode("/configuration/globalSettings/mailFrom").InnerText = mailsettings.Server.mailfrom

        If (doc.SelectSingleNode("/configuration/globalSettings/webTheme") IsNot Nothing) Then
            ' The theme is written only while a web server exists; otherwise the stored value
            ' stays as it is.
            If http IsNot Nothing Then
                doc.SelectSingleNode("/configuration/globalSettings/webTheme").InnerText = CInt(http.cssTheme)
            End If
        Else
            doc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("webTheme", "0", doc))
        End If

        If (doc.SelectSingleNode("/configuration/globalSettings/useEmberPlus") IsNot Nothing) Then
            doc.SelectSingleNode("/configuration/globalSettings/useEmberPlus").InnerText = useEmberPlus
        Else
            doc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("useEmberPlus", "false", doc))
        End If


        If (doc.SelectSingleNode("/configuration/globalSettings/useAxia") IsNot Nothing) Then
            doc.SelectSingleNode("/configuration/globalSettings/useAxia").InnerText = AxiaGpioObj.useAxia
        Else
            doc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("useAxia", AxiaGpioObj.useAxia, doc))
        End If
        If (doc.SelectSingleNode("/configuration/globalSettings/useSSL") IsNot Nothing) Then
            doc.SelectSingleNode("/configuration/globalSettings/useSSL").InnerText = useSSL
        Else
            doc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("useSSL", CStr(False), doc))
        End If
        If (doc.SelectSingleNode("/configuration/globalSettings/sslCertPath") IsNot Nothing) Then
            doc.SelectSingleNode("/configuration/globalSettings/sslCertPath").InnerText = sslCertPath
        Else
            doc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("sslCertPath", "", doc))
        End If
        If (doc.SelectSingleNode("/configuration/globalSettings/sslCertPass") IsNot Nothing) Then
            doc.SelectSingleNode("/configuration/globalSettings/sslCertPass").InnerText = sslCertPass
        Else
            doc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("sslCertPass", "", doc))
        End If
        If (doc.SelectSingleNode("/configuration/globalSettings/waveMode") IsNot Nothing) Then
            doc.SelectSingleNode("/configuration/globalSettings/waveMode").InnerText = waveMode.ToString
        Else
            doc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("waveMode", "ASIO", doc))
        End If
        If (doc.SelectSingleNode("/configuration/globalSettings/fileStorageLocation") IsNot Nothing) Then
            doc.SelectSingleNode("/configuration/globalSettings/fileStorageLocation").InnerText = _defaultLocations.ToString
        Else
            doc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("fileStorageLocation", _defaultLocations, doc))
        End If
        If (doc.SelectSingleNode("/configuration/globalSettings/fileStorageFiles") IsNot Nothing) Then
            doc.SelectSingleNode("/configuration/globalSettings/fileStorageFiles").InnerText = _defaultFiles.ToString
        Else
            doc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("fileStorageFiles", 16, doc))
        End If
        If (doc.SelectSingleNode("/configuration/globalSettings/fileStorageBuffer") IsNot Nothing) Then
            doc.SelectSingleNode("/configuration/globalSettings/fileStorageBuffer").InnerText = _defaultBufferSize.ToString
        Else
            doc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("fileStorageBuffer", "24:00:00", doc))
        End If
        If (doc.SelectSingleNode("/configuration/globalSettings/syslogEnabled") IsNot Nothing) Then
            doc.SelectSingleNode("/configuration/globalSettings/syslogEnabled").InnerText = syslogEnabled
        Else
            doc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("syslogEnabled", "false", doc))
        End If
        If (doc.SelectSingleNode("/configuration/globalSettings/syslogRemoteAddress") IsNot Nothing) Then
            doc.SelectSingleNode("/configuration/globalSettings/syslogRemoteAddress").InnerText = syslogServer
        Else
            doc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("syslogRemoteAddress", "127.0.0.1", doc))
        End If
        If (doc.SelectSingleNode("/configuration/globalSettings/syslogRemotePort") IsNot Nothing) Then
            doc.SelectSingleNode("/configuration/globalSettings/syslogRemotePort").InnerText = syslogPort
        Else
            doc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("syslogRemotePort", "514", doc))
        End If

        Dim mailgroupNodes As XmlNodeList = doc.SelectNodes("configuration/globalSettings/mailGroups/mailGroup")
        Dim mailGroupRoot As XmlNode = doc.SelectSingleNode("configuration/globalSettings/mailGroups")

        ' A missing wheatstoneBlade element is created empty so the rebuild below always has a
        ' parent.
        If (doc.SelectSingleNode("configuration/globalSettings/wheatstoneBlade") Is Nothing) Then
            doc.SelectSingleNode("/configuration/globalSettings").AppendChild(CreateSetting("wheatstoneBlade", "", doc))
        End If
        Dim wheatstoneNodes As XmlNodeList = doc.SelectNodes("configuration/globalSettings/wheatstoneBlade/blade")

        If (doc.SelectSingleNode("configuration/globalSettings/wheatstoneBlade") IsNot Nothing) Then
            Dim wheatstoneroot As XmlNode = doc.SelectSingleNode("configuration/globalSettings/wheatstoneBlade")
            ' All blade nodes are removed and one blade is written per dictionary entry, so a
            ' group in wsServerGroup that has no connection entry yet is not saved.
            For i = 0 To wheatstoneNodes.Count - 1

                wheatstoneroot.RemoveChild(wheatstoneNodes(i))
            Next
            For Each kvp As KeyValuePair(Of WSServerGroup, TCPConnection) In wheatstoneblades
                Dim newwheatstoneBlade As XmlNode = doc.CreateNode(XmlNodeType.Element, "blade", "")
                newwheatstoneBlade.AppendChild(CreateSetting("address", kvp.Value.address, doc))
                newwheatstoneBlade.AppendChild(CreateSetting("guid", kvp.Key._guid, doc))
                newwheatstoneBlade.AppendChild(CreateSetting("name", kvp.Key.name, doc))
                wheatstoneroot.AppendChild(newwheatstoneBlade)
            Next

        End If

        ' Groups are rewritten with their addresses under the element spelled addresss, which
        ' GetMailGroups reads by that exact name.
        For i = 0 To mailgroupNodes.Count - 1
            mailGroupRoot.RemoveChild(mailgroupNodes(i))
        Next

        For i = 0 To mailGroups.Count - 1
            Dim newMailGroup As XmlNode = doc.CreateNode(XmlNodeType.Element, "mailGroup", "")
            newMailGroup.AppendChild(CreateSetting("name", mailGroups(i).groupname, doc))
            newMailGroup.AppendChild(CreateSetting("guid", mailGroups(i)._guid, doc))
            Dim emailRoot As XmlNode = doc.CreateNode(XmlNodeType.Element, "addresss", "")
            For y = 0 To mailGroups(i).address.Count - 1
                emailRoot.AppendChild(CreateSetting("address", mailGroups(i).address.Item(y), doc))
            Next
            newMailGroup.AppendChild(emailRoot)
            mailGroupRoot.AppendChild(newMailGroup)
        Next


        ' Every DelayUnit node is replaced by one node per listed unit, in list order.
        Dim delayNodes As XmlNodeList = doc.SelectNodes("configuration/TimeZoneDelay/DelayUnit")
        Dim root As XmlNode = doc.SelectSingleNode("configuration/TimeZoneDelay")
        For i = 0 To delayNodes.Count - 1
            root.RemoveChild(delayNodes(i))
        Next
        For i = 0 To TZDUnits.Count - 1
            Dim newplayer As New XmlDocument
            Dim newPlayerRoot As XmlNode = doc.CreateNode(XmlNodeType.Element, "DelayUnit", "")
            Dim newPlayerSettings As XmlNode = doc.CreateNode(XmlNodeType.Element, "Settings", "")
            Dim newFillScheduler As XmlNode = doc.CreateNode(XmlNodeType.Element, "FillScheduler", "")
            Dim newPlayerNodeTcpDataServerPort As XmlNode = doc.CreateNode(XmlNodeType.Element, "TcpDataControlPort", "")
            Dim newPlayerNodeUdpDataControlPort As XmlNode = doc.CreateNode(XmlNodeType.Element, "UdpDataControlPort", "")
            Dim newAxiaControlPorts As XmlNode = doc.CreateNode(XmlNodeType.Element, "axiaControlPorts", "")
            Dim newAxiaStatusPorts As XmlNode = doc.CreateNode(XmlNodeType.Element, "axiaStatusPorts", "")
            ' Element names and child order here must match LoadPlayerSettings: control ports are
            ' read by position as port, snakeMode, pin1 to pin5; status ports as port, pin1 to
            ' pin5; blade ports as port, server, then status or control.
            newPlayerRoot.AppendChild(CreateSetting("FriendlyName", TZDUnits(i).TZDUnitName, doc))
            newPlayerRoot.AppendChild(CreateSetting("WaveinDeviceID", TZDUnits(i).WaveInDeviceID, doc))
            newPlayerRoot.AppendChild(CreateSetting("WaveoutDeviceID", TZDUnits(i).WaveOutDeviceID, doc))

            newPlayerSettings.AppendChild(CreateSetting("PlayerID", TZDUnits(i).playerid, doc))
            newPlayerSettings.AppendChild(CreateSetting("storageLocation", TZDUnits(i).filestorage, doc))
            newPlayerSettings.AppendChild(CreateSetting("delayByHours", TZDUnits(i).delaybyhours, doc))
            newPlayerSettings.AppendChild(CreateSetting("delayByMins", TZDUnits(i).delaybymins, doc))
            newPlayerSettings.AppendChild(CreateSetting("delayBySeconds", TZDUnits(i).delaybyseconds, doc))
            newPlayerSettings.AppendChild(CreateSetting("delayByMilliseconds", TZDUnits(i).delaybymilliseconds, doc))
            newPlayerSettings.AppendChild(CreateSetting("fileStorageCount", TZDUnits(i).filestoragecount, doc))
            newPlayerSettings.AppendChild(CreateSetting("bufferSize", TZDUnits(i).bufferSize.ToString, doc))
            newPlayerSettings.AppendChild(CreateSetting("MinDb", TZDUnits(i).MinDb, doc))
            newPlayerSettings.AppendChild(CreateSetting("MaxDb", TZDUnits(i).MaxDb, doc))
            newPlayerSettings.AppendChild(CreateSetting("AppendLF", "True", doc))
            newPlayerSettings.AppendChild(CreateSetting("wasapiLatencyMS", TZDUnits(i).WasapiLatency, doc))
            ' The commandListTrigger element holds useComputerTimeOffset; LoadPlayerSettings reads
            ' it back into the same field.
            newPlayerSettings.AppendChild(CreateSetting("commandListTrigger", TZDUnits(i).useComputerTimeOffset, doc))
            newPlayerSettings.AppendChild(CreateSetting("waveOutputMode", TZDUnits(i).WaveOutMode.ToString, doc))
            newPlayerSettings.AppendChild(CreateSetting("emailGroup", TZDUnits(i).EmailGroup, doc))
            newPlayerSettings.AppendChild(CreateSetting("advancedwaveOutLatency", TZDUnits(i).advancedwaveOutLatency, doc))
            newPlayerSettings.AppendChild(CreateSetting("advancedwaveOutBuffers", TZDUnits(i).advancedwaveOutBuffers, doc))
            newPlayerSettings.AppendChild(CreateSetting("dstEnabled", TZDUnits(i).dst.enabled, doc))
            newPlayerSettings.AppendChild(CreateSetting("dstStartInterval", TZDUnits(i).dst.StartInterval, doc))
            newPlayerSettings.AppendChild(CreateSetting("dstStartDay", TZDUnits(i).dst.StartDay, doc))
            newPlayerSettings.AppendChild(CreateSetting("dstStartMonth", TZDUnits(i).dst.StartMonth, doc))
            newPlayerSettings.AppendChild(CreateSetting("dstStartTime", TZDUnits(i).dst.StartTime, doc))
            newPlayerSettings.AppendChild(CreateSetting("dstEndInterval", TZDUnits(i).dst.EndInterval, doc))
            newPlayerSettings.AppendChild(CreateSetting("dstEndDay", TZDUnits(i).dst.EndDay, doc))
            newPlayerSettings.AppendChild(CreateSetting("dstEndMonth", TZDUnits(i).dst.EndMonth, doc))
            newPlayerSettings.AppendChild(CreateSetting("dstEndTime", TZDUnits(i).dst.EndTime, doc))
            newPlayerSettings.AppendChild(CreateSetting("dstStartOffset", TZDUnits(i).dst.StartOffset, doc))
            newPlayerSettings.AppendChild(CreateSetting("dstEndOffset", TZDUnits(i).dst.EndOffset, doc))
            newPlayerSettings.AppendChild(CreateSetting("timezoneOffset", TZDUnits(i).dst.timezoneOffset, doc))
            newPlayerRoot.AppendChild(newPlayerSettings)
            For y = 0 To TZDUnits(i)._tcpServerDataList.Count - 1
                newPlayerNodeTcpDataServerPort.AppendChild(CreateSetting("port", TZDUnits(i)._tcpServerDataList.Item(y).Port, doc))
            Next

            For y = 0 To TZDUnits(i).ControlPorts.Count - 1
                Dim newControlPort As XmlNode = doc.CreateNode(XmlNodeType.Element, "controlPort", "")
                newControlPort.AppendChild(CreateSetting("port", TZDUnits(i).ControlPorts(y)._port, doc))
                newControlPort.AppendChild(CreateSetting("snakeMode", TZDUnits(i).ControlPorts(y).snakeMode, doc))
                ' Pins are written by enum member name, which LoadPlayerSettings lowercases before
                ' parsing.
                newControlPort.AppendChild(CreateSetting("pin1", [Enum].GetName(GetType(AxiaControl.ControlType), TZDUnits(i).ControlPorts(y)._pin1), doc))
                newControlPort.AppendChild(CreateSetting("pin2", [Enum].GetName(GetType(AxiaControl.ControlType), TZDUnits(i).ControlPorts(y)._pin2), doc))
                newControlPort.AppendChild(CreateSetting("pin3", [Enum].GetName(GetType(AxiaControl.ControlType), TZDUnits(i).ControlPorts(y)._pin3), doc))
                newControlPort.AppendChild(CreateSetting("pin4", [Enum].GetName(GetType(AxiaControl.ControlType), TZDUnits(i).ControlPorts(y)._pin4), doc))
                newControlPort.AppendChild(CreateSetting("pin5", [Enum].GetName(GetType(AxiaControl.ControlType), TZDUnits(i).ControlPorts(y)._pin5), doc))
                newAxiaControlPorts.AppendChild(newControlPort)
            Next

            For y = 0 To TZDUnits(i).StatusPorts.Count - 1
                Dim newStatusPort As XmlNode = doc.CreateNode(XmlNodeType.Element, "statusPort", "")
                newStatusPort.AppendChild(CreateSetting("port", TZDUnits(i).StatusPorts(y)._port, doc))
                newStatusPort.AppendChild(CreateSetting("pin1", [Enum].GetName(GetType(AxiaStatus.Status), TZDUnits(i).StatusPorts(y)._pin1), doc))
                newStatusPort.AppendChild(CreateSetting("pin2", [Enum].GetName(GetType(AxiaStatus.Status), TZDUnits(i).StatusPorts(y)._pin2), doc))
                newStatusPort.AppendChild(CreateSetting("pin3", [Enum].GetName(GetType(AxiaStatus.Status), TZDUnits(i).StatusPorts(y)._pin3), doc))
                newStatusPort.AppendChild(CreateSetting("pin4", [Enum].GetName(GetType(AxiaStatus.Status), TZDUnits(i).StatusPorts(y)._pin4), doc))
                newStatusPort.AppendChild(CreateSetting("pin5", [Enum].GetName(GetType(AxiaStatus.Status), TZDUnits(i).StatusPorts(y)._pin5), doc))
                newAxiaStatusPorts.AppendChild(newStatusPort)
            Next


            Dim newWheatstoneStatusPorts As XmlNode = doc.CreateNode(XmlNodeType.Element, "wheatstoneStatusPorts", "")
            For y = 0 To TZDUnits(i).WSStatusPorts.Count - 1
                Dim newStatusPort As XmlNode = doc.CreateNode(XmlNodeType.Element, "statusPort", "")
                newStatusPort.AppendChild(CreateSetting("port", TZDUnits(i).WSStatusPorts(y)._port, doc))
                newStatusPort.AppendChild(CreateSetting("server", TZDUnits(i).WSStatusPorts(y).Server, doc))
                newStatusPort.AppendChild(CreateSetting("status", [Enum].GetName(GetType(AxiaStatus.Status), TZDUnits(i).WSStatusPorts(y).type), doc))
                newWheatstoneStatusPorts.AppendChild(newStatusPort)
            Next
            Dim newWheatstoneControlPorts As XmlNode = doc.CreateNode(XmlNodeType.Element, "wheatstoneControlPorts", "")
            For y = 0 To TZDUnits(i).WSControlPorts.Count - 1
                Dim newControlPort As XmlNode = doc.CreateNode(XmlNodeType.Element, "controlPort", "")
                newControlPort.AppendChild(CreateSetting("port", TZDUnits(i).WSControlPorts(y)._port, doc))
                newControlPort.AppendChild(CreateSetting("server", TZDUnits(i).WSControlPorts(y).Server, doc))
                newControlPort.AppendChild(CreateSetting("control", [Enum].GetName(GetType(AxiaControl.ControlType), TZDUnits(i).WSControlPorts(y).type), doc))
                newWheatstoneControlPorts.AppendChild(newControlPort)
            Next

            Dim newPlayerDataPorts As XmlNode = doc.CreateNode(XmlNodeType.Element, "dataPorts", "")
            For y = 0 To TZDUnits(i).dataPortList.Count - 1
                Dim newDataPort As XmlNode = doc.CreateNode(XmlNodeType.Element, "port", "")
                newDataPort.AppendChild(CreateSetting("datatype", TZDUnits(i).dataPortList(y).dt, doc))
                newDataPort.AppendChild(CreateSetting("id", TZDUnits(i).dataPortList(y).id, doc))
                newDataPort.AppendChild(CreateSetting("address", TZDUnits(i).dataPortList(y).address, doc))
                newDataPort.AppendChild(CreateSetting("name", TZDUnits(i).dataPortList(y).name, doc))
                newDataPort.AppendChild(CreateSetting("port", TZDUnits(i).dataPortList(y).receiver.port, doc))
                newDataPort.AppendChild(CreateSetting("controlID", TZDUnits(i).dataPortList(y).controlid, doc))
                newDataPort.AppendChild(CreateSetting("enable", TZDUnits(i).dataPortList(y).enabled, doc))
                ' initMsg is saved through Helpers.asciiOctets2String and unescaped again in
                ' LoadPlayerSettings. The two conversions must stay inverse for init messages to
                ' survive a save.
                newDataPort.AppendChild(CreateSetting("initMsg", Helpers.asciiOctets2String(TZDUnits(i).dataPortList(y).initMsg), doc))
                newDataPort.AppendChild(CreateSetting("sendInitMsg", TZDUnits(i).dataPortList(y).sendInitMsg, doc))
                newDataPort.AppendChild(CreateSetting("loggingEnabled", TZDUnits(i).dataPortList(y).loggingEnabled, doc))
                Dim newTxPorts As XmlNode = doc.CreateNode(XmlNodeType.Element, "txPorts", "")
                For x = 0 To TZDUnits(i).dataPortList(y).senders.Count - 1
                    Dim newTxPort As XmlNode = doc.CreateNode(XmlNodeType.Element, "txPort", "")
                    newTxPort.AppendChild(CreateSetting("datatype", TZDUnits(i).dataPortList(y).senders.Item(x).type, doc))
                    newTxPort.AppendChild(CreateSetting("id", TZDUnits(i).dataPortList(y).senders.Item(x).id, doc))
                    newTxPort.AppendChild(CreateSetting("ctlid", TZDUnits(i).dataPortList(y).senders.Item(x).ctlid, doc))
                    newTxPort.AppendChild(CreateSetting("init", Helpers.asciiOctets2String(TZDUnits(i).dataPortList(y).senders.Item(x).initMsg), doc))
                    newTxPort.AppendChild(CreateSetting("address", TZDUnits(i).dataPortList(y).senders.Item(x).address, doc))
                    newTxPort.AppendChild(CreateSetting("port", TZDUnits(i).dataPortList(y).senders.Item(x).port, doc))
                    newTxPort.AppendChild(CreateSetting("name", TZDUnits(i).dataPortList(y).senders.Item(x).name, doc))
                    newTxPort.AppendChild(CreateSetting("enabled", TZDUnits(i).dataPortList(y).senders.Item(x).enabled, doc))
                    newTxPort.AppendChild(CreateSetting("enabledlog", TZDUnits(i).dataPortList(y).senders.Item(x).loggingEnabled, doc))

                    newTxPorts.AppendChild(newTxPort)
                Next
                newDataPort.AppendChild(newTxPorts)
                newPlayerDataPorts.AppendChild(newDataPort)
            Next

            newPlayerRoot.AppendChild(newPlayerDataPorts)
            newPlayerRoot.AppendChild(newWheatstoneStatusPorts)
            newPlayerRoot.AppendChild(newWheatstoneControlPorts)
            newPlayerRoot.AppendChild(newAxiaStatusPorts)
            newPlayerRoot.AppendChild(newAxiaControlPorts)
            newPlayerRoot.AppendChild(newPlayerNodeTcpDataServerPort)
            newPlayerRoot.AppendChild(newPlayerNodeUdpDataControlPort)
            newPlayerRoot.AppendChild(newFillScheduler)

            root.AppendChild(newPlayerRoot)
        Next
        doc.Save(My.Application.Info.DirectoryPath & "\Settings.xml")
    End Sub

    ''' <summary>
    ''' Event-style overload that forwards to ReloadAllPlayersThreadSafe with Me as sender.
    ''' </summary>
    Public Sub ReloadAllPlayers(ByVal e As System.EventArgs)

        ReloadAllPlayersThreadSafe(Me, e)

    End Sub

    ''' <summary>
    ''' Works like ReloadAllPlayers except that each unit is stopped with StopDelayUnit; returns
    ''' True before the new loader thread has finished.
    ''' </summary>
    Public Function ReloadAllPlayersThreadSafe(ByVal sender As Object, ByVal e As System.EventArgs)

        logger.Info("Reloading All Players")
        SyncLock TZDUnits
            For i = 0 To TZDUnits.Count - 1
                TZDUnits(i).StopDelayUnit()
            Next
            TZDUnits.Clear()
        End SyncLock
        If Not _asioout Is Nothing Then
            _asioout.StopAsio()

        End If
        TZDUnitThread = Nothing
        TZDUnitThread = New Threading.Thread(AddressOf LoadSettings)
        TZDUnitThread.SetApartmentState(ApartmentState.STA)
        TZDUnitThread.Start(New ReloadSettings With {.delayunits = TZDUnits, .reload = True})
        Return True
    End Function

    ''' <summary>
    ''' Writes a minimal Settings.xml with an empty TimeZoneDelay element for units and a
    ''' globalSettings block of defaults. GetMailGroups needs all six mail entries written here, and
    ''' SaveSettings needs mailGroups and TimeZoneDelay.
    ''' </summary>
    Sub CreateSettings()
        logger.Info("No Settings Found - Creating Settings")
        Dim doc As XmlDocument = New XmlDocument()
        doc.CreateXmlDeclaration("1.0", "UTF-8", "")


        Dim root As XmlNode = doc.CreateNode(XmlNodeType.Element, "configuration", "")
        doc.AppendChild(root)
        root.AppendChild(CreateSetting("TimeZoneDelay", "", doc))
        Dim newGlobalSettingsRoot As XmlNode = doc.CreateNode(XmlNodeType.Element, "globalSettings", "")
        ' The file default for webPort is 81 while the field default is 83; once this file exists
        ' OnStart reads 81.
        newGlobalSettingsRoot.AppendChild(CreateSetting("webPort", "81", doc))
        newGlobalSettingsRoot.AppendChild(CreateSetting("webTheme", "0", doc))
        newGlobalSettingsRoot.AppendChild(CreateSetting("tcpControl", "5002", doc))
        newGlobalSettingsRoot.AppendChild(CreateSetting("mailServer", "127.0.0.1", doc))
        newGlobalSettingsRoot.AppendChild(CreateSetting("mailPort", "25", doc))
        newGlobalSettingsRoot.AppendChild(CreateSetting("mailAuth", "false", doc))
        newGlobalSettingsRoot.AppendChild(CreateSetting("mailUser", "user", doc))
        newGlobalSettingsRoot.AppendChild(CreateSetting("mailPass", "password", doc))
        newGlobalSettingsRoot.AppendChild(CreateSetting("mailFrom", "", doc))
        newGlobalSettingsRoot.AppendChild(CreateSetting("mailGroups", "", doc))
        newGlobalSettingsRoot.AppendChild(CreateSetting("wheatstoneBlade", "", doc))
        newGlobalSettingsRoot.AppendChild(CreateSetting("sortingMode", "0", doc))
        newGlobalSettingsRoot.AppendChild(CreateSetting("useSSL", "false", doc))
        newGlobalSettingsRoot.AppendChild(CreateSetting("sslCertPath", "", doc))
        newGlobalSettingsRoot.AppendChild(CreateSetting("sslCertPass", "", doc))
        newGlobalSettingsRoot.AppendChild(CreateSetting("useEmberPlus", "false", doc))
        newGlobalSettingsRoot.AppendChild(CreateSetting("useAxia", "false", doc))
        newGlobalSettingsRoot.AppendChild(CreateSetting("waveMode", "ASIO", doc))
        newGlobalSettingsRoot.AppendChild(CreateSetting("asioBuffer", "480", doc))
        newGlobalSettingsRoot.AppendChild(CreateSetting("delayBuffer", "24:00:00", doc))
        newGlobalSettingsRoot.AppendChild(CreateSetting("syslogEnabled", "false", doc))
        newGlobalSettingsRoot.AppendChild(CreateSetting("syslogRemoteAddress", "127.0.0.1", doc))
        newGlobalSettingsRoot.AppendChild(CreateSetting("syslogRemotePort", "514", doc))

        root.AppendChild(newGlobalSettingsRoot)
        doc.Save(My.Application.Info.DirectoryPath & "\Settings.xml")

    End Sub
    ''' <summary>
    ''' Creates an element owned by doc but not attached; the caller appends it. Non-string
    ''' arguments are converted to text through the String parameter, e.g. 16 becomes 16 and True
    ''' becomes True.
    ''' </summary>
    Function CreateSetting(elementname As String, innertext As String, doc As System.Xml.XmlDocument) As XmlElement
        Dim element As XmlElement = doc.CreateElement(elementname)
        element.InnerText = innertext
        Return element
    End Function
    ''' <summary>
    ''' Tries three sources in turn: the LocalMachine My store by a thumbprint taken from
    ''' sslCertPath, a certificate file at sslCertPath opened with sslCertPass, and a LiteDB
    ''' sslcertificates record whose _guid equals sslCertPath with its file under the cert folder.
    ''' Returns Nothing when all three fail.
    ''' </summary>
    Function TryLoadCert() As System.Security.Cryptography.X509Certificates.X509Certificate2
        Dim cert As System.Security.Cryptography.X509Certificates.X509Certificate2 = Nothing
        'Attempt to load by thumbprint
        Dim store As New System.Security.Cryptography.X509Certificates.X509Store(
                System.Security.Cryptography.X509Certificates.StoreName.My,
                System.Security.Cryptography.X509Certificates.StoreLocation.LocalMachine)

        store.Open(System.Security.Cryptography.X509Certificates.OpenFlags.ReadOnly)
        Try

            ' Non-hex characters are stripped and the rest upper-cased, so ab:cd 12 becomes
            ' ABCD12.
            Dim thumbprint = Text.RegularExpressions.Regex.Replace(sslCertPath, "[^\da-fA-F]", [String].Empty).ToUpper()
            ' With validOnly False a match is returned without checking its chain or dates.
            Dim certificates = store.Certificates.Find(System.Security.Cryptography.X509Certificates.X509FindType.FindByThumbprint, thumbprint, False)
            If (certificates.Count > 0) Then
                Return certificates(0)
            End If
        Catch ex As Exception

        End Try

        'Attempt to load by path
        Try
            ' Reached when no store certificate matched; a missing file or wrong password throws
            ' and moves on to the database lookup.
            cert = New Security.Cryptography.X509Certificates.X509Certificate2(Me.sslCertPath, Me.sslCertPass)

            Return cert
        Catch ex As Exception
            Try

                Dim certs As LiteCollection(Of sslcertificates) = db.GetCollection(Of sslcertificates)("sslcertificates")
                certs.EnsureIndex(Function(x) x._guid)
                Dim certPath As String = Me.sslCertPath
                Dim activecert As sslcertificates = certs.FindOne(Function(x) x._guid.Equals(certPath))
                If activecert IsNot Nothing Then
                    Dim certFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cert", activecert.Filename)
                    cert = New Security.Cryptography.X509Certificates.X509Certificate2(certFile, PasswordHash.Decode(activecert.Password))
                    ' The record that loaded is marked active in the database.
                    activecert.isActive = True
                    certs.Update(activecert)
                End If

                ' When no record matches, cert is still Nothing and Nothing is returned.
                Return cert
            Catch ex2 As Exception
                Return Nothing
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Runs on commandListThread and gives the command list the shared unit list.
    ''' </summary>
    Sub startCommandList()
        commandTimer = New threadedCommandList(TZDUnits)
    End Sub
    ''' <summary>
    ''' Without a certificate SSL is switched off and every stored certificate record is marked
    ''' inactive; with one SSL is switched on, even if the settings file had useSSL false.
    ''' </summary>
    Sub StartHttp()
        sslcert = TryLoadCert()
        If sslcert Is Nothing Then
            Me.useSSL = False

            Dim certs As LiteCollection(Of sslcertificates) = db.GetCollection(Of sslcertificates)("sslcertificates")
            certs.EnsureIndex(Function(x) x._guid)

            For Each c In certs.FindAll()
                c.isActive = False
                certs.Update(c)
            Next
        Else
            Me.useSSL = True
        End If

        Try


            ' Handlers are attached before Start so the server can save settings and add or delete
            ' players from its first request. A failure is logged at Debug level only and leaves
            ' no running server.
            http = New Http("Test", TZDUnits, logger, WebPort, mailsettings, Me, AxiaGpioObj, useSSL, sslcert) With {
                .db = Me.db,
                .EPLicence = EPLicence,
                .cssTheme = CType(webTheme, Http.bootstrapTheme)
                }
            AddHandler http.SaveSettings, AddressOf Me.SaveSettings
            AddHandler http.AddNewPlayer, AddressOf Me.AddNewPlayer
            AddHandler http.DeletePlayer, AddressOf Me.DeletePlayer
            http.Start()
        Catch ex As Exception
            logger.Debug(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards a unit's GPIO command text unchanged; empty text or no link means nothing is sent.
    ''' </summary>
    Public Sub UpdateAxia(msg As String)
        If msg <> "" And axiagpio IsNot Nothing Then
            axiagpio.SendData(msg)
        End If
    End Sub
    ''' <summary>
    ''' Stops the timer, runs the check on a new thread and starts the timer again, which begins a
    ''' fresh 24-hour interval.
    ''' </summary>
    Sub CheckLicence()
        licencetimer.Stop()

        LicenceCheck = New Threading.Thread(AddressOf CheckLicenceThreaded)
        LicenceCheck.Start()
        licencetimer.Start()

    End Sub
    ''' <summary>
    ''' Revoked and expired licences become invalid, and a name-resolution error counts toward the
    ''' grace period. Any other answer refreshes the licensed player count and marks the licence
    ''' valid up to its expiration date. Without a licence nothing is checked.
    ''' </summary>
    Sub CheckLicenceThreaded()
        ' A new interface is built for each check instead of reusing tlli.
        Dim iLicence As New TreeksLicensingLibrary2.EasyIntegration.TLLInterface(bytInitChunk, "LICENSE_KEY_PLACEHOLDER", False)
        If iLicence.MyLicense IsNot Nothing Then
            If iLicence.MyLicense.ExpirationDateEnabled Then
                ' Only licences with an expiry date are re-activated online; others are not
                ' checked here at all.
                Dim result = iLicence.ActivateSerial(iLicence.MyLicense.SerialNumber, "", "", "")
                logger.Info(result)
                ' The answer text picks the branch by exact match, so any answer not listed falls
                ' into the final branch.
                If result.Equals("Your license has been revoked. Please contact support.") Then
                    EPLicence.isValid = False
                ElseIf result.Equals("error|The remote name could not be resolved: 'licenceapi.vendor.example'") Then
                    ' With a daily timer each failure stands for about one day: after 5 failures
                    ' the log shows 25 days left, and the 31st consecutive failure marks the
                    ' licence invalid.
                    licencConnectFail += 1
                    If licencConnectFail > 30 Then
                        EPLicence.isValid = False
                        logger.Info("Unable to connect to licencing Server for 30 Days - Disabling Delay Unit")
                    Else
                        logger.Info("Unable to connect to licencing Server - Currently in Grace Period - Days Remaining:" & (30 - licencConnectFail))
                    End If
                ElseIf result.Equals("Your license expired.") Then
                    licencConnectFail = 0
                    EPLicence.isValid = False
                Else
                    licencConnectFail = 0
                    ' A successful answer refreshes the licensed count, and validity then follows
                    ' the expiry date: Now at or before ExpirationDate is valid.
                    Dim licensedCount = Helpers.GetPlayerCount(iLicence)
                    EPLicence.PlayerCount = licensedCount

                    If iLicence.MyLicense IsNot Nothing Then
                        If iLicence.MyLicense.ExpirationDateEnabled Then
                            If Date.Now <= Date.Parse(iLicence.MyLicense.ExpirationDate) Then
                                EPLicence.isValid = True
                            Else
                                EPLicence.isValid = False
                            End If
                        Else
                            EPLicence.isValid = True
                        End If
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Deletes files in one folder, not its subfolders, whose creation time is more than
    ''' keepForDays days ago; with 14, a file 14.5 days old goes and one exactly 14 days old stays.
    ''' A failed delete is logged and the loop goes on.
    ''' </summary>
    Sub CheckLogPurgeDirectory(folder As String, keepForDays As Integer, logPrefix As String)
        Try
            Dim logDir As New System.IO.DirectoryInfo(folder)
            For Each logFile In logDir.GetFiles
                Dim age = Now - logFile.CreationTime
                If age.TotalDays > keepForDays Then
                    logger.Info(logPrefix & " - Deleting " & logFile.Name)
                    Try
                        logFile.Delete()
                    Catch ex As Exception
                        logger.Info(logPrefix & " - Deleting " & logFile.Name & " error " & ex.ToString)
                    End Try
                End If
            Next
        Catch ex As Exception
            logger.Info("Log Purge - Deleting " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Purges logs and each direct subfolder such as logs\externalcontrol; deeper folders are not
    ''' visited. The timer is stopped during the purge and started again afterward, even after an
    ''' error.
    ''' </summary>
    Sub CheckLogPurge()
        logpurge.Stop()
        Try
            Dim logPath As String = My.Application.Info.DirectoryPath & "\logs"
            Dim currentdate As DateTime = Now
            Dim subdirs() As String = System.IO.Directory.GetDirectories(logPath)

            CheckLogPurgeDirectory(logPath, keepsLogsForDays, "Log Purge")

            For Each subdir As String In subdirs
                CheckLogPurgeDirectory(subdir, keepsLogsForDays, "Log Purge")
            Next

        Catch ex As Exception

        End Try

        logpurge.Start()
    End Sub
    ''' <summary>
    ''' First load (reload False) sets up the purge and licence timers and the licence, then every
    ''' call reads global settings, prepares ASIO output, loads the units and maps ASIO channels;
    ''' only the first load then starts the service threads. All of it runs inside one Try, so any
    ''' failure is logged and ends the load.
    ''' </summary>
    Sub LoadSettings(settings As ReloadSettings)
        Try

            Dim reload As Boolean = settings.reload
            Dim delayunits As List(Of TZDUnit) = settings.delayunits
            Dim doc As XmlDocument = Nothing
            If reload = False Then


                ' 60 * 1000 * 60 * 24 is 86,400,000 ms, one day.
                logpurge.Interval = (60 * 1000 * 60 * 24)
                AddHandler logpurge.Elapsed, AddressOf Me.CheckLogPurge
                logpurge.Enabled = True
                logpurge.Start()


                licencetimer.Interval = (60 * 1000 * 60 * 24)
                AddHandler licencetimer.Elapsed, AddressOf Me.CheckLicence
                licencetimer.Enabled = False
                licencetimer.Stop()

                tlli = New TreeksLicensingLibrary2.EasyIntegration.TLLInterface(bytInitChunk, "LICENSE_KEY_PLACEHOLDER", False)
                ' When no licence is loaded yet, a licence.lic file beside the executable is
                ' registered if it exists.
                If tlli.MyLicense Is Nothing Then
                    If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\licence.lic") Then
                        tlli.Register(My.Application.Info.DirectoryPath & "\licence.lic")
                    End If
                End If
                logger.Debug(JsonConvert.SerializeObject(tlli.MyLicense).ToString)
                PlayerCount = Helpers.GetPlayerCount(tlli)
                EPLicence = New Licence With {
                    .PlayerCount = PlayerCount,
                    .tlli = tlli
                    }
                AddHandler EPLicence.DisableCheckTimer, AddressOf Me.DisableLicenceCheckTimer
                If tlli.MyLicense IsNot Nothing Then
                    ' Expiring and demo licences get the daily online check, and validity starts
                    ' as Now at or before ExpirationDate; a licence with neither is valid without
                    ' the timer.
                    If tlli.MyLicense.ExpirationDateEnabled = True Or tlli.MyLicense.IsDemo = True Then
                        licencetimer.Enabled = True
                        licencetimer.Start()
                        If Date.Now = Date.Parse(tlli.MyLicense.ExpirationDate) Or Date.Now < Date.Parse(tlli.MyLicense.ExpirationDate) Then
                            EPLicence.isValid = True
                        Else
                            EPLicence.isValid = False
                        End If
                    Else
                        EPLicence.isValid = True
                    End If
                Else
                    ' With no licence at all the daily check is still armed.
                    licencetimer.Enabled = True
                    licencetimer.Start()
                End If
            End If


            If Not File.Exists(My.Application.Info.DirectoryPath & "\Settings.xml") Then
                CreateSettings()
            End If


            doc = New XmlDocument()
            doc.Load(My.Application.Info.DirectoryPath & "\Settings.xml")

            If doc.SelectSingleNode("/configuration/globalSettings/useAxia") IsNot Nothing Then
                AxiaGpioObj.useAxia = doc.SelectSingleNode("/configuration/globalSettings/useAxia").InnerText
            End If

            If doc.SelectSingleNode("/configuration/globalSettings/defaultEncodingRate") IsNot Nothing Then
                defaultEncodingRate = doc.SelectSingleNode("/configuration/globalSettings/defaultEncodingRate").InnerText
            End If

            If doc.SelectSingleNode("/configuration/globalSettings/useEmberPlus") IsNot Nothing Then
                useEmberPlus = doc.SelectSingleNode("/configuration/globalSettings/useEmberPlus").InnerText
            End If

            If doc.SelectSingleNode("/configuration/globalSettings/useAxia") IsNot Nothing Then
                AxiaGpioObj.useAxia = doc.SelectSingleNode("/configuration/globalSettings/useAxia").InnerText
            End If

            If doc.SelectSingleNode("/configuration/globalSettings/useSSL") IsNot Nothing Then
                useSSL = doc.SelectSingleNode("/configuration/globalSettings/useSSL").InnerText
            End If
            If doc.SelectSingleNode("/configuration/globalSettings/sslCertPath") IsNot Nothing Then
                sslCertPath = doc.SelectSingleNode("/configuration/globalSettings/sslCertPath").InnerText
            End If
            If doc.SelectSingleNode("/configuration/globalSettings/sslCertPass") IsNot Nothing Then
                sslCertPass = doc.SelectSingleNode("/configuration/globalSettings/sslCertPass").InnerText
            End If

            If doc.SelectSingleNode("/configuration/globalSettings/fileStorageBuffer") IsNot Nothing Then
                ' TimeSpan.Parse rejects 24:00:00 because hours must stay below 24, so that text
                ' maps to one day; SaveSettings later writes 1.00:00:00, which parses normally.
                If doc.SelectSingleNode("/configuration/globalSettings/fileStorageBuffer").InnerText = "24:00:00" Then
                    _defaultBufferSize = New TimeSpan(1, 0, 0, 0)
                Else
                    _defaultBufferSize = TimeSpan.Parse(doc.SelectSingleNode("/configuration/globalSettings/fileStorageBuffer").InnerText)
                End If
            End If
            If doc.SelectSingleNode("/configuration/globalSettings/fileStorageFiles") IsNot Nothing Then
                _defaultFiles = doc.SelectSingleNode("/configuration/globalSettings/fileStorageFiles").InnerText
            End If
            If (doc.SelectSingleNode("/configuration/globalSettings/serverTimeZone") IsNot Nothing) Then
                serverTimeZone = doc.SelectSingleNode("/configuration/globalSettings/serverTimeZone").InnerText

            End If
            If doc.SelectSingleNode("/configuration/globalSettings/fileStorageLocation") IsNot Nothing Then
                _defaultLocations = doc.SelectSingleNode("/configuration/globalSettings/fileStorageLocation").InnerText
            End If
            If doc.SelectSingleNode("/configuration/globalSettings/syslogRemoteAddress") IsNot Nothing Then
                syslogServer = doc.SelectSingleNode("/configuration/globalSettings/syslogRemoteAddress").InnerText
            End If
            If doc.SelectSingleNode("/configuration/globalSettings/syslogRemotePort") IsNot Nothing Then
                syslogPort = doc.SelectSingleNode("/configuration/globalSettings/syslogRemotePort").InnerText
            End If
            If doc.SelectSingleNode("/configuration/globalSettings/syslogEnabled") IsNot Nothing Then
                syslogEnabled = doc.SelectSingleNode("/configuration/globalSettings/syslogEnabled").InnerText
            End If
            If doc.SelectSingleNode("/configuration/globalSettings/webTheme") IsNot Nothing Then
                webTheme = doc.SelectSingleNode("/configuration/globalSettings/webTheme").InnerText
            End If
            If (doc.SelectSingleNode("/configuration/globalSettings/serverTimeZone") IsNot Nothing) Then
                _serverTimeZone = doc.SelectSingleNode("/configuration/globalSettings/serverTimeZone").InnerText
            End If

            Dim asioDriverName As String = ""
            If doc.SelectSingleNode("/configuration/globalSettings/asioDriver") IsNot Nothing Then
                asioDriverName = doc.SelectSingleNode("/configuration/globalSettings/asioDriver").InnerText
            End If

            Dim delayNodes As XmlNodeList = doc.SelectNodes("/configuration/TimeZoneDelay/DelayUnit")

            ' In ASIO mode an existing output is stopped and replaced by one built over the unit
            ' list and the AsioClear queue. If Helpers.CheckASIO finds no driver, the mode falls
            ' back to WAVEOUT and is saved, so later starts use wave output.
            If waveMode = TZDUnit.WaveOutputMode.ASIO Then
                logger.Info("Loading TZD in Asio mode")
                If Helpers.CheckASIO() Then
                    If Not _asioout Is Nothing Then
                        _asioout.StopAsio()
                        _asioout = Nothing
                    End If

                    _asioout = New ccAsioOut(delayunits, AsioClear, logger, _defaultLocations, asioDriverName)
                Else
                    logger.Info("Loading TZD in Wave mode")
                    waveMode = TZDUnit.WaveOutputMode.WAVEOUT
                    SaveSettings()
                    logger.Info("No ASIO Drivers Found - Reverting to WAVEIN, Service may need to be restarted")
                End If
            End If


            ' At most PlayerCount nodes load, and an index past the list returns Nothing and is
            ' skipped: with PlayerCount 4 and 2 DelayUnit nodes, nodes 0 and 1 load; with 2 and 4
            ' nodes, the last two are ignored.
            If PlayerCount > 0 Then
                For i = 0 To PlayerCount - 1
                    If Not delayNodes(i) Is Nothing Then
                        LoadPlayerSettings(delayNodes, doc, i)
                    End If
                Next
            End If

            ' Channels are mapped once, after all units are listed.
            If Not _asioout Is Nothing Then
                If waveMode = TZDUnit.WaveOutputMode.ASIO Then
                    _asioout.LoadDelayUnits()
                End If
            End If
            ' Service threads start only on the first load and after the units exist; a reload
            ' leaves the running ones in place.
            If reload = False Then

                AxiaGpioObj.AddConnection(axiagpio)

                HTTPThread = New Threading.Thread(AddressOf Me.StartHttp)
                HTTPThread.Start()

                commandListThread = New Threading.Thread(AddressOf Me.startCommandList)
                commandListThread.Start()

                If AxiaGpioObj.useAxia = True Then
                    AxiaGPIOThread = New System.Threading.Thread(AddressOf StartAxiaGPIO)
                    AxiaGPIOThread.Start()
                End If
                WSThread = New System.Threading.Thread(AddressOf StartWS)
                WSThread.Start()

                'if ember is enabled, start server
                If useEmberPlus = True Then
                    emberplusthread = New System.Threading.Thread(AddressOf StartEmberPlus)
                    emberplusthread.Start()
                End If

            End If
        Catch ex As Exception
            ' A malformed DelayUnit stops the rest of the load here; units already loaded stay
            ' listed and running.
            logger.Error(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Stops the control listener and drops the reference so LoadTcpControlPorts can create a new
    ''' one.
    ''' </summary>
    Sub StopBdsControlServer()
        tcpControlServer.StopListening()
        tcpControlServer = Nothing
    End Sub

    ''' <summary>
    ''' Replaces any running listener, turns the flag on and builds a GlowListener over the shared
    ''' unit list, relaying its websocket text and commands.
    ''' </summary>
    Sub StartEmberPlus()
        If emberplus IsNot Nothing Then
            StopEmberPlus()
        End If
        useEmberPlus = True
        emberplus = New GlowListener(9000, 1024, TZDUnits)
        AddHandler emberplus.WebsocketSend, Sub(str As String)
                                                http.BroadcastMessage(str)
                                            End Sub
        AddHandler emberplus._RaiseCommand, AddressOf HandleEmberPlusCommand
    End Sub
    ''' <summary>
    ''' The flag is cleared first, so UpdateEmber stops forwarding before the listener is disposed.
    ''' </summary>
    Sub StopEmberPlus()
        useEmberPlus = False
        If emberplus IsNot Nothing Then
            RemoveHandler emberplus._RaiseCommand, AddressOf HandleEmberPlusCommand
            emberplus.Dispose()
            emberplus = Nothing
        End If
    End Sub

    ''' <summary>
    ''' useAxia is cleared before disconnecting, so the delayed reconnect scheduled by the
    ''' disconnect and error handlers finds it off and does not bring the link back.
    ''' </summary>
    Sub StopAxiaGPIO()
        If Not axiagpio Is Nothing Then

            AxiaGpioObj.ClearStatus()
            AxiaGpioObj.AxiaConnected = False
            AxiaGpioObj.useAxia = False
            axiagpio.Disconnect()
            axiagpio.Dispose()
            axiagpio = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Reads the second element of path, so a path with fewer than two elements throws.
    ''' </summary>
    Public Sub HandleEmberPlusCommand(path As Integer())
        Dim numid As Integer = path(1)


    End Sub
    ''' <summary>
    ''' Status changes reach the listener only while it exists and useEmberPlus is on.
    ''' </summary>
    Public Sub UpdateEmber(id As Integer, control As Integer, val As Object)
        If Not emberplus Is Nothing Then
            If useEmberPlus = True Then
                emberplus._BroadcastStatusUpdate(id, control, val)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Builds one TZDUnit from DelayUnit node i, wires its events, lists it under the lock and
    ''' starts it loading. FriendlyName, WaveinDeviceID, WaveoutDeviceID and Settings/PlayerID,
    ''' wasapiLatencyMS and emailGroup must exist; other settings keep the unit's defaults when
    ''' absent.
    ''' </summary>
    Sub LoadPlayerSettings(Nodes As XmlNodeList, doc As XmlDocument, i As Integer)
        Dim newTZDUnitSettings As New TZDUnitSettings
        Dim newTZDUnit As New TZDUnit(newTZDUnitSettings, logger, Nodes(i).SelectSingleNode("Settings/PlayerID").InnerText, mailsettings, Me)
        AddHandler newTZDUnit.UpdateAxia, AddressOf UpdateAxia
        AddHandler newTZDUnit.UpdateWS, AddressOf UpdateWS
        AddHandler newTZDUnit.UpdateEmber, AddressOf UpdateEmber
        AddHandler newTZDUnit.SaveSettings, Sub()
                                                SaveSettings()
                                            End Sub
        AddHandler newTZDUnit.BroadcastMessage, Sub(message As String)
                                                    If Not http Is Nothing Then
                                                        http.BroadcastMessage(message)
                                                    End If
                                                End Sub
        AddHandler newTZDUnit.BroadcastPllMessage, Sub(message As String)
                                                       If Not http Is Nothing Then
                                                           http.BroadcastPllMessage(message)
                                                       End If
                                                   End Sub

        newTZDUnit.EPLicence = EPLicence
        newTZDUnit.TZDUnitName = Nodes(i).SelectSingleNode("FriendlyName").InnerText ' Delay Unit Name
        newTZDUnit.WaveInDeviceID = Nodes(i).SelectSingleNode("WaveinDeviceID").InnerText ' WaveIn Device number
        newTZDUnit.WaveOutDeviceID = Nodes(i).SelectSingleNode("WaveoutDeviceID").InnerText ' WaveOut Device Number
        If Not Nodes(i).SelectSingleNode("Settings/advancedwaveOutLatency") Is Nothing Then
            newTZDUnit.advancedwaveOutLatency = CInt(Nodes(i).SelectSingleNode("Settings/advancedwaveOutLatency").InnerText)
        End If
        If Not Nodes(i).SelectSingleNode("Settings/advancedwaveOutBuffers") Is Nothing Then
            newTZDUnit.advancedwaveOutBuffers = CInt(Nodes(i).SelectSingleNode("Settings/advancedwaveOutBuffers").InnerText)
        End If
        If Not Nodes(i).SelectSingleNode("Settings/storageLocation") Is Nothing Then
            newTZDUnit.filestorage = Nodes(i).SelectSingleNode("Settings/storageLocation").InnerText
        End If
        If Not Nodes(i).SelectSingleNode("Settings/delayByHours") Is Nothing Then
            newTZDUnit.delaybyhours = Nodes(i).SelectSingleNode("Settings/delayByHours").InnerText
        End If
        If Not Nodes(i).SelectSingleNode("Settings/delayByMins") Is Nothing Then
            newTZDUnit.delaybymins = Nodes(i).SelectSingleNode("Settings/delayByMins").InnerText
        End If
        If Not Nodes(i).SelectSingleNode("Settings/delayBySeconds") Is Nothing Then
            newTZDUnit.delaybyseconds = Nodes(i).SelectSingleNode("Settings/delayBySeconds").InnerText
        End If
        If Not Nodes(i).SelectSingleNode("Settings/delayByMilliseconds") Is Nothing Then
            newTZDUnit.delaybymilliseconds = Nodes(i).SelectSingleNode("Settings/delayByMilliseconds").InnerText
        End If
        If Not Nodes(i).SelectSingleNode("Settings/fileStorageCount") Is Nothing Then
            newTZDUnit.filestoragecount = CUInt(Nodes(i).SelectSingleNode("Settings/fileStorageCount").InnerText)
        End If
        ' When both bufferSizeHours and bufferSize exist, bufferSize is applied after it.
        If Not Nodes(i).SelectSingleNode("Settings/bufferSizeHours") Is Nothing Then
            newTZDUnit.bufferSizeHours = CUInt(Nodes(i).SelectSingleNode("Settings/bufferSizeHours").InnerText)
        End If
        If Not Nodes(i).SelectSingleNode("Settings/bufferSize") Is Nothing Then
            newTZDUnit.bufferSize = TimeSpan.Parse(Nodes(i).SelectSingleNode("Settings/bufferSize").InnerText)
        End If
        If Not Nodes(i).SelectSingleNode("Settings/dstEnabled") Is Nothing Then
            newTZDUnit.dst.enabled = Nodes(i).SelectSingleNode("Settings/dstEnabled").InnerText
        End If

        If Not Nodes(i).SelectSingleNode("Settings/dstStartInterval") Is Nothing Then
            newTZDUnit.dst.StartInterval = Nodes(i).SelectSingleNode("Settings/dstStartInterval").InnerText
        End If
        If Not Nodes(i).SelectSingleNode("Settings/dstEndInterval") Is Nothing Then
            newTZDUnit.dst.EndInterval = Nodes(i).SelectSingleNode("Settings/dstEndInterval").InnerText
        End If
        If Not Nodes(i).SelectSingleNode("Settings/dstEndDay") Is Nothing Then
            newTZDUnit.dst.EndDay = Nodes(i).SelectSingleNode("Settings/dstEndDay").InnerText
        End If
        If Not Nodes(i).SelectSingleNode("Settings/dstStartDay") Is Nothing Then
            newTZDUnit.dst.StartDay = Nodes(i).SelectSingleNode("Settings/dstStartDay").InnerText
        End If
        If Not Nodes(i).SelectSingleNode("Settings/dstEndMonth") Is Nothing Then
            newTZDUnit.dst.EndMonth = Nodes(i).SelectSingleNode("Settings/dstEndMonth").InnerText
        End If
        If Not Nodes(i).SelectSingleNode("Settings/dstStartMonth") Is Nothing Then
            newTZDUnit.dst.StartMonth = Nodes(i).SelectSingleNode("Settings/dstStartMonth").InnerText
        End If
        If Not Nodes(i).SelectSingleNode("Settings/dstEndTime") Is Nothing Then
            newTZDUnit.dst.EndTime = Nodes(i).SelectSingleNode("Settings/dstEndTime").InnerText
        End If
        If Not Nodes(i).SelectSingleNode("Settings/dstStartTime") Is Nothing Then
            newTZDUnit.dst.StartTime = Nodes(i).SelectSingleNode("Settings/dstStartTime").InnerText

        End If
        If Not Nodes(i).SelectSingleNode("Settings/dstEndOffset") Is Nothing Then
            newTZDUnit.dst.EndOffset = Nodes(i).SelectSingleNode("Settings/dstEndOffset").InnerText
        End If
        If Not Nodes(i).SelectSingleNode("Settings/dstStartOffset") Is Nothing Then
            newTZDUnit.dst.StartOffset = Nodes(i).SelectSingleNode("Settings/dstStartOffset").InnerText
        End If
        If Not Nodes(i).SelectSingleNode("Settings/timezoneOffset") Is Nothing Then
            newTZDUnit.dst.timezoneOffset = Nodes(i).SelectSingleNode("Settings/timezoneOffset").InnerText
        End If
        If Not Nodes(i).SelectSingleNode("Settings/commandListTrigger") Is Nothing Then
            newTZDUnit.useComputerTimeOffset = Nodes(i).SelectSingleNode("Settings/commandListTrigger").InnerText
        End If
        If Not Nodes(i).SelectSingleNode("Settings/MinDb") Is Nothing Then
            newTZDUnit.MinDb = CInt(Nodes(i).SelectSingleNode("Settings/MinDb").InnerText)
        End If
        If Not Nodes(i).SelectSingleNode("Settings/MaxDb") Is Nothing Then
            newTZDUnit.MaxDb = CInt(Nodes(i).SelectSingleNode("Settings/MaxDb").InnerText)
        End If

        ' Every load assigns a new guid, so a unit's guid changes across restarts and reloads.
        newTZDUnit.TZDUnitGuid = Guid.NewGuid
        newTZDUnit.WasapiLatency = CInt(Nodes(i).SelectSingleNode("Settings/wasapiLatencyMS").InnerText) ' WASAPI Latency settings - no longer supported

        newTZDUnit.websocket = WebPort ' Websocket settings currently unused
        newTZDUnit.EmailGroup = Nodes(i).SelectSingleNode("Settings/emailGroup").InnerText

        '---------AXIA CONTROL NODES------------
        Dim ControlNodes As XmlNodeList = Nodes(i).SelectNodes("axiaControlPorts/controlPort")
        For x = 0 To ControlNodes.Count - 1
            ' Children are read by position: 0 port, 1 snakeMode, 2 to 6 pin1 to pin5. Each name
            ' is lowercased before the case-sensitive Enum.Parse, so only lowercase member names
            ' or numbers parse.
            newTZDUnit.ControlPorts.Add(New AxiaControl(CInt(ControlNodes(x).ChildNodes(0).InnerText)) With {._pin1 = CInt([Enum].Parse(GetType(AxiaControl.ControlType), ControlNodes(x).ChildNodes(2).InnerText.ToLower)), ._pin2 = CInt([Enum].Parse(GetType(AxiaControl.ControlType), ControlNodes(x).ChildNodes(3).InnerText.ToLower)), ._pin3 = CInt([Enum].Parse(GetType(AxiaControl.ControlType), ControlNodes(x).ChildNodes(4).InnerText.ToLower)), ._pin4 = CInt([Enum].Parse(GetType(AxiaControl.ControlType), ControlNodes(x).ChildNodes(5).InnerText.ToLower)), ._pin5 = CInt([Enum].Parse(GetType(AxiaControl.ControlType), ControlNodes(x).ChildNodes(6).InnerText.ToLower)), .snakeMode = ControlNodes(x).ChildNodes(1).InnerText})
        Next

        Dim StatusNodes As XmlNodeList = Nodes(i).SelectNodes("axiaStatusPorts/statusPort")
        For x = 0 To StatusNodes.Count - 1
            ' Status children are read as 0 port and 1 to 5 pin1 to pin5, with the same lowercase
            ' parsing.
            newTZDUnit.StatusPorts.Add(New AxiaStatus(CInt(StatusNodes(x).ChildNodes(0).InnerText)) With {._pin1 = CInt([Enum].Parse(GetType(AxiaStatus.Status), StatusNodes(x).ChildNodes(1).InnerText.ToLower)), ._pin2 = CInt([Enum].Parse(GetType(AxiaStatus.Status), StatusNodes(x).ChildNodes(2).InnerText.ToLower)), ._pin3 = CInt([Enum].Parse(GetType(AxiaStatus.Status), StatusNodes(x).ChildNodes(3).InnerText.ToLower)), ._pin4 = CInt([Enum].Parse(GetType(AxiaStatus.Status), StatusNodes(x).ChildNodes(4).InnerText.ToLower)), ._pin5 = CInt([Enum].Parse(GetType(AxiaStatus.Status), StatusNodes(x).ChildNodes(5).InnerText.ToLower))})
        Next

        '----------------WS Port Loading Logic -------------------------
        If Not Nodes(i).SelectSingleNode("wheatstoneStatusPorts") Is Nothing Then
            Dim WsStatusNodes As XmlNodeList = Nodes(i).SelectNodes("wheatstoneStatusPorts/statusPort")
            For x = 0 To WsStatusNodes.Count - 1
                ' Server is stored lowercased; matches against it elsewhere use Option Compare
                ' Text, so case does not matter there.
                newTZDUnit.WSStatusPorts.Add(New WSStatus(CInt(WsStatusNodes(x).ChildNodes(0).InnerText)) With {.Server = WsStatusNodes(x).ChildNodes(1).InnerText.ToLower, .type = CInt([Enum].Parse(GetType(AxiaStatus.Status), WsStatusNodes(x).ChildNodes(2).InnerText.ToLower))})
            Next
        End If

        If Not Nodes(i).SelectSingleNode("wheatstoneControlPorts") Is Nothing Then
            Dim WsControlNodes As XmlNodeList = Nodes(i).SelectNodes("wheatstoneControlPorts/controlPort")
            For x = 0 To WsControlNodes.Count - 1
                newTZDUnit.WSControlPorts.Add(New WSControl(CInt(WsControlNodes(x).ChildNodes(0).InnerText)) With {.Server = WsControlNodes(x).ChildNodes(1).InnerText.ToLower, .type = CInt([Enum].Parse(GetType(AxiaControl.ControlType), WsControlNodes(x).ChildNodes(2).InnerText.ToLower))})
            Next
        End If

        '------TCP SERVER---------
        Dim dataNodes As XmlNodeList = Nodes(i).SelectNodes("TcpDataControlPort/port")
        For x = 0 To dataNodes.Count - 1
            ' ChildNodes(0) of a port element is its text node, giving the port number.
            newTZDUnit._tcpDataServerPort.Add(CInt(dataNodes(x).ChildNodes(0).InnerText))
        Next

        '-------DATA CHANNEL----------------
        Dim portNodes As XmlNodeList = Nodes(i).SelectNodes("dataPorts/port")
        For x = 0 To portNodes.Count - 1

            Dim controlid As Integer = 0
            Dim sendInitMsg As Boolean = False
            Dim address As String = ""
            Dim enableport As Boolean = False

            ' A port without controlID gets the next free ID from GetNextIDUDP over the ports
            ' loaded so far for this unit.
            If portNodes(x).SelectSingleNode("controlID") Is Nothing Then
                controlid = newTZDUnit.GetNextIDUDP(newTZDUnit.dataPortList)
            Else
                controlid = CInt(portNodes(x).SelectSingleNode("controlID").InnerText)
            End If

            Dim initMsg As String = ""
            If Not portNodes(x).SelectSingleNode("enable") Is Nothing Then
                enableport = portNodes(x).SelectSingleNode("enable").InnerText
            End If
            If Not portNodes(x).SelectSingleNode("sendInitMsg") Is Nothing Then
                sendInitMsg = portNodes(x).SelectSingleNode("sendInitMsg").InnerText
            End If
            If Not portNodes(x).SelectSingleNode("initMsg") Is Nothing Then
                initMsg = portNodes(x).SelectSingleNode("initMsg").InnerText
            End If
            If Not portNodes(x).SelectSingleNode("address") Is Nothing Then
                address = portNodes(x).SelectSingleNode("address").InnerText
            End If


            Dim newdataport As New dataChannel(CInt(portNodes(x).SelectSingleNode("datatype").InnerText), CInt(portNodes(x).SelectSingleNode("port").InnerText), newTZDUnit, logger, controlid, address, portNodes(x).SelectSingleNode("id").InnerText)
            newdataport.name = portNodes(x).SelectSingleNode("name").InnerText
            newdataport.enabled = enableport
            newdataport.sendInitMsg = sendInitMsg
            ' The literal two-character sequences \n and \r become LF and CR, so PING\r\n in the
            ' file is sent as PING followed by CR and LF.
            newdataport.initMsg = System.Text.Encoding.UTF8.GetBytes(initMsg.Replace("\n", Chr(10)).Replace("\r", Chr(13)))
            ' buildPort runs once name, enable flag and init message are set; logging and senders
            ' are applied after it.
            newdataport.buildPort()
            If Not portNodes(x).SelectSingleNode("loggingEnabled") Is Nothing Then
                newdataport.loggingEnabled = portNodes(x).SelectSingleNode("loggingEnabled").InnerText
            End If

            Dim sendPorts As XmlNodeList = portNodes(x).SelectNodes("txPorts/txPort")
            For y = 0 To sendPorts.Count - 1

                Dim senderAddress As String = sendPorts(y).SelectSingleNode("address").InnerText
                Dim senderPort As String = sendPorts(y).SelectSingleNode("port").InnerText
                ' datatype 0 adds a TCP sender and 1 a UDP sender; any other value is skipped. The
                ' sender's init text is passed as stored, without the \n and \r replacement used
                ' for the port's own init message.
                If CInt(sendPorts(y).SelectSingleNode("datatype").InnerText) = 0 Then
                    Dim s As New tcpDataClientSend(senderAddress, senderPort, sendPorts(y).SelectSingleNode("init").InnerText, sendPorts(y).SelectSingleNode("name").InnerText, CInt(sendPorts(y).SelectSingleNode("ctlid").InnerText), newdataport.log, CBool(sendPorts(y).SelectSingleNode("enabled").InnerText), sendPorts(y).SelectSingleNode("id").InnerText)
                    If Not sendPorts(y).SelectSingleNode("enabledlog") Is Nothing Then
                        s.loggingEnabled = CBool(sendPorts(y).SelectSingleNode("enabledlog").InnerText)
                    End If
                    newdataport.addSend(s)
                ElseIf CInt(sendPorts(y).SelectSingleNode("datatype").InnerText) = 1 Then
                    Dim s As New udpDataClientSend(senderAddress, CInt(senderPort), sendPorts(y).SelectSingleNode("init").InnerText, sendPorts(y).SelectSingleNode("name").InnerText, CInt(sendPorts(y).SelectSingleNode("ctlid").InnerText), newdataport.log, CBool(sendPorts(y).SelectSingleNode("enabled").InnerText), sendPorts(y).SelectSingleNode("id").InnerText)
                    If Not sendPorts(y).SelectSingleNode("enabledlog") Is Nothing Then
                        s.loggingEnabled = CBool(sendPorts(y).SelectSingleNode("enabledlog").InnerText)
                    End If
                    newdataport.addSend(s)
                End If

            Next

            newTZDUnit.dataPortList.Add(newdataport)

        Next


        AddHandler newTZDUnit.ClearAsioOutput, Sub(index As Integer)
                                                   AsioClear.Enqueue(New AsioClearObject(index))
                                               End Sub
        ' Both branches set the global wave mode; only with an ASIO output are its input and
        ' output objects shared with the unit.
        If Not _asioout Is Nothing Then
            newTZDUnit.asioinputs = _asioout.input
            newTZDUnit.asiooutputs = _asioout.output
            newTZDUnit.WaveOutMode = waveMode
        Else
            newTZDUnit.WaveOutMode = waveMode
        End If


        SyncLock TZDUnits
            TZDUnits.Add(newTZDUnit)
        End SyncLock
        newTZDUnit.StartLoad()

    End Sub
    ''' <summary>
    ''' Registers a new blade group with a fresh guid and a connection to address, then runs StartWS
    ''' after 500 ms, which connects every blade not yet connected and restarts the heartbeat.
    ''' </summary>
    Sub AddWS(name As String, address As String)
        Dim sg = New WSServerGroup(address, System.Guid.NewGuid().ToString(), name)
        wsServerGroup.Add(sg)
        Dim servercon As New TCPConnection(address, 55776)
        AddHandler servercon.Connected, AddressOf WSConnected
        AddHandler servercon.Disconnected, AddressOf WSDisconnected
        AddHandler servercon.SockError, AddressOf WSSocketError
        AddHandler servercon.DataReceived, AddressOf WSDataReceived
        wheatstoneblades.Add(sg, servercon)
        Execute(Sub() StartWS(), 500)
    End Sub

    ''' <summary>
    ''' Disconnects, disposes and removes a blade from both collections; an unknown group changes
    ''' nothing.
    ''' </summary>
    Sub DeleteWSServer(key As WSServerGroup)
        If wheatstoneblades.ContainsKey(key) Then
            wheatstoneblades(key).Disconnect()
            wheatstoneblades(key).Dispose()
            wsServerGroup.Remove(key)
            wheatstoneblades.Remove(key)
        End If
    End Sub
    ''' <summary>
    ''' Creates groups only; StartWS makes the connections. A blade missing address, guid or name
    ''' throws, and the catch drops it and every blade after it.
    ''' </summary>
    Private Sub GetWSBlades(doc As XmlDocument)
        Try
            Dim wheatstoneNodes As XmlNodeList = doc.SelectNodes("/configuration/globalSettings/wheatstoneBlade/blade")

            For i = 0 To wheatstoneNodes.Count - 1
                Dim wsg = New WSServerGroup(wheatstoneNodes(i).SelectSingleNode("address").InnerText, wheatstoneNodes(i).SelectSingleNode("guid").InnerText, wheatstoneNodes(i).SelectSingleNode("name").InnerText)
                wsServerGroup.Add(wsg)
            Next

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Connects every listed group: an existing connection is reconnected only if down, and a
    ''' missing one is created with groupname as host and the same handlers as AddWS. It runs again
    ''' 10 seconds after each drop or socket error.
    ''' </summary>
    Sub StartWS()
        wsheartbeat.Start()
        For i = 0 To wsServerGroup.Count - 1
            If wheatstoneblades.ContainsKey(wsServerGroup(i)) Then
                If wheatstoneblades(wsServerGroup(i)).IsConnected = False Then
                    wheatstoneblades(wsServerGroup(i)).Connect()
                End If
            Else
                Dim servercon As New TCPConnection(wsServerGroup(i).groupname, 55776)
                AddHandler servercon.Connected, AddressOf WSConnected
                AddHandler servercon.Disconnected, AddressOf WSDisconnected
                AddHandler servercon.SockError, AddressOf WSSocketError
                AddHandler servercon.DataReceived, AddressOf WSDataReceived
                wheatstoneblades.Add(wsServerGroup(i), servercon)
                servercon.Connect()
            End If

        Next
    End Sub
    ''' <summary>
    ''' Queries SLIO count, model and version, whose replies are parsed by WSDataReceived,
    ''' subscribes to this blade's ports and tells web clients the blade is connected.
    ''' </summary>
    Public Sub WSConnected(sender As TCPConnection)
        wslogger.Info("Connected to Wheatstone Blade - " & sender.address)
        sender.SendData(vbCrLf & "<SYS?SLIO>" & vbCrLf)
        sender.SendData(vbCrLf & "<SYS?MODEL>" & vbCrLf)
        sender.SendData(vbCrLf & "<SYS?VERSION>" & vbCrLf)

        SendSub(sender)

        Dim jarray As New JArray
        Dim serverGuid = Helpers.GetWSServerGUID(wheatstoneblades, sender)
        jarray.Add(New JObject(New JProperty("wsmsg", "{""guid"": """ + serverGuid + """, ""status"":""connected""}")))

        If Not http Is Nothing Then
            http.BroadcastMessage(jarray.ToString())
        End If
    End Sub

    ''' <summary>
    ''' The timer is stopped while "&lt;&gt;" goes to every blade and started again after, so the
    ''' next beat comes 30 seconds after this one finishes.
    ''' </summary>
    Public Sub SendWSHeartBeat() Handles wsheartbeat.Elapsed

        wsheartbeat.Stop()
        For Each kvp As KeyValuePair(Of WSServerGroup, TCPConnection) In wheatstoneblades
            kvp.Value.SendData("<>" + vbCrLf)
        Next
        wsheartbeat.Start()
    End Sub
    ''' <summary>
    ''' With no port given, finds the sender's group guid by reference and subscribes every control
    ''' and status port of every unit that names that server; under Option Compare Text the server
    ''' match ignores case. With a port given, only that port is subscribed.
    ''' </summary>
    Public Sub SendSub(sender As TCPConnection, Optional subscribe As String = Nothing)
        Dim server = ""
        If subscribe Is Nothing Then
            For Each kvp As KeyValuePair(Of WSServerGroup, TCPConnection) In wheatstoneblades
                If kvp.Value Is sender Then
                    server = kvp.Key._guid
                    Exit For
                End If
            Next
            For i = 0 To TZDUnits.Count - 1
                Dim controls = TZDUnits(i).WSControlPorts.FindAll(Function(x) x.Server = server)
                Dim statuses = TZDUnits(i).WSStatusPorts.FindAll(Function(x) x.Server = server)
                For x = 0 To controls.Count - 1
                    sender.SendData("<SLIOSUB:" & controls(x)._port & "|LVL:1>" & vbCrLf)
                Next
                For x = 0 To statuses.Count - 1
                    sender.SendData("<SLIOSUB:" & statuses(x)._port & "|LVL:1>" & vbCrLf)
                Next
            Next
        Else
            sender.SendData("<SLIOSUB:" & subscribe & "|LVL:1>" & vbCrLf)
        End If

    End Sub
    ''' <summary>
    ''' Tells web clients the blade is gone and runs StartWS 10 seconds later, which reconnects
    ''' every blade that is down.
    ''' </summary>
    Public Sub WSDisconnected(Sender As TCPConnection)
        wslogger.Error("Wheatstone Blade - " & Sender.address & " Disconnected")
        Dim serverGuid = Helpers.GetWSServerGUID(wheatstoneblades, Sender)


        Dim jarray As New JArray
        jarray.Add(New JObject(New JProperty("wsmsg", "{""guid"":""" + serverGuid + """, ""status"":""disconnected""}")))
        If Not http Is Nothing Then
            http.BroadcastMessage(jarray.ToString())
        End If

        Execute(Sub() StartWS(), 10000)
    End Sub
    ''' <summary>
    ''' Same recovery as a disconnect, with the status reported as socket error.
    ''' </summary>
    Public Sub WSSocketError(errormsg As String, Sender As TCPConnection)
        wslogger.Error("Wheatstone Socket Error - " & Sender.address & " Disconnected")
        Dim serverGuid = Helpers.GetWSServerGUID(wheatstoneblades, Sender)


        Dim jarray As New JArray
        jarray.Add(New JObject(New JProperty("wsmsg", "{""guid"":""" + serverGuid + """, ""status"":""socket error""}")))
        If Not http Is Nothing Then
            http.BroadcastMessage(jarray.ToString())
        End If
        Execute(Sub() StartWS(), 10000)

    End Sub
    ''' <summary>
    ''' Splits the receive into lines as AxiaGpioDataReceived does; SLIO events go to
    ''' ProcessSLIOEvent, and SYS replies update the sender's group and are broadcast.
    ''' </summary>
    Public Sub WSDataReceived(sender As TCPConnection, Data As String, BytesReceived As Long)
        wslogger.Info("Wheatstone Receieve - " & sender.address & " - " & Data)
        Dim msgs As String() = Data.Split(New Char() {ControlChars.Cr, ControlChars.Cr, ControlChars.Lf})

        For i = 0 To msgs.Count - 1

            If msgs(i).Contains("<SLIOEVENT") Then
                ProcessSLIOEvent(msgs(i), Helpers.GetWSServerGUID(wheatstoneblades, sender))
            ElseIf msgs(i).Contains("SYS|SLIO:") Then
                Dim kvp = Helpers.GetWSServerGroup(wheatstoneblades, sender)
                If Not kvp.Key Is Nothing Then
                    ' A line <SYS|SLIO:64> gives 64, converted implicitly into sliocount; a
                    ' non-numeric value throws.
                    kvp.Key.sliocount = msgs(i).Replace("<SYS|SLIO:", "").Replace(">", "")
                    Dim jarray As New JArray
                    jarray.Add(New JObject(New JProperty("wsmsg", "{""guid"":""" + kvp.Key._guid + """, ""sliocount"":""" + CStr(kvp.Key.sliocount) + """}")))
                    If Not http Is Nothing Then
                        http.BroadcastMessage(jarray.ToString())
                    End If
                End If
            ElseIf msgs(i).Contains("SYS|MODEL:") Then
                Dim kvp = Helpers.GetWSServerGroup(wheatstoneblades, sender)
                If Not kvp.Key Is Nothing Then
                    kvp.Key.model = msgs(i).Replace("<SYS|MODEL:", "").Replace(">", "")
                    Dim jarray As New JArray
                    jarray.Add(New JObject(New JProperty("wsmsg", "{""guid"":""" + kvp.Key._guid + """, ""model"":""" + kvp.Key.model + """}")))
                    If Not http Is Nothing Then
                        http.BroadcastMessage(jarray.ToString())
                    End If
                End If
            ElseIf msgs(i).Contains("SYS|VERSION:") Then
                Dim kvp = Helpers.GetWSServerGroup(wheatstoneblades, sender)
                If Not kvp.Key Is Nothing Then
                    kvp.Key.version = msgs(i).Replace("<SYS|VERSION:", "").Replace(">", "")
                    Dim jarray As New JArray
                    jarray.Add(New JObject(New JProperty("wsmsg", "{""guid"":""" + kvp.Key._guid + """, ""version"":""" + kvp.Key.version + """}")))
                    If Not http Is Nothing Then
                        http.BroadcastMessage(jarray.ToString())
                    End If
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' For &lt;SLIOEVENT:12|LVL:1&gt; the brackets and word are removed leaving :12|LVL:1; Mid from
    ''' position 2 for IndexOf("|") - 1 = 2 characters gives port 12, and the character after LVL:
    ''' gives 1, so CBool yields True. Units with any control port on this server are collected,
    ''' then their ports matching both port and server are passed on. Parse errors are ignored.
    ''' </summary>
    Sub ProcessSLIOEvent(msg As String, server As String)
        Try
            msg = msg.Replace("<", "").Replace(">", "").Replace("SLIOEVENT", "")
            Dim port = Mid(msg, 2, msg.IndexOf("|") - 1)
            Dim gpiostate = CBool(Mid(msg, msg.IndexOf("LVL:") + 5, 1))
            Dim controlledUnits = New List(Of TZDUnit)
            For i = 0 To TZDUnits.Count - 1
                Dim WSControlPort = TZDUnits(i).WSControlPorts.Find(Function(x) x.Server = server)
                If WSControlPort IsNot Nothing Then
                    controlledUnits.Add(TZDUnits(i))
                End If
            Next
            For i = 0 To controlledUnits.Count - 1

                Dim ControlPorts = controlledUnits(i).WSControlPorts.FindAll(Function(x) x._port = CInt(port) And x.Server = server)
                If Not ControlPorts Is Nothing Then
                    Helpers.ProcessWSDelayControl(controlledUnits(i), ControlPorts, gpiostate, CInt(port))
                End If
            Next

        Catch ex As Exception

        End Try


    End Sub

    Private Sub TZDUnits_OnAdd()
        If waveMode = TZDUnit.WaveOutputMode.ASIO Then
            If _asioout IsNot Nothing Then
            End If
        End If
    End Sub

    Private Sub TZDUnits_Empty()
        If waveMode = TZDUnit.WaveOutputMode.ASIO Then
            If _asioout IsNot Nothing Then
            End If
        End If
    End Sub

    ''' <summary>
    ''' Waits without blocking a thread, then runs action; callers do not await the Task, so an
    ''' exception from action stays in that Task instead of reaching them.
    ''' </summary>
    Public Async Function Execute(ByVal action As Action, ByVal timeoutInMilliseconds As Integer) As Task
        Await Task.Delay(timeoutInMilliseconds)
        action()
    End Function

    ''' <summary>
    ''' Handles EPLicence.DisableCheckTimer by stopping the daily licence check.
    ''' </summary>
    Private Sub DisableLicenceCheckTimer()
        licencetimer.Stop()
        licencetimer.Enabled = False
    End Sub

End Class
