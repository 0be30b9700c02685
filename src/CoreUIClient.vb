' Connects a UI to the core service over a duplex WCF channel and keeps that connection alive on a
' worker thread. CoreUIClient forwards each contract call to its channel, and
' CoreUICallbackHandler turns the service's callbacks into shared events. CoreUIClientControl owns
' one CoreUIClient at a time and builds a new one after each teardown. Its ThreadMain subscribes,
' pings with GetVersion when idle, and reacts to _ConnectEvent, which Disconnect sets whenever the
' client is torn down. The public query methods read the current client and fall back to empty or
' Nothing results when it is not open.
Imports System.ServiceModel
Imports RenleTro.Logger

''' <summary>
''' Every member forwards straight to the duplex channel. Every constructor takes an
''' InstanceContext, which supplies the object that service callbacks are delivered to.
''' </summary>
Public Class CoreUIClient
    Inherits DuplexClientBase(Of ICoreUIService)
    Implements ICoreUIService



    Public Sub New(callbackInstance As System.ServiceModel.InstanceContext)
        MyBase.New(callbackInstance)
    End Sub

    Public Sub New(callbackInstance As System.ServiceModel.InstanceContext, endpointConfigurationName As String)
        MyBase.New(callbackInstance, endpointConfigurationName)
    End Sub

    Public Sub New(callbackInstance As System.ServiceModel.InstanceContext, endpointConfigurationName As String, remoteAddress As String)
        MyBase.New(callbackInstance, endpointConfigurationName, remoteAddress)
    End Sub

    Public Sub New(callbackInstance As System.ServiceModel.InstanceContext, endpointConfigurationName As String, remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(callbackInstance, endpointConfigurationName, remoteAddress)
    End Sub

    Public Sub New(callbackInstance As System.ServiceModel.InstanceContext, binding As System.ServiceModel.Channels.Binding, remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(callbackInstance, binding, remoteAddress)
    End Sub

    ''' <summary>
    ''' CoreUIClientControl counts the link as connected only after this call returns without
    ''' throwing.
    ''' </summary>
    Public Sub Subscribe() Implements ICoreUIService.Subscribe
        MyBase.Channel.Subscribe()
    End Sub

    ''' <summary>
    ''' Disconnect calls this only while the channel is Opened, and before closing it.
    ''' </summary>
    Public Sub Unsubscribe() Implements ICoreUIService.Unsubscribe
        MyBase.Channel.Unsubscribe()
    End Sub

    Public Function DeleteStation(LineNumber As String) As Boolean Implements ICoreUIService.DeleteStation
        Return MyBase.Channel.DeleteStation(LineNumber)
    End Function

    Public Function GetAllStations() As List(Of StationInfo) Implements ICoreUIService.GetAllStations
        Return MyBase.Channel.GetAllStations()
    End Function

    Public Function GetServiceStatuses() As List(Of ServiceStatus) Implements ICoreUIService.GetServiceStatuses
        Return MyBase.Channel.GetServiceStatuses()
    End Function


    Public Function GetStationList() As List(Of StationMaster) Implements ICoreUIService.GetStationList
        Return MyBase.Channel.GetStationList()
    End Function

    Public Function GetAntennaMasterList(StationName As String) As List(Of AntennaMaster) Implements ICoreUIService.GetAntennaMasterList
        Return MyBase.Channel.GetAntennaMasterList(StationName)
    End Function

    Public Function GetVersion() As String Implements ICoreUIService.GetVersion
        Return MyBase.Channel.GetVersion()
    End Function

    Public Function InsertStation(StnMaster As StationMaster) As Boolean Implements ICoreUIService.InsertStation
        Return MyBase.Channel.InsertStation(StnMaster)
    End Function

    Public Function UpdateStation(StnMaster As StationMaster) As Boolean Implements ICoreUIService.UpdateStation
        Return MyBase.Channel.UpdateStation(StnMaster)
    End Function

    Public Function UpdateStationList() As Boolean Implements ICoreUIService.UpdateStationList
        Return MyBase.Channel.UpdateStationList()
    End Function


    Public Function UpdateAntennaMaster(AntMstr As AntennaMaster) As Boolean Implements ICoreUIService.UpdateAntennaMaster
        Return MyBase.Channel.UpdateAntennaMaster(AntMstr)
    End Function

    Public Function InsertAntennaMaster(AntMstr As AntennaMaster) As Boolean Implements ICoreUIService.InsertAntennaMaster
        Return MyBase.Channel.InsertAntennaMaster(AntMstr)
    End Function

    Public Function DeleteAntennaMaster(StnName As String, AntId As Integer) As Boolean Implements ICoreUIService.DeleteAntennaMaster
        Return MyBase.Channel.DeleteAntennaMaster(StnName, AntId)
    End Function

End Class


''' <summary>
''' Re-raises the service's callbacks as shared events. They are Shared because CoreUIClientControl
''' creates the handler itself and exposes no reference to it, so listeners attach on the class
''' rather than on an instance.
''' </summary>
Public Class CoreUICallbackHandler
    Implements ICoreUIServiceEvents


    Public Shared Event ServiceStateStateChanged As ServiceStateChangedDelegate
    Public Shared Event StationEvent As StationChangedDelegate

    ''' <summary>
    ''' Handlers must be attached to ServiceStateStateChanged, whose name differs from this
    ''' method's.
    ''' </summary>
    Public Sub ServiceStateChanged(DBStatus As ServiceStatus) Implements ICoreUIServiceEvents.ServiceStateChanged
        RaiseEvent ServiceStateStateChanged(DBStatus)
    End Sub

    Public Sub StationChanged(EventType As StationEventType, StnInfo As StationInfo) Implements ICoreUIServiceEvents.StationChanged
        RaiseEvent StationEvent(EventType, StnInfo)
    End Sub
End Class

Public Class CoreUIClientControl
    Inherits RenleTro.Threading.ThreadManager


#Region " Constants "

    ''' <summary>
    ''' Wait in milliseconds for WaitAny until the first successful subscribe.
    ''' </summary>
    Private Const DFT_RECEIVE_TIMEOUT As Integer = 5000
    ''' <summary>
    ''' Replaces the 5000 ms wait once connected; if nothing is signalled for 15000 ms, the thread
    ''' sends GetVersion to keep the channel in use.
    ''' </summary>
    Private Const DFT_SUBSCRIBE_TIMEOUT As Integer = 15000
    Private Const DFT_REQUEST_ACTIVE_STATIONS_DELAY As Integer = 3600000

    Private Const DFT_REQUEST_EMPLOYEES_DELAY As Integer = (3600 * 24) * 1000
#End Region
#Region " Class Level Variables "

    ''' <summary>
    ''' This is only a default; the constructor always replaces it with its argument.
    ''' </summary>
    Private _EndPointName As String = "NetTcpBinding_ICoreUIService"

    'Timeouts
    Private _ReceiveTimeout As Integer = DFT_RECEIVE_TIMEOUT

    'Events
    Private _ConnectEvent As New System.Threading.ManualResetEvent(False)
    Private _ShutdownEvent As System.Threading.ManualResetEvent
    Private _ReceiveEvent As System.Threading.ManualResetEvent

    'Client
    Private _InstanceContext As System.ServiceModel.InstanceContext
    Private _ServerURI As System.Uri
    Private _Client As CoreUIClient
    Private _LastErrMsg As String

    Private _vDBOutput As StationMaster
    Private _vErrorCode As ErrorCode = ErrorCode.Success
    Private _vErrMsg As String = ""

    'Timers
    Private _ReconnectTimer As DateTime
    Private _RequestCurList As DateTime

#End Region

#Region " Events "

    Public Delegate Sub ConnectionStatusChangedDelegate(sender As Object, IsConnected As Boolean)

    ''' <summary>
    ''' Raised with False on each drop or rebuild, and with True only after Subscribe succeeds; it
    ''' is raised from the worker thread.
    ''' </summary>
    Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate

#End Region

#Region " Name "

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Pridanor Client"
        End Get
    End Property

#End Region

#Region " Simplified States "

    ''' <summary>
    ''' Copies _Client into a local first, because the worker thread's Disconnect can set the field
    ''' to Nothing between the null test and the State read.
    ''' </summary>
    Public ReadOnly Property IsConnected As Boolean
        Get
            Dim Client As CoreUIClient = Me._Client
            Return (Client IsNot Nothing) AndAlso (Client.State = System.ServiceModel.CommunicationState.Opened)
        End Get
    End Property

#End Region


#Region " Constructor "
    ''' <summary>
    ''' Creates the client without opening it; the first call opens the channel, and ThreadMain
    ''' makes that call through Subscribe.
    ''' </summary>
    Public Sub New(EndPointName As String)

        Me._EndPointName = EndPointName


        Me._ShutdownEvent = New System.Threading.ManualResetEvent(False)
        Me._ReceiveEvent = New System.Threading.ManualResetEvent(False)
        ' The same InstanceContext, and so the same callback handler, is reused for every client
        ' that ThreadMain rebuilds.
        Me._InstanceContext = New System.ServiceModel.InstanceContext(New CoreUICallbackHandler)
        Me._Client = New CoreUIClient(Me._InstanceContext, Me._EndPointName)

    End Sub
#End Region

#Region " Connect when called "

    Protected Sub Connect()


    End Sub


#End Region

#Region " Get a list of all stations "

    ''' <summary>
    ''' Returns an empty list, never Nothing, when not connected or when the call throws; the
    ''' exception is discarded.
    ''' </summary>
    Public Function GetAllStations() As List(Of StationInfo)

        Try

            If Me.IsConnected Then Return Me._Client.GetAllStations

        Catch ex As Exception

        End Try

        Return New List(Of StationInfo)

    End Function

#End Region

#Region "Updates a list of all stations"

    ''' <summary>
    ''' Returns nothing and discards any exception, so callers cannot tell whether the update
    ''' reached the service.
    ''' </summary>
    Public Sub UpdateStationList()

        Try

            If Me.IsConnected Then Me._Client.UpdateStationList()

        Catch ex As Exception

        End Try

    End Sub

#End Region


#Region " Get a list of services and their current status "

    ''' <summary>
    ''' Gets a current of all services and their current status
    ''' </summary>
    ''' <returns></returns>
    Public Function GetServiceStatuses() As List(Of ServiceStatus)

        ' Unlike GetAllStations, this yields Nothing when not connected or on failure, so callers
        ' must test for Nothing.
        Try
            If Me.IsConnected Then

                Return Me._Client.GetServiceStatuses

            End If

        Catch ex As Exception

        End Try

        Return Nothing

    End Function

#End Region

#Region " Thread Main "

    ''' <summary>
    ''' Runs until the base class's ShutdownEvent is set, rebuilding, subscribing and pinging the
    ''' client on each pass.
    ''' </summary>
    Protected Overrides Sub ThreadMain()

        Me._ReconnectTimer = DateTime.Now
        Me._RequestCurList = DateTime.Now.Subtract(New TimeSpan(0, 0, 10))

        ' Only a timeout has a branch; a signalled event simply ends the wait early, so the loop
        ' re-checks its flags at once.
        Dim Items() As System.Threading.WaitHandle = New System.Threading.WaitHandle() {Me._ReceiveEvent, Me._ConnectEvent, MyBase.ShutdownEvent}
        Dim Done As Boolean = False
        Dim Connected As Boolean = False
        Dim CurrentTimeout = DFT_RECEIVE_TIMEOUT

        Dim sw As New Stopwatch

        ' At 1 ms the elapsed-time test below passes on almost any pass, so the pace of retries
        ' comes from the WaitAny timeout instead.
        Me._ReceiveTimeout = 1 'Force an immediate reconnect attempt

        sw.Start()
        Do


            'Try to reconnect upon losing connection
            Try

                ' This 100 ms wait also paces every pass of the loop.
                If MyBase.ShutdownEvent.WaitOne(100, False) Then

                    Done = True

                Else

                    If Me._ConnectEvent.WaitOne(0, False) Then
                        Me.Disconnect()
                        ' Reset must come after Disconnect, because Disconnect sets this event
                        ' again on its way out.
                        Me._ConnectEvent.Reset()

                        RaiseEvent ConnectionStatusChanged(Me, False)

                        ' The new client is not opened here; the next Subscribe opens it.
                        Me._Client = New CoreUIClient(Me._InstanceContext, Me._EndPointName)

                        sw = System.Diagnostics.Stopwatch.StartNew
                    End If


                    If Not Me.IsConnected Then 'Make an attempt to reconnect

                        ' Connected holds the previous pass's state, so a drop raises
                        ' ConnectionStatusChanged(False) once rather than on every pass.
                        If Connected Then

                            sw = System.Diagnostics.Stopwatch.StartNew
                            RaiseEvent ConnectionStatusChanged(Me, False)

                            Connected = False

                        End If

                        ' Example: Subscribe fails, and Disconnect sets _ConnectEvent. The next
                        ' pass rebuilds the client and restarts sw at 0, so this test fails.
                        ' WaitAny then times out after 5000 ms, and the pass after that, following
                        ' the 100 ms shutdown wait, retries, about 5.1 s later.
                        If sw.ElapsedMilliseconds > Me._ReceiveTimeout Then

                            sw.Reset()

                            ' On failure Subscribe disconnects, which sets _ConnectEvent, so the
                            ' next pass builds a new client.
                            If Not Me.Subscribe() Then

                                sw = System.Diagnostics.Stopwatch.StartNew

                            Else

                                Connected = True

                                RaiseEvent ConnectionStatusChanged(Me, True)

                            End If

                        End If

                    Else

                        ' Once set, this stays at 15000 ms for the rest of the thread's life, so
                        ' reconnect attempts after a later drop are spaced about 15.1 s apart.
                        CurrentTimeout = DFT_SUBSCRIBE_TIMEOUT

                    End If


                    Select Case System.Threading.WaitHandle.WaitAny(Items, CurrentTimeout, False)

                        Case System.Threading.WaitHandle.WaitTimeout  'Nothing signalled, keep the connection alive


                            ' If the ping throws, the exception is logged below, and the client's
                            ' State decides whether the next pass reconnects.
                            If Me.IsConnected Then

                                Me._Client.GetVersion()


                            End If

                    End Select

                End If


            Catch ex As Exception

                ' Each exception in a pass is logged and swallowed, so the loop keeps running
                ' until shutdown.
                Logger.AppLogger.LogMsg(Logger.LogLevel.Warning, "CoreUIClientControl.ThreadMain::Caught Exception: {0}", ex)

            End Try

        Loop Until Done

        ' Leaving the loop closes or aborts the client, and Disconnect sets _ConnectEvent once
        ' more.
        Me.Disconnect()

    End Sub

#End Region

#Region " Subscribe "

    ''' <summary>
    ''' True only if the Subscribe call returned without throwing; on any exception the client is
    ''' torn down and False is returned.
    ''' </summary>
    Private Function Subscribe() As Boolean

        Try
            Me._Client.Subscribe()

            Return True

        Catch ex As Exception

            Me.Disconnect()

        End Try

        Return False

    End Function

#End Region

#Region " Disconnect "

    Private Sub Disconnect()

        Try

            If Me._Client IsNot Nothing Then

                ' A faulted channel cannot be closed gracefully, so it is aborted instead;
                ' otherwise the service is told to unsubscribe only while the channel is still
                ' Opened.
                If Me._Client.State <> System.ServiceModel.CommunicationState.Faulted Then

                    If Me.IsConnected Then Me._Client.Unsubscribe()

                    Me._Client.Close()

                Else

                    Me._Client.Abort()

                End If

            End If

        Catch ex As Exception

            ' Unsubscribe or Close can throw on a broken connection; Abort then releases the
            ' channel without further communication.
            Me._Client.Abort()

        Finally
            ' Cleared in every case, so IsConnected reads False until ThreadMain builds a new
            ' client.
            Me._Client = Nothing
        End Try

        ' Signals ThreadMain to build a fresh client on its next pass.
        Me._ConnectEvent.Set()

    End Sub

#End Region


End Class
