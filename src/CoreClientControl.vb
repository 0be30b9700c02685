' Keeps a station connected to a duplex service and relays RFID tag observations to it, running
' its own worker loop through ThreadManager. ThreadMain builds the service proxy whenever the
' connection-key event is set, authenticates with the Base64 serial number, and spaces out failed
' attempts by a delay chosen from the error code. Observations from LogObservation are sent while
' connected and spilled to a TagObservationStore directory while not, and stored ones are sent
' before newer queued ones. The public request methods call the proxy on the caller's thread under
' a lock on it and re-authenticate once on NotAuthorized. Restart and SetStationStatus signal the
' worker through manual-reset events, and a failed call drops the proxy and sets the
' connection-key event so the next pass rebuilds it.
Imports System.ServiceModel
Imports System.Threading
Imports System.IO
Imports RenleTro.RFID.EPCglobal
Imports RenleTro.Threading
Imports RenleTro.Utility
Imports RenleTro.Logger

Public Class CoreClientControl
    Inherits ThreadManager

#Region "Consts"
    ''' <summary>
    ''' Passed to the BlockingQueue constructor as its allocation. LogObservation refuses new
    ''' observations once the queue reports IsFull.
    ''' </summary>
    Private Const STATION_LOG_OBS_ALLOCATION As Integer = 1000

    ''' <summary>
    ''' 15 000 ms. Once a connected pass has run, it becomes the WaitAny timeout for every later
    ''' pass of ThreadMain. An idle loop therefore wakes and re-sends station status at about this
    ''' interval.
    ''' </summary>
    Private Const MIN_EXCEPTION_RETRY_DELAY_MS As Integer = (1 * 15000)

    ''' <summary>
    ''' 5 000 ms. This is the first WaitAny timeout. It is also the gap between authentication
    ''' attempts after a DatabaseError or ServerFault reply.
    ''' </summary>
    Private Const CONN_BAD_AUTH_RETRY_DURATION_MS As Integer = (1 * 5000)

    ''' <summary>
    ''' 12 × 5 000 = 60 000 ms (one minute) between authentication attempts after a NotAuthorized
    ''' reply.
    ''' </summary>
    Private Const CONN_BAD_AUTH_KEY_RETRY_DURATION_MS As Integer = (12 * 5000)

    ''' <summary>
    ''' 288 × 5 000 = 1 440 000 ms (24 minutes) between authentication attempts after an
    ''' InvalidActivationKey reply.
    ''' </summary>
    Private Const CONN_BAD_AUTH_FINAL_RETRY_DURATION_MS As Integer = (288 * 5000)

#End Region

#Region "Attributes"

    ''' <summary>
    ''' Minimum time the stopwatch must show before the disconnected loop authenticates again.
    ''' ThreadMain starts it at 1 ms, so the first attempt is not held back. The value left by the
    ''' last failure carries over to later disconnections.
    ''' </summary>
    Private mintExcepRetryDurMs As Integer

    Private mustrEndPointName As String

    ''' <summary>
    ''' Optional address override. InitMembers leaves it Nothing, so proxies use only the named
    ''' endpoint until Restart supplies a non-blank value.
    ''' </summary>
    Private mustrUri As String

    ''' <summary>
    ''' The current proxy. Only the key-change branch of ThreadMain assigns a new one, and
    ''' DisconnectProxy_CKOK sets it to Nothing. Every service call is made while holding a lock on
    ''' this instance.
    ''' </summary>
    Private mCoreClntCtrl As CoreClient

    ''' <summary>
    ''' Created once, in InitMembers, around a CoreCallbackHandler. It is handed to every proxy that
    ''' ThreadMain builds.
    ''' </summary>
    Private mCoreClntCtrlSessnInstCntxt As InstanceContext

    ''' <summary>
    ''' UTF-8 bytes of the serial number in Base64, as produced by EncodeBase64. AuthenticateStation
    ''' sends this value.
    ''' </summary>
    Private mstrKeySrlNum As String

    ''' <summary>
    ''' Last authentication reply. IsConnected_ConnectionKey reads it, and through it so does
    ''' IsConnected. DisconnectProxy_CKOK does not clear it, so after a disconnect it still holds
    ''' the previous result.
    ''' </summary>
    Private mCoreAuthRspnse As CoreAuthResponse

    ''' <summary>
    ''' Never reassigned, so it serialises AuthenticateStation across the worker thread and caller
    ''' threads.
    ''' </summary>
    Private ReadOnly mobjAuthLock As New Object

    ''' <summary>
    ''' Token from the last authentication, passed to every service call. AuthenticateStation
    ''' overwrites it and DisconnectProxy_CKOK sets it to Nothing.
    ''' </summary>
    Private mstrAuthTkn As String


    Private mstrStationId As String

    Private menumErrCode As ErrorCode

    Private mstrLastErrorMessage As String

    Private mdtmStartTime As DateTime

    Private mdtmLastKeepAlive As DateTime

    ''' <summary>
    ''' Sent by SetStationStatus_CKOK. SetStationStatus writes it from any thread.
    ''' </summary>
    Private mStationStatus As StationStatus

    ''' <summary>
    ''' While set, the next pass of ThreadMain tears down the proxy and builds a new one. It starts
    ''' set and is set again by Restart and by every disconnect or authentication failure.
    ''' </summary>
    Private mManualEvent_ConnectionKeyChanged As ManualResetEvent

    ''' <summary>
    ''' Tells ThreadMain to push mStationStatus on the next connected pass. It is also set after a
    ''' successful authentication so the status is sent at once.
    ''' </summary>
    Private mManualEvent_StationStatusChanged As ManualResetEvent

    Private mManualWaitEvent_DataAvailable As ManualResetEvent

    ''' <summary>
    ''' Disk-backed store under mObsStoreDirPath. It holds observations that could not be sent from
    ''' the in-memory queue.
    ''' </summary>
    Private mTagObservationStore As TagObservationStore

    ''' <summary>
    ''' In-memory hand-off from LogObservation, which any thread may call, to the worker loop, which
    ''' sends or persists the entries.
    ''' </summary>
    Private mBlockingQueue_Observations As BlockingQueue(Of Observation)

    Private mObsStoreDirPath As String

#End Region

#Region " Events "

    ''' <summary>
    ''' AuthenticationChanged passes the full authentication reply. ConnectionStatusChanged passes
    ''' only whether the station is now connected.
    ''' </summary>
    Public Delegate Sub AuthenticationChangedDelegate(sender As Object, AuthRsp As CoreAuthResponse)

    Public Delegate Sub ConnectionStatusChangedDelegate(sender As Object, IsConnected As Boolean)

    ''' <summary>
    ''' Raised on the worker thread: False when a proxy is rebuilt or a connection is lost, True
    ''' after a successful authentication. Handlers run on that thread.
    ''' </summary>
    Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate

    ''' <summary>
    ''' AuthenticationStation raises this only when the error code differs from the previous reply.
    ''' ThreadMain also raises it after every attempt it makes, so one attempt can produce two
    ''' events. It may fire on a caller's thread.
    ''' </summary>
    Public Event AuthenticationChanged As AuthenticationChangedDelegate

