Imports RenleTro.Core.DataInterfaces
Imports RenleTro.GalaxyTrack.IxreLia.Core
Imports System.ServiceModel
Imports RenleTro
Imports RenleTro.DependencyInjection

Namespace GalaxyTrack_Server
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Public Class SvcMain
    Inherits System.ServiceProcess.ServiceBase

#Region "Constructor"

    ''' <summary>
    ''' Initializes a new instance of the <see cref="SvcMain" /> class.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Component Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        'Add an event source for this server
        Me.EventLog.Source = EVENTLOGGER_SOURCE
        Me.EventLog.Log = EVENTLOGGER_LOGNAME

        'Register this event log source to the eventlog
        If Not System.Diagnostics.EventLog.SourceExists(EVENTLOGGER_SOURCE) Then
            ' Creating an event source needs administrative rights. It only runs when the source
            ' is not yet registered, so installing or running once as an administrator lets later
            ' starts skip it.
            System.Diagnostics.EventLog.CreateEventSource(EVENTLOGGER_SOURCE, EVENTLOGGER_LOGNAME)
        End If
    End Sub

#End Region

#Region "Component Designer required"

    ''' <summary>
    ''' Required by the Component Designer.
    ''' </summary>
    Private components As System.ComponentModel.IContainer


    ''' <summary>
    ''' Clean up any resources being used.
    ''' </summary>
    ''' <param name="disposing">if set to <c>true</c> release both managed and unmanaged resources; otherwise, only unmanaged resources.</param>
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Managed components are released only on an explicit Dispose, not from a finalizer.
            If disposing Then
                If components IsNot Nothing Then
                    components.Dispose()
                End If
            End If
        Finally
            ' In a Finally block, so the base class is disposed even if disposing the components
            ' throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ''' <summary>
    ''' Required method for Designer support.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.ServiceName = "SvcMain"
    End Sub

#End Region

#Region "Event Logger Constants"

    ''' <summary>
    ''' The eventlogger source used for these classes
    ''' </summary>
    Public Const EVENTLOGGER_SOURCE = "GalaxyTrackServer"

    ''' <summary>
    ''' The eventlogger log used to saved eventlogger messages
    ''' </summary>
    Public Const EVENTLOGGER_LOGNAME = "GalaxyTrack"

#End Region

#Region "Class Variables"

    ''' <summary>
    ''' These fields are Nothing until OnStart assigns them.
    ''' </summary>
    Protected mSysMgr As SystemManager
    Protected mHost As ServiceHost
    Protected mDataHost As ServiceHost
    Protected mGalaxyTRACKHostService As GalaxyTrackHostService

#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' Execute when the Windows service is started
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()>
    <MTAThread()>
    Shared Sub Main()

        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one user Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New SvcMain}

        ' Run blocks until every service in the array has stopped.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)

    End Sub

    ''' <summary>
    ''' Event fired when the service is started
    ''' </summary>
    ''' <param name="args"></param>
    Protected Overrides Sub OnStart(ByVal args() As String)

        ' This entry is written before any host opens, so it appears in the log even if a later
        ' step in OnStart throws.
        Me.EventLog.WriteEntry("Service has been started.", EventLogEntryType.Information)

        'Initialize the dependency injection class
        Dim injection As New DependencyInjection()
        ' The logger uses the same source and log name as the service's own event log entries.
        Call RenleTro.Logger.LogMgr.GetInstance(RenleTro.Logger.LogLevel.Error, EVENTLOGGER_SOURCE, EVENTLOGGER_LOGNAME).LogWrite()

        'Get the system manager
        mSysMgr = SystemManager.GetInstance

        'Create the spas host service object
        mGalaxyTRACKHostService = New GalaxyTrackHostService(mSysMgr)

        'Create the section host our GalaxyTRACKHostService object
        mHost = New ServiceHost(mGalaxyTRACKHostService, New Uri() {})

        'Start this host object
        mHost.Open()

        'Create the section host our GalaxyTrackData object
        mDataHost = New ServiceHost(GetType(GalaxyTrackData), New Uri() {})

        'Start this host object
        mDataHost.Open()

        'Start listening to messages
        Call mSysMgr.Start()
    End Sub

    ''' <summary>
    ''' Event fireed when the service is stopped
    ''' </summary>
    Protected Overrides Sub OnStop()

        ' The stop entry is written before the system manager is stopped.
        Me.EventLog.WriteEntry("Service has been stopped.", EventLogEntryType.Information)

        'Close both hosts that OnStart opened
        mHost.Close()
        mDataHost.Close()

        'Stop the system manager
        mSysMgr.Stop(True)
    End Sub

#End Region

End Class
End Namespace
