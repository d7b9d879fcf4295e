' Stand-in for the maker's general library (RenleTro.Threading): the members that the service calls.
Imports System.Threading

Namespace RenleTro.Threading
    ''' <summary>
    ''' Base of a manager that does its work on a thread of its own, from Start until Stop.
    ''' </summary>
    Public MustInherit Class ThreadManager
        ''' <summary>
        ''' How long a manager waits on one event before it looks at the next, in milliseconds.
        ''' </summary>
        Public Const POLL_WAIT_TIME As Integer = 100
        Public Const SECOND_MILLISECONDS As Integer = 1000
        ''' <summary>
        ''' The place of WakeupEvent in a manager's own array of wait handles.
        ''' </summary>
        Protected Const WakeupIndex As Integer = 0

        Protected ThreadSuspendTime As Integer = POLL_WAIT_TIME
        ''' <summary>
        ''' Set by Stop: the manager's thread ends its work.
        ''' </summary>
        Protected ReadOnly mEvntShutdown As New ManualResetEvent(False)
        Private ReadOnly mEvntWakeup As New ManualResetEvent(False)
        Private mThread As Thread

        Public MustOverride ReadOnly Property Name As String

        ''' <summary>
        ''' The manager's work, run on its own thread; it returns once a shutdown is requested.
        ''' </summary>
        Protected MustOverride Sub ThreadMain()

        Public ReadOnly Property ShutdownEvent As WaitHandle
            Get
                Return mEvntShutdown
            End Get
        End Property

        ''' <summary>
        ''' Set by Stop, beside ShutdownEvent, to wake a thread that waits on nothing else.
        ''' </summary>
        Public ReadOnly Property WakeupEvent As WaitHandle
            Get
                Return mEvntWakeup
            End Get
        End Property

        Public ReadOnly Property HasShutdownRequest As Boolean
            Get
                Return mEvntShutdown.WaitOne(0)
            End Get
        End Property

        ''' <summary>
        ''' Starts the manager's thread. False when it is running already.
        ''' </summary>
        Public Function Start() As Boolean
            SyncLock mEvntShutdown
                If mThread IsNot Nothing AndAlso mThread.IsAlive Then Return False
                mEvntShutdown.Reset()
                mEvntWakeup.Reset()
                mThread = New Thread(AddressOf ThreadMain) With {.Name = Name, .IsBackground = True}
                mThread.Start()
            End SyncLock
            Logger.Log(Logger.LogLevel.Debug, "Started {0}", Name)
            Return True
        End Function

        ''' <summary>
        ''' Asks the manager's thread to end; with Wait, returns once it has ended.
        ''' </summary>
        Public Function [Stop](Wait As Boolean) As Boolean
            mEvntShutdown.Set()
            mEvntWakeup.Set()
            If Wait AndAlso mThread IsNot Nothing AndAlso mThread IsNot Thread.CurrentThread Then mThread.Join()
            Logger.Log(Logger.LogLevel.Debug, "Stopped {0}", Name)
            Return True
        End Function

        ''' <summary>
        ''' Announces a manager class whose instance is started by its own Start.
        ''' </summary>
        Public Shared Sub Import(ManagerType As Type)
            Logger.Log(Logger.LogLevel.Debug, "Imported {0}", ManagerType.Name)
        End Sub

        ''' <summary>
        ''' Joins a manager to the running ones: its thread starts.
        ''' </summary>
        Public Shared Sub Import(Manager As ThreadManager)
            Import(Manager.GetType())
            Manager.Start()
        End Sub

        Public Shared Function Export(Manager As ThreadManager) As Boolean
            Return Export(Manager, False)
        End Function

        ''' <summary>
        ''' Stops a manager; Force waits until its thread has ended. False when there is no manager.
        ''' </summary>
        Public Shared Function Export(Manager As ThreadManager, Force As Boolean) As Boolean
            If Manager Is Nothing Then Return False
            Return Manager.Stop(Force)
        End Function
    End Class
End Namespace