#End Region

#Region " Methods "

    ''' <summary>
    ''' Returns the Base64 form of the UTF-8 bytes of str; for example "AB" gives "QUI=". If
    ''' encoding throws, as a Nothing input does, it logs a warning and returns Nothing.
    ''' </summary>
    Private Function EncodeBase64(str As String) As String
        Dim strEncodKey As String = Nothing
        Try
            strEncodKey = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(str))
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.WARNING, "GalaxyTrack - EncodeBase64(...) - ""Failed Encode Base64 ({0}), Exception: {1}""", str, ex.Message)
        End Try
        Return strEncodKey
    End Function

    ''' <summary>
    ''' The result is computed once and kept in a Static local for later calls. It is
    ''' CommonApplicationData, then the company name, then the product name, with characters illegal
    ''' in file names replaced by "_".
    ''' </summary>
    Public Shared Function GetCommonAppDataPath() As String
        Static s_strAppDataPath As String = Nothing
        If (s_strAppDataPath Is Nothing) Then
            s_strAppDataPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)

            s_strAppDataPath = Path.Combine(s_strAppDataPath, RenleTro.Utility.Misc.RemoveIllegalCharsInFileName(My.Application.Info.CompanyName, "_"))
            s_strAppDataPath = Path.Combine(s_strAppDataPath, RenleTro.Utility.Misc.RemoveIllegalCharsInFileName(My.Application.Info.ProductName, "_"))

        End If
        Return s_strAppDataPath
    End Function

    ''' <summary>
    ''' The key-changed event starts signalled, so the first pass of ThreadMain builds the proxy.
    ''' Until the first authentication the response carries NoResponse.
    ''' </summary>
    Public Sub New(EndPointName As String, SerialNumber As String)
        ' InitMembers uses none of the events, so it can run before they are created.
        InitMembers(EndPointName, SerialNumber)
        mManualEvent_ConnectionKeyChanged = New ManualResetEvent(True)
        mManualEvent_StationStatusChanged = New ManualResetEvent(False)
        mManualWaitEvent_DataAvailable = New ManualResetEvent(False)
        mStationStatus = New StationStatus()
        mCoreAuthRspnse = New CoreAuthResponse(ErrorCode.NoResponse, "Not Authenticated")
    End Sub

    ''' <summary>
    ''' Set the serial number and initialize data structures
    ''' </summary>
    ''' <param name="EndPointName"></param>
    ''' <param name="SerialNumber"></param>
    ''' <remarks></remarks>
    Private Sub InitMembers(EndPointName As String, SerialNumber As String)
        ' The serial number is stored only in encoded form. Restart repeats this step for a new
        ' serial.
        mstrKeySrlNum = EncodeBase64(SerialNumber)
        mustrEndPointName = EndPointName
        ' The callback handler lets the service call back into this station over the duplex
        ' proxies.
        mCoreClntCtrlSessnInstCntxt = New InstanceContext(New CoreCallbackHandler)

        mBlockingQueue_Observations = New BlockingQueue(Of Observation)(STATION_LOG_OBS_ALLOCATION)


        ' GetFullPath resolves the path to an absolute one before the store is created. The
        ' directory is made here because TagObservationStore is given the path of an existing
        ' folder.
        mObsStoreDirPath = Path.GetFullPath(Path.Combine(GetCommonAppDataPath(), "ObsStore"))
        ' Create Observation Store if it does not exist
        If Not System.IO.Directory.Exists(mObsStoreDirPath) Then
            System.IO.Directory.CreateDirectory(mObsStoreDirPath)
        End If

        mTagObservationStore = New TagObservationStore(mObsStoreDirPath)
    End Sub

    ''' <summary>
    ''' Only replaces the connection settings and sets the key-change event. The worker thread
    ''' disconnects and builds the new proxy on its next pass, so a caller's request in the meantime
    ''' still uses the old proxy.
    ''' </summary>
    Public Sub Restart(EndPointName As String, RemoteUri As String, SerialNumber As String)
        mustrEndPointName = EndPointName
        mustrUri = RemoteUri
        mstrKeySrlNum = EncodeBase64(SerialNumber)
        mManualEvent_ConnectionKeyChanged.Set()
    End Sub

    ''' <summary>
    ''' True only when a proxy exists, its channel is Opened and the last authentication succeeded.
    ''' A freshly built WCF proxy is not yet Opened, so this stays False until a call such as
    ''' AuthenticateStation opens its channel.
    ''' </summary>
    Public Overloads ReadOnly Property IsConnected As Boolean
        Get
            ' The field is copied first because another thread may set it to Nothing between the
            ' null test and the State read.
            Dim objCoreClnt As CoreClient = mCoreClntCtrl
            Return ((objCoreClnt IsNot Nothing) AndAlso
                    (objCoreClnt.State = CommunicationState.Opened) AndAlso
                    IsConnected_ConnectionKey())
        End Get
    End Property


    Public ReadOnly Property UpTime As TimeSpan
        Get
            ' Measured from the start of ThreadMain. Before the worker runs, mdtmStartTime is
            ' DateTime.MinValue, so the result is very large.
            Return (DateTime.Now - mdtmStartTime)
        End Get
    End Property

#Region "Error Handling"

    Public ReadOnly Property LastErrorCode As ErrorCode
        Get
            ' Last set by SetLastErrorVariables or by a failed AuthenticateStation. Only some
            ' request methods record their reply here.
            Return menumErrCode
        End Get
    End Property

    Public ReadOnly Property LastErrorMessage As String
        Get
            Return mstrLastErrorMessage
        End Get
    End Property

#End Region

#Region "Station Status Methods"

    Public ReadOnly Overrides Property Name As String
        Get
            Return "CoreClientControl"
        End Get
    End Property

    ''' <summary>
    ''' Never blocks and never calls the service. It queues Obs.Clone rather than Obs and leaves
    ''' sending to the worker. When the queue is full it logs the count and returns False, so the
    ''' caller must keep or drop the observation itself.
    ''' </summary>
    Public Function LogObservation(Obs As Observation) As Boolean
        If (mBlockingQueue_Observations.IsFull = False) Then
            AppLogger.LogMsg(LogLevel.FINE, "GalaxyTrack - LogObservation(...) - ""Adding to Blocking Queue""")

            mBlockingQueue_Observations.Enqueue(Obs.Clone)

            Return True
        Else
            AppLogger.LogMsgUncond(LogLevel.FINE, "GalaxyTrack - LogObservation(...) - Observations in the Blocking Queue: " & mBlockingQueue_Observations.Count.ToString)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Sends at once on the caller's thread, bypassing the queue and the store. If the call cannot
    ''' be made, nothing is kept for a later retry.
    ''' </summary>
    Public Function LogDeactivate(obs As Observation, ByRef reply As CoreResponse) As Boolean
        Return LogObservation_local(obs, reply)
    End Function

    ''' <summary>
    ''' Template for the request methods that follow. If not connected, it replies NotAuthorized
    ''' with "Connection Not Available". Otherwise it calls the proxy under a lock on it, and on
    ''' NotAuthorized re-authenticates and retries once. Any exception drops the proxy for the
    ''' worker to rebuild. If the retry throws after a NotAuthorized reply, that first reply is what
    ''' the caller gets. A reply still Nothing becomes ServerFault.
    ''' </summary>
    Public Function GetAntennaMaster(Aisle As String, ByRef Reply As AntennaMaster) As Boolean
        Reply = Nothing
        Try
            If (IsConnected) Then
                SyncLock mCoreClntCtrl
                    Reply = mCoreClntCtrl.GetAntennaMaster(mstrAuthTkn, Aisle)
                    If (Reply.ErrCode = ErrorCode.NotAuthorized) Then
                        If (AuthenticateStation()) Then
                            Reply = mCoreClntCtrl.GetAntennaMaster(mstrAuthTkn, Aisle)

                        End If
                    End If
                End SyncLock
            Else
                Reply = New AntennaMaster(ErrorCode.NotAuthorized, "Connection Not Available")
            End If
        Catch ex As Exception
            DisconnectProxy_CKOK()
        End Try
        If (Reply Is Nothing) Then
            Reply = New AntennaMaster(ErrorCode.ServerFault, "The Exception Was thrown")
        End If
        ' The Boolean is simply the negation of Reply.IsError; the details are in Reply.
        Return (Not Reply.IsError)
    End Function

    Public Sub SetStationStatus(IsEnabled As Boolean, IsRunning As Boolean)
        ' Q: Why can we set the status without the need for lock? A: Only the resource below is shared and this task is atomic.
        mStationStatus.IsEnabled = IsEnabled
        mStationStatus.IsRunning = IsRunning
        ' Without this event the new status would reach the service only at the next WaitAny
        ' timeout.
        mManualEvent_StationStatusChanged.Set()
    End Sub

    ''' <summary>
    ''' Same pattern as GetAntennaMaster, but the outcome is also recorded in LastErrorCode and
    ''' LastErrorMessage.
    ''' </summary>
    Public Function LogLocation(Init As ObservationLocation, <System.Runtime.InteropServices.Out> ByRef reply As CoreResponse) As Boolean
        reply = Nothing
        Try
            If (IsConnected) Then
                SyncLock mCoreClntCtrl
                    reply = mCoreClntCtrl.LogLocation(mstrAuthTkn, Init)
                    If (reply.ErrCode = ErrorCode.NotAuthorized) Then
                        If (AuthenticateStation()) Then
                            reply = mCoreClntCtrl.LogLocation(mstrAuthTkn, Init)
                        End If
                    End If
                 End SyncLock
            Else
                reply = New CoreResponse(ErrorCode.NotAuthorized, "Connection Not Available")
            End If
        Catch ex As Exception
            DisconnectProxy_CKOK()
        End Try
        If (reply Is Nothing) Then
            reply = New CoreResponse(ErrorCode.ServerFault, "The Exception Was thrown")
        End If
        SetLastErrorVariables(reply)
        Return (Not reply.IsError)
    End Function

    ''' <summary>
    ''' Same pattern as GetAntennaMaster. The outcome is not recorded in LastErrorCode.
    ''' </summary>
    Public Function GetLocations_ByAisleBay(Warehouse As String, Aisle As String, Bay As String, ByRef Reply As LocationListResponse) As Boolean
        Reply = Nothing
        Try
            If (IsConnected) Then
                SyncLock mCoreClntCtrl
                    Reply = mCoreClntCtrl.GetLocations_ByAisleBay(mstrAuthTkn, Warehouse, Aisle, Bay)
                    If (Reply.ErrCode = ErrorCode.NotAuthorized) Then
                        If (AuthenticateStation()) Then
                            Reply = mCoreClntCtrl.GetLocations_ByAisleBay(mstrAuthTkn, Warehouse, Aisle, Bay)
                        End If
                    End If
                End SyncLock
            Else
                Reply = New LocationListResponse(ErrorCode.NotAuthorized, "Connection Not Available")
            End If
        Catch ex As Exception
            DisconnectProxy_CKOK()
        End Try
        If (Reply Is Nothing) Then
            Reply = New LocationListResponse(ErrorCode.ServerFault, "The Exception Was thrown")
        End If
        Return (Not Reply.IsError)
    End Function

    ''' <summary>
    ''' Same pattern as GetAntennaMaster, keyed by TID. The outcome is not recorded in
    ''' LastErrorCode.
    ''' </summary>
    Public Function GetLocations_ByTID(TID As String, <System.Runtime.InteropServices.Out> ByRef Reply As LocationListResponse) As Boolean
        Reply = Nothing
        Try
            If (IsConnected) Then
                SyncLock mCoreClntCtrl
                    Reply = mCoreClntCtrl.GetLocations_ByTID(mstrAuthTkn, TID)
                    If (Reply.ErrCode = ErrorCode.NotAuthorized) Then
                        If (AuthenticateStation()) Then
                            Reply = mCoreClntCtrl.GetLocations_ByTID(mstrAuthTkn, TID)
                        End If
                    End If
                End SyncLock
            Else
                Reply = New LocationListResponse(ErrorCode.NotAuthorized, "Connection Not Available")
            End If
        Catch ex As Exception
            DisconnectProxy_CKOK()
        End Try
        If (Reply Is Nothing) Then
            Reply = New LocationListResponse(ErrorCode.ServerFault, "The Exception Was thrown")
        End If
        Return (Not Reply.IsError)
    End Function

    ''' <summary>
    ''' Same pattern as GetAntennaMaster, keyed by EPC. The outcome is not recorded in
    ''' LastErrorCode.
    ''' </summary>
    Public Function GetLocations_ByEPC(EPC As String, ByRef Reply As LocationListResponse) As Boolean
        Reply = Nothing
        Try
            If (IsConnected) Then
                SyncLock mCoreClntCtrl
                    Reply = mCoreClntCtrl.GetLocations_ByEPC(mstrAuthTkn, EPC)
                    If (Reply.ErrCode = ErrorCode.NotAuthorized) Then
                        If (AuthenticateStation()) Then
                            Reply = mCoreClntCtrl.GetLocations_ByEPC(mstrAuthTkn, EPC)
                        End If
                    End If
                End SyncLock
            Else
                Reply = New LocationListResponse(ErrorCode.NotAuthorized, "Connection Not Available")
            End If
        Catch ex As Exception
            DisconnectProxy_CKOK()
        End Try
        If (Reply Is Nothing) Then
            Reply = New LocationListResponse(ErrorCode.ServerFault, "The Exception Was thrown")
        End If
        Return (Not Reply.IsError)
    End Function

    ''' <summary>
    ''' Same pattern as GetAntennaMaster, keyed by licence plate. The outcome is not recorded in
    ''' LastErrorCode.
    ''' </summary>
    Public Function t_rfid_hj_to_Galaxy_GetByLP(LicensePlate As String, ByRef Reply As HighjumpToGalaxyTrackResponse) As Boolean
        Reply = Nothing
        Try
            If (IsConnected) Then
                SyncLock mCoreClntCtrl
                    Reply = mCoreClntCtrl.t_rfid_hj_to_Galaxy_GetByLP(mstrAuthTkn, LicensePlate)
                    If (Reply.ErrCode = ErrorCode.NotAuthorized) Then
                        If (AuthenticateStation()) Then
                            Reply = mCoreClntCtrl.t_rfid_hj_to_Galaxy_GetByLP(mstrAuthTkn, LicensePlate)
                        End If
                    End If
                End SyncLock
            Else
                Reply = New HighjumpToGalaxyTrackResponse(ErrorCode.NotAuthorized, "Connection Not Available")
            End If
        Catch ex As Exception
            DisconnectProxy_CKOK()
        End Try
        If (Reply Is Nothing) Then
            Reply = New HighjumpToGalaxyTrackResponse(ErrorCode.ServerFault, "The Exception Was thrown")
        End If
        Return (Not Reply.IsError)
    End Function

    ''' <summary>
    ''' Unlike its neighbours, this method gates only on the last authentication reply, not on the
    ''' proxy existing and being Opened.
    ''' </summary>
    Public Function t_rfid_hj_to_Galaxy_GetAll(ByRef Reply As HighjumpToGalaxyTrackResponse) As Boolean
        Reply = Nothing
        Try
            If (IsConnected_ConnectionKey()) Then
                SyncLock mCoreClntCtrl
                    Reply = mCoreClntCtrl.t_rfid_hj_to_Galaxy_GetAll(mstrAuthTkn)
                    If (Reply.ErrCode = ErrorCode.NotAuthorized) Then
                        If (AuthenticateStation()) Then
                            Reply = mCoreClntCtrl.t_rfid_hj_to_Galaxy_GetAll(mstrAuthTkn)
                        End If
                    End If
                End SyncLock
            Else
                Reply = New HighjumpToGalaxyTrackResponse(ErrorCode.NotAuthorized, "Connection Not Available")
            End If
        Catch ex As Exception
            DisconnectProxy_CKOK()
        End Try
        If (Reply Is Nothing) Then
            Reply = New HighjumpToGalaxyTrackResponse(ErrorCode.ServerFault, "The Exception Was thrown")
        End If
        Return (Not Reply.IsError)
    End Function

    ''' <summary>
    ''' Same pattern as GetAntennaMaster. As with the other methods that return a CoreResponse, the
    ''' outcome goes into LastErrorCode and LastErrorMessage.
    ''' </summary>
    Public Function t_rfid_hj_to_Galaxy_Update(HiJmpToGlxyTrk As HighjumpToGalaxyTrack, ByRef Reply As CoreResponse) As Boolean
        Reply = Nothing
        Try
            If (IsConnected) Then
                SyncLock mCoreClntCtrl
                    Reply = mCoreClntCtrl.t_rfid_hj_to_Galaxy_Update(mstrAuthTkn, HiJmpToGlxyTrk)
                    If (Reply.ErrCode = ErrorCode.NotAuthorized) Then
                        If (AuthenticateStation()) Then
                            Reply = mCoreClntCtrl.t_rfid_hj_to_Galaxy_Update(mstrAuthTkn, HiJmpToGlxyTrk)
                        End If
                    End If
                End SyncLock
            Else
                Reply = New CoreResponse(ErrorCode.NotAuthorized, "Connection Not Available")
            End If
        Catch ex As Exception
            DisconnectProxy_CKOK()
        End Try
        If (Reply Is Nothing) Then
            Reply = New CoreResponse(ErrorCode.ServerFault, "The Exception Was thrown")
        End If
        SetLastErrorVariables(Reply)
        Return (Not Reply.IsError)
    End Function

    ''' <summary>
    ''' Same pattern as GetAntennaMaster, keyed by entry id. The outcome is not recorded in
    ''' LastErrorCode.
    ''' </summary>
    Public Function t_rfid_Galaxy_to_HJ_GetByID(EntryId As Integer, ByRef reply As GalaxyTrackToHighjumpResponse) As Boolean
        reply = Nothing
        Try
            If (IsConnected) Then
                SyncLock mCoreClntCtrl
                    reply = mCoreClntCtrl.t_rfid_Galaxy_to_HJ_GetByID(mstrAuthTkn, EntryId)
                    If (reply.ErrCode = ErrorCode.NotAuthorized) Then
                        If (AuthenticateStation()) Then
                            reply = mCoreClntCtrl.t_rfid_Galaxy_to_HJ_GetByID(mstrAuthTkn, EntryId)
                        End If
                    End If
                End SyncLock
            Else
                reply = New GalaxyTrackToHighjumpResponse(ErrorCode.NotAuthorized, "Connection Not Available")
            End If
        Catch ex As Exception
            DisconnectProxy_CKOK()
        End Try
        If (reply Is Nothing) Then
            reply = New GalaxyTrackToHighjumpResponse(ErrorCode.ServerFault, "The Exception Was thrown")
        End If
        Return (Not reply.IsError)
    End Function

    ''' <summary>
    ''' Same pattern as GetAntennaMaster, keyed by licence plate. The outcome is not recorded in
    ''' LastErrorCode.
    ''' </summary>
    Public Function t_rfid_Galaxy_to_HJ_GetByLP(LicensePlate As String, ByRef reply As GalaxyTrackToHighjumpResponse) As Boolean
        reply = Nothing
        Try
            If (IsConnected) Then
                SyncLock mCoreClntCtrl
                    reply = mCoreClntCtrl.t_rfid_Galaxy_to_HJ_GetByLP(mstrAuthTkn, LicensePlate)
                    If (reply.ErrCode = ErrorCode.NotAuthorized) Then
                        If (AuthenticateStation()) Then
                            reply = mCoreClntCtrl.t_rfid_Galaxy_to_HJ_GetByLP(mstrAuthTkn, LicensePlate)
                        End If
                    End If
                End SyncLock
            Else
                reply = New GalaxyTrackToHighjumpResponse(ErrorCode.NotAuthorized, "Connection Not Available")
            End If
        Catch ex As Exception
            DisconnectProxy_CKOK()
        End Try
        If (reply Is Nothing) Then
            reply = New GalaxyTrackToHighjumpResponse(ErrorCode.ServerFault, "The Exception Was thrown")
        End If
        Return (Not reply.IsError)
    End Function

    ''' <summary>
    ''' Same pattern as GetAntennaMaster, with the outcome recorded in LastErrorCode and
    ''' LastErrorMessage.
    ''' </summary>
    Public Function t_rfid_Galaxy_to_HJ_Insert(GlxyTrkToHiJmp As GalaxyTrackToHighjump, ByRef reply As CoreResponse) As Boolean
        reply = Nothing
        Try
            If (IsConnected) Then
                SyncLock mCoreClntCtrl
                    reply = mCoreClntCtrl.t_rfid_Galaxy_to_HJ_Insert(mstrAuthTkn, GlxyTrkToHiJmp)
                    If (reply.ErrCode = ErrorCode.NotAuthorized) Then
                        If (AuthenticateStation()) Then
                            reply = mCoreClntCtrl.t_rfid_Galaxy_to_HJ_Insert(mstrAuthTkn, GlxyTrkToHiJmp)
                        End If
                    End If
                End SyncLock
            Else
                reply = New CoreResponse(ErrorCode.NotAuthorized, "Connection Not Available")
            End If
        Catch ex As Exception
            DisconnectProxy_CKOK()
        End Try
        If (reply Is Nothing) Then
            reply = New CoreResponse(ErrorCode.ServerFault, "The Exception Was thrown")
        End If
        SetLastErrorVariables(reply)
        Return (Not reply.IsError)
    End Function

    ''' <summary>
    ''' Same pattern as GetAntennaMaster, with the outcome recorded in LastErrorCode and
    ''' LastErrorMessage.
    ''' </summary>
    Public Function t_rfid_Galaxy_to_HJ_Update(GlxyTrkToHiJmp As GalaxyTrackToHighjump, ByRef reply As CoreResponse) As Boolean
        reply = Nothing
        Try
            If (IsConnected) Then
                SyncLock mCoreClntCtrl
                    reply = mCoreClntCtrl.t_rfid_Galaxy_to_HJ_Update(mstrAuthTkn, GlxyTrkToHiJmp)
                    If (reply.ErrCode = ErrorCode.NotAuthorized) Then
                        If (AuthenticateStation()) Then
                            reply = mCoreClntCtrl.t_rfid_Galaxy_to_HJ_Update(mstrAuthTkn, GlxyTrkToHiJmp)
                        End If
                    End If
                End SyncLock
            Else
                reply = New CoreResponse(ErrorCode.NotAuthorized, "Connection Not Available")
            End If
        Catch ex As Exception
            DisconnectProxy_CKOK()
        End Try
        If (reply Is Nothing) Then
            reply = New CoreResponse(ErrorCode.ServerFault, "The Exception Was thrown")
        End If
        SetLastErrorVariables(reply)
        Return (Not reply.IsError)
    End Function

#End Region

#Region "Virtual Methods"

    ''' <summary>
    ''' Worker loop. Each pass rebuilds the proxy if the key event is set. Disconnected, it tries to
    ''' authenticate on a backoff and moves queued observations to the store. Connected, it pushes
    ''' status and sends stored observations, then queued ones. It then waits for a signal or the
    ''' timeout, and ends after flushing the queue to the store on shutdown.
    ''' </summary>
    Protected Overrides Sub ThreadMain()
        If (MyBase.ShutdownEvent.WaitOne(0, False)) Then
            Return
        Else
            mdtmStartTime = DateTime.Now
            mdtmLastKeepAlive = DateTime.Now.Subtract(New TimeSpan(0, 0, 10))

            ' Clears the observation store once before any observation is sent or stored in this
            ' run.
            mTagObservationStore.CleanUp()

            Dim intCount As Integer = 0
            ' WaitAny returns the lowest signalled index. The order is station status, queue data,
            ' data available, key change, then shutdown.
            Dim arrobjWaitHandles As WaitHandle() = {mManualEvent_StationStatusChanged,
                                                        mBlockingQueue_Observations.WaitDequeue,
                                                        mManualWaitEvent_DataAvailable,
                                                        mManualEvent_ConnectionKeyChanged,
                                                        MyBase.ShutdownEvent}
            Dim blnStopLooping As Boolean = False
            Dim blnAuthOkayLastLoop As Boolean = False
            ' 5 000 ms until the first connected pass, after which it stays at
            ' MIN_EXCEPTION_RETRY_DELAY_MS.
            Dim intRetryDurationMs As Integer = CONN_BAD_AUTH_RETRY_DURATION_MS
            Dim objStopWatch As New Stopwatch
            ' 1 ms, so the first disconnected pass can authenticate almost at once.
            mintExcepRetryDurMs = 1
            objStopWatch.Start()

            Do
                Try
                    intCount = 0


                    ' The 10 ms wait polls for shutdown at the top of every pass.
                    If (MyBase.ShutdownEvent.WaitOne(10, False)) Then
                        blnStopLooping = True

                        If (Not mBlockingQueue_Observations.IsEmpty) Then
                            ' Passing Count moves every queued observation to disk, so nothing
                            ' held in memory is lost when the loop ends after this pass.
                            Dequeue_BlockingQueue_and_Persist_To_ObsStr(mBlockingQueue_Observations.Count)
                        End If
                    Else

                        If (mManualEvent_ConnectionKeyChanged.WaitOne(0, False)) Then
                            ' DisconnectProxy_CKOK sets the key-change event itself. The Reset
                            ' must come after it, or this branch would run again on every pass.
                            DisconnectProxy_CKOK()
                            mManualEvent_ConnectionKeyChanged.Reset()
                            RaiseEvent ConnectionStatusChanged(Me, False)


                            ' If connection key is new, then clean up the objects and create a new proxy
                            If String.IsNullOrWhiteSpace(mustrUri) Then
                                mCoreClntCtrl = New CoreClient(mCoreClntCtrlSessnInstCntxt, mustrEndPointName)
                            Else
                                mCoreClntCtrl = New CoreClient(mCoreClntCtrlSessnInstCntxt, mustrEndPointName, mustrUri)
                            End If

                            objStopWatch = Stopwatch.StartNew ' Reset stop watch just in case no connection at all (No connection other than a bad BAD Authentication)
                        End If

                        ' Not connected: either no successful authentication yet, or the channel
                        ' has left the Opened state.
                        If Not IsConnected Then


                            ' If conn cannot be established (i.e Station Number is Wrong), retry every interval
                            If (blnAuthOkayLastLoop) Then
                                objStopWatch = Stopwatch.StartNew
                                RaiseEvent ConnectionStatusChanged(Me, False)
                                blnAuthOkayLastLoop = False

                            End If

                            ' Example: after a NotAuthorized reply the limit is 60 000 ms. The
                            ' check runs only when WaitAny returns, so the next attempt comes at
                            ' the first wake-up after a minute.
                            If (objStopWatch.ElapsedMilliseconds > mintExcepRetryDurMs) Then
                                ' Reset stops the clock. Every path below either restarts it or,
                                ' on success, leaves it stopped until the next drop restarts it at
                                ' the branch above.
                                objStopWatch.Reset()

                                SyncLock mCoreClntCtrl
                                    AuthenticateStation()
                                End SyncLock


                                If (mCoreAuthRspnse Is Nothing) Then
                                    AppLogger.LogMsg(LogLevel.FINE, "GalaxyTrack - COMM - ThreadMain() - ""Cannot Authorize Station""")
                                    objStopWatch = Stopwatch.StartNew
                                Else
                                    AppLogger.LogMsg(LogLevel.FINE, "GalaxyTrack - COMM - ThreadMain() - ""Trying to Authorize Station""")
                                    RaiseEvent AuthenticationChanged(Me, mCoreAuthRspnse)
                                    If (mCoreAuthRspnse.IsError) Then
                                        ' InvalidStationNumber and any unlisted code leave the
                                        ' previous delay in place.
                                        Select Case (mCoreAuthRspnse.ErrCode)
                                            Case ErrorCode.NotAuthorized
                                                mintExcepRetryDurMs = CONN_BAD_AUTH_KEY_RETRY_DURATION_MS

                                            Case ErrorCode.InvalidActivationKey
                                                mintExcepRetryDurMs = CONN_BAD_AUTH_FINAL_RETRY_DURATION_MS

                                            Case ErrorCode.DatabaseError
                                                mintExcepRetryDurMs = CONN_BAD_AUTH_RETRY_DURATION_MS

                                            Case ErrorCode.ServerFault
                                                mintExcepRetryDurMs = CONN_BAD_AUTH_RETRY_DURATION_MS

                                            Case ErrorCode.InvalidStationNumber

                                        End Select
                                        objStopWatch = Stopwatch.StartNew
                                    Else
                                        blnAuthOkayLastLoop = True
                                        AppLogger.LogMsg(LogLevel.FINE, "GalaxyTrack - COMM - ThreadMain() - ""Station Authorized""")
                                        mManualEvent_StationStatusChanged.Set()
                                        AppLogger.LogMsg(LogLevel.FINE, "GalaxyTrack - COMM - ThreadMain() - ""Mark Station Status Signaled""")
                                        RaiseEvent ConnectionStatusChanged(Me, True)
                                    End If
                                End If
                            End If

                            ' While offline, up to 26 queued observations per pass go to disk.
                            ' This keeps the 1 000-entry queue from filling and rejecting
                            ' LogObservation.
                            If (Not mBlockingQueue_Observations.IsEmpty) Then
                                AppLogger.LogMsg(LogLevel.FINE, "GalaxyTrack - COMM - ThreadMain() - ""Observation Detected, Enqueuing...""")
                                Dequeue_BlockingQueue_and_Persist_To_ObsStr(25)
                            End If

                        Else ' proxy channel is valid

                            ' Check if the station status has changed and update it
                            If (mManualEvent_StationStatusChanged.WaitOne(0, False)) Then
                                mManualEvent_StationStatusChanged.Reset()
                                ' Pushes mStationStatus now that a live connection exists.
                                SetStationStatus_CKOK()

                            End If


                            If Not (mTagObservationStore.IsEmpty()) Then
                                ' The newest queued observations join the store first, so
                                ' everything already stored is sent before anything still in
                                ' memory.
                                Dequeue_BlockingQueue_and_Persist_To_ObsStr(25)

                                ' Check If we can Send Them

                                Dim intQueueAddress As Integer = 0
                                Dim objPersObs As Observation = Nothing
                                Dim CoreReply As CoreResponse = Nothing

                                ' intCount was reset to 0 at the top of this pass, so up to 26
                                ' stored observations are tried. Ones that could not be delivered
                                ' (a transmission error or NotAuthorized) stay in the store for a
                                ' later pass; one that the service refused is removed.
                                While ((Not mTagObservationStore.IsEmpty()) AndAlso (intCount <= 25))
                                    intCount += 1
                                    If (mTagObservationStore.GetNextObservation(intQueueAddress, objPersObs)) Then
                                        LogObservation_local(objPersObs, CoreReply)
                                        If (IsAnswered(CoreReply)) Then
                                            mTagObservationStore.RemoveObservation(intQueueAddress)
                                        End If
                                    End If
                                End While
                            End If

                            ' The queue is sent directly only once the store is empty, which keeps
                            ' older stored readings ahead of newer ones.
                            If (mTagObservationStore.IsEmpty) Then

                                intCount = 0
                                While (Not mBlockingQueue_Observations.IsEmpty) AndAlso (intCount <= 25)
                                    intCount += 1
                                    Dim CoreReply As CoreResponse = Nothing
                                    ' The head is only peeked. It is dequeued once the service has
                                    ' taken or refused it, so a reading that could not be delivered
                                    ' stays at the head and is tried again within the same cap.
                                    LogObservation_local(mBlockingQueue_Observations.Peek, CoreReply)

                                    If (IsAnswered(CoreReply)) Then
                                        ' Thread Safety: If any other thread here. They'll RemoveAt it next tiem (IGNORE)
                                        mBlockingQueue_Observations.Dequeue()
                                    End If
                                End While
                            End If

                            ' From now on WaitAny uses a 15 000 ms timeout, even on later
                            ' disconnected passes.
                            intRetryDurationMs = MIN_EXCEPTION_RETRY_DELAY_MS
                        End If

                        ' Wait here until one of the following happens
                        Dim intSignalIndex As Integer = WaitHandle.WaitAny(arrobjWaitHandles, intRetryDurationMs, False)

                        ' A timeout while connected re-sends station status, so an idle connection
                        ' still contacts the service about every 15 s.
                        If ((intSignalIndex = WaitHandle.WaitTimeout) AndAlso (IsConnected)) Then
                            SetStationStatus_CKOK()

                        End If
                    End If
                Catch ex As Exception
                    ' An exception in one pass is logged and the loop carries on. Only the
                    ' shutdown event stops it.
                    AppLogger.LogMsg(LogLevel.SEVERE, "GalaxyTrack - COMM - ThreadMain() - ""Exception: {0}""", ex)
                End Try
            Loop Until (blnStopLooping)

            ' Logs off and closes the proxy once the loop has stopped.
            DisconnectProxy_CKOK()

        End If
    End Sub

    ''' <summary>
    ''' Moves at most DequeueMax + 1 observations from memory to disk, because the loop tests
    ''' intCount before incrementing. For example, 25 moves up to 26. It returns how many were
    ''' moved.
    ''' </summary>
    Private Function Dequeue_BlockingQueue_and_Persist_To_ObsStr(DequeueMax As Integer) As Integer
        Dim intCount As Integer = 0
        While ((Not mBlockingQueue_Observations.IsEmpty) AndAlso (intCount <= DequeueMax))
            intCount += 1
            mTagObservationStore.PersistObservation(mBlockingQueue_Observations.Dequeue)
        End While

        Return intCount
    End Function

    ''' <summary>
    ''' Same call pattern as GetAntennaMaster. ThreadMain uses the reply with IsAnswered to decide
    ''' whether to remove the observation from the store or queue.
    ''' </summary>
    Private Function LogObservation_local(Obs As Observation, ByRef reply As CoreResponse) As Boolean
        reply = Nothing
        Try
            If (IsConnected) Then
                SyncLock mCoreClntCtrl
                    reply = mCoreClntCtrl.LogObservation(mstrAuthTkn, Obs)
                    If (reply.ErrCode = ErrorCode.NotAuthorized) Then
                        If (AuthenticateStation()) Then
                            reply = mCoreClntCtrl.LogObservation(mstrAuthTkn, Obs)
                        End If
                    End If
                End SyncLock
            Else
                reply = New CoreResponse(ErrorCode.NotAuthorized, "Connection Not Available")
            End If
        Catch ex As Exception
            DisconnectProxy_CKOK()
        End Try
        If (reply Is Nothing) Then
            reply = New CoreResponse(ErrorCode.ServerFault, "The Exception Was thrown")
        End If
        SetLastErrorVariables(reply)
        Return (Not reply.IsError)
    End Function

    ''' <summary>
    ''' True when the service has taken or refused the observation; False when it could not be
    ''' delivered (a transmission error or NotAuthorized).
    ''' </summary>
    Private Shared Function IsAnswered(Reply As CoreResponse) As Boolean
        Return ((Reply IsNot Nothing) AndAlso (Not Reply.IsTxError) AndAlso (Reply.ErrCode <> ErrorCode.NotAuthorized))
    End Function

    Private Function IsConnected_ConnectionKey() As Boolean
        ' True whenever the last authentication reply exists and is not an error, whatever state
        ' the proxy is in.
        SyncLock mCoreAuthRspnse
            Return ((mCoreAuthRspnse IsNot Nothing) AndAlso (Not mCoreAuthRspnse.IsError))
        End SyncLock
    End Function

#End Region

#Region "Shared Methods"

    ''' <summary>
    ''' Copies a reply's code and message into the values exposed by LastErrorCode and
    ''' LastErrorMessage.
    ''' </summary>
    Private Sub SetLastErrorVariables(msg As CoreMessage)
        menumErrCode = msg.ErrCode
        mstrLastErrorMessage = msg.ErrMsg
    End Sub

    ''' <summary>
    ''' On any exception from Subscribe, it drops the proxy and returns False.
    ''' </summary>
    Private Function SubscribePerformKeepAlive() As Boolean
        Try
            mCoreClntCtrl.Subscribe()
            Return True
        Catch ex As Exception
            DisconnectProxy_CKOK()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' This always leaves the proxy as Nothing, clears the token and flags a key change, so the
    ''' key-change branch of ThreadMain, the only place that creates a proxy, builds a new one.
    ''' </summary>
    Private Sub DisconnectProxy_CKOK()
        Try
            If (mCoreClntCtrl IsNot Nothing) Then
                If (mCoreClntCtrl.State <> CommunicationState.Faulted) Then
                    ' Logs off only while IsConnected holds, so StationLogOff is sent only with a
                    ' token from a successful authentication.
                    If (Me.IsConnected) Then mCoreClntCtrl.StationLogOff(mstrAuthTkn)

                    mCoreClntCtrl.Close()
                Else
                    mCoreClntCtrl.Abort()
                End If
            End If
        Catch ex As Exception
            ' Close or StationLogOff can throw on a broken channel. Abort then releases the proxy
            ' without further network traffic.
            mCoreClntCtrl.Abort()
        Finally
            mCoreClntCtrl = Nothing
            mManualEvent_ConnectionKeyChanged.Set()
        End Try
        mstrAuthTkn = Nothing
    End Sub


    ''' <summary>
    ''' The previous error code is captured before the call so that AuthenticationChanged fires only
    ''' on a change. For example, NoResponse followed by NotAuthorized raises it, while a second
    ''' NotAuthorized does not. If the call throws, the previous reply and token are kept, the error
    ''' becomes NoResponse and the proxy is flagged for rebuilding.
    ''' </summary>
    Private Function AuthenticateStation() As Boolean
        Dim blnResult As Boolean = False
        Try

            ' The lock is on an object that is never replaced, so one thread at a time
            ' authenticates and stores the token and the response.
            SyncLock mobjAuthLock
                Dim enumPreviousErrCode As ErrorCode = mCoreAuthRspnse.ErrCode
                ' The service checks the Base64 serial and returns the token used by every later
                ' call.
                mCoreAuthRspnse = mCoreClntCtrl.AuthenticateStation(mstrKeySrlNum)
                blnResult = (Not mCoreAuthRspnse.IsError)
                mstrAuthTkn = mCoreAuthRspnse.AuthToken
                If (enumPreviousErrCode <> mCoreAuthRspnse.ErrCode) Then RaiseEvent AuthenticationChanged(Me, mCoreAuthRspnse)

                SetLastErrorVariables(mCoreAuthRspnse)
                AppLogger.LogMsg(LogLevel.FINE, "GalaxyTrack - COMM - AuthenticateStation() - ""Authorized ({0}), Message: {1}""", mCoreAuthRspnse.IsError.ToString, mCoreAuthRspnse.ErrMsg)
            End SyncLock
        Catch ex As Exception
            menumErrCode = ErrorCode.NoResponse
            mstrLastErrorMessage = ex.Message

            ' A thrown call usually means the channel is unusable, so ThreadMain is asked to
            ' rebuild the proxy.
            mManualEvent_ConnectionKeyChanged.Set()
        End Try

        Return blnResult
    End Function

    ''' <summary>
    ''' Gated only on the last authentication reply. On NotAuthorized it re-authenticates and sends
    ''' once more, and on any exception it flags the proxy for rebuilding.
    ''' </summary>
    Private Sub SetStationStatus_CKOK()
        Try
            If (IsConnected_ConnectionKey()) Then
                If (mCoreClntCtrl.SetStationStatus(mstrAuthTkn, mStationStatus).ErrCode = ErrorCode.NotAuthorized) Then
                    If (AuthenticateStation()) Then mCoreClntCtrl.SetStationStatus(mstrAuthTkn, mStationStatus)
                End If
            End If
        Catch ex As Exception
            ' Any exception here is logged with the same "Station Not-Authorized" text, whatever
            ' caused it.
            AppLogger.LogMsg(LogLevel.WARNING, "GalaxyTrack - Pridanor - SetStationStatus() - ""Station Not-Authorized""")
            mManualEvent_ConnectionKeyChanged.Set()
        End Try
    End Sub

#End Region

#End Region


End Class
