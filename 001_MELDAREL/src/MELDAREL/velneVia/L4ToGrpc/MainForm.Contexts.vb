' Holds the small context objects that MainForm uses to carry values into delegates, plus two
' private types the form uses. TcpRemoveContext asks the gRPC client to remove a TCP data stream.
' It then runs one outcome handler on the form's thread through Owner.Invoke: success, failure, or
' a StreamErrorReporter when something throws. Each Dispatch class stores event arguments in
' public fields and forwards them to one MainForm handler, so those fields must be filled before
' Dispatch runs. The Get* and IsSameUser classes return or compare a captured record that must
' also be set first.
Imports System.Threading
Imports Core
Imports Firebase.Database.Streaming
Imports FireBaseClient
Imports MELDAREL.velneVia.L4ToGrpc.Classes

Namespace MELDAREL.velneVia.L4ToGrpc
Partial Public Class MainForm
    Inherits Form

    Partial Friend NotInheritable Class TcpRemoveContext

        ''' <summary>
        ''' Asks the client to drop the stream for Host and Port, then runs the matching handler via
        ''' Owner.Invoke, which runs it on the thread that owns the form. If RemoveTcpDataStream or
        ''' an invoked handler throws, the exception goes to a StreamErrorReporter, so the status
        ''' text and port box are still updated.
        ''' </summary>
        Friend Sub TryRemoveStream()
            Try
                If Me.Owner._grpcClient.RemoveTcpDataStream(Me.Host, Me.Port, True) Then
                    If Me.RemoveSucceededCallback Is Nothing Then
                        ' The delegate is built on first use and kept in the field, so later calls
                        ' on the same context reuse it; the failure delegate below follows the
                        ' same pattern.
                        Me.RemoveSucceededCallback = New ExceptionHandling.Callback(AddressOf Me.OnStreamRemoved)
                    End If
                    Me.Owner.Invoke(Me.RemoveSucceededCallback)
                Else
                    If Me.FailureAction Is Nothing Then
                        Me.FailureAction = New ExceptionHandling.Callback(AddressOf Me.OnStreamRemoveFailed)
                    End If
                    Me.Owner.Invoke(Me.FailureAction)
                End If
            Catch ex As Exception
                ' A separate reporter object carries this context and the exception, because the
                ' Callback delegate takes no arguments and cannot pass them itself.
                Dim reporter As New StreamErrorReporter()
                reporter.Context = Me
                reporter.Error = ex
                Me.Owner.Invoke(New ExceptionHandling.Callback(AddressOf reporter.OnStreamError))
            End Try
        End Sub

        Friend Sub OnStreamRemoved()
            Me.Owner.RefreshStatusText(String.Format(Localization.StringTable.GetText507(), Me.Host, Me.Port))
            ' Only the success path resyncs the form's stream list; the failure and error paths
            ' write an empty port entry through SetDeviceStreamPort instead.
            Me.Owner.SyncTcpStreams()

            ' The active stream box is cleared only when this stream's Host and Port equal the
            ' form's SshHost and SshPort. The failure and error handlers apply the same
            ' test, so the box is cleared whatever the outcome.
            If Me.Host = Me.Owner.SshHost AndAlso Me.Port = Me.Owner.SshPort Then
                Me.Owner.GetCoreConnectionForm().SshCloudPortValue.Text = String.Empty
            End If
        End Sub

        Friend Sub OnStreamRemoveFailed()
            Me.Owner.RefreshStatusText(String.Format(Localization.StringTable.GetText508(), Me.Host, Me.Port))
            ' Passes an empty value and text entry 21 for this host, port and protocol;
            ' StreamErrorReporter passes the same arguments after an exception.
            Me.Owner.SetDeviceStreamPort(Me.Host, Me.Port, Me.Protocol, String.Empty, Localization.StringTable.GetText21())

            If Me.Host = Me.Owner.SshHost AndAlso Me.Port = Me.Owner.SshPort Then
                Me.Owner.GetCoreConnectionForm().SshCloudPortValue.Text = String.Empty
            End If
        End Sub
    End Class

    Friend NotInheritable Class StreamErrorReporter
        ''' <summary>
        ''' Must be set before OnStreamError runs, since its Message is read there.
        ''' </summary>
        Public [Error] As Exception
        ''' <summary>
        ''' Supplies Owner, Host, Port and Protocol; a Nothing context makes OnStreamError throw on
        ''' its first line.
        ''' </summary>
        Public Context As TcpRemoveContext

        Public Sub New()
        End Sub

        Friend Sub OnStreamError()
            Me.Context.Owner.RefreshStatusText(String.Format(Localization.StringTable.GetText509(), Me.[Error].Message))
            Me.Context.Owner.SetDeviceStreamPort(Me.Context.Host, Me.Context.Port, Me.Context.Protocol, String.Empty, Localization.StringTable.GetText21())

            If Me.Context.Host = Me.Context.Owner.SshHost AndAlso Me.Context.Port = Me.Context.Owner.SshPort Then
                Me.Context.Owner.GetCoreConnectionForm().SshCloudPortValue.Text = String.Empty
            End If
        End Sub
    End Class

    Friend NotInheritable Class DeviceStreamInfoCapture
        Public StreamInfo As DeviceL4StreamInfo

        ''' <summary>
        ''' Copies the captured record from other when one is given; with Nothing the field stays
        ''' Nothing and GetStreamInfo returns Nothing.
        ''' </summary>
        Public Sub New(other As DeviceStreamInfoCapture)
            If other IsNot Nothing Then
                Me.StreamInfo = other.StreamInfo
            End If
        End Sub

        ''' <summary>
        ''' Ignores both key and existing and returns the captured record, so whatever value is
        ''' passed in as existing is replaced, not merged.
        ''' </summary>
        Friend Function GetStreamInfo(key As String, existing As DeviceL4StreamInfo) As DeviceL4StreamInfo
            Return Me.StreamInfo
        End Function
    End Class

    Friend NotInheritable Class NewSystemScope
        Public CurrentUser As UserCoreSystem

        ''' <summary>
        ''' Copies CurrentUser from other when given; otherwise it stays Nothing until assigned.
        ''' </summary>
        Public Sub New(other As NewSystemScope)
            If other IsNot Nothing Then
                Me.CurrentUser = other.CurrentUser
            End If
        End Sub

        ''' <summary>
        ''' Like GetStreamInfo above, the arguments are ignored and the captured user is returned
        ''' unchanged.
        ''' </summary>
        Friend Function GetCurrentUser(key As String, existing As UserCoreSystem) As UserCoreSystem
            Return Me.CurrentUser
        End Function
    End Class

    Friend NotInheritable Class EventDispatchState
        Public DeviceName As String
        Public Source As FireBaseClient.System
        Public EventType As FirebaseEventType
        Public Owner As MainForm

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Owner must be assigned before this runs; Dispatch returns as soon as the call to
        ''' OnSystemChangedAsync returns.
        ''' </summary>
        Friend Sub Dispatch()
            Me.Owner.OnSystemChangedAsync(Me.DeviceName, Me.Source, Me.EventType)
        End Sub
    End Class

    Friend NotInheritable Class NewCoreSystemScope
        Public User As UserCoreSystem

        ''' <summary>
        ''' No copy constructor here, so User must be assigned after New for GetUser to return
        ''' anything but Nothing.
        ''' </summary>
        Public Sub New()
        End Sub

        Friend Function GetUser(key As String, existing As UserCoreSystem) As UserCoreSystem
            Return Me.User
        End Function
    End Class

    Friend NotInheritable Class ConnectionEventContext
        Public Path As String
        Public Key As String
        Public Value As Object
        Public EventType As FirebaseEventType
        Public Owner As MainForm

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Path, Key, Value and EventType go through unchanged to OnConnectionDateChanged; Owner
        ''' must be set first.
        ''' </summary>
        Friend Sub Dispatch()
            Me.Owner.OnConnectionDateChanged(Me.Path, Me.Key, Me.Value, Me.EventType)
        End Sub
    End Class

    Friend NotInheritable Class InsertEventDispatch
        Public Path As String
        Public Key As String
        Public Value As Object
        Public EventType As FirebaseEventType
        Public Owner As MainForm

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Forwards the same four fields as ConnectionEventContext, but to
        ''' OnConnectionStatusChanged.
        ''' </summary>
        Friend Sub Dispatch()
            Me.Owner.OnConnectionStatusChanged(Me.Path, Me.Key, Me.Value, Me.EventType)
        End Sub
    End Class

    Friend NotInheritable Class DiscoveredDeviceContext
        Public Value As Object
        Public Device As DiscoveredPlusDevice
        Public Owner As MainForm

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Value and Device are passed through unchanged; Owner must be set first.
        ''' </summary>
        Friend Sub Dispatch()
            Me.Owner.OnDeviceDiscovered(Me.Value, Me.Device)
        End Sub
    End Class

    Friend NotInheritable Class DeviceAddContext
        Public Device As CoreDiscoveredDeviceV1

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Returns the captured device whatever key or existing value is supplied.
        ''' </summary>
        Friend Function GetDevice(key As String, existing As CoreDiscoveredDeviceV1) As CoreDiscoveredDeviceV1
            Return Me.Device
        End Function
    End Class

    Friend NotInheritable Class DeviceEnumerableDispatch
        Public Value As Object
        Public Devices As IEnumerable(Of DiscoveredPlusDevice)
        Public Owner As MainForm

        ''' <summary>
        ''' Copies Value and Devices from other but not Owner, so Owner must still be assigned
        ''' before Dispatch.
        ''' </summary>
        Public Sub New(other As DeviceEnumerableDispatch)
            If other IsNot Nothing Then
                Me.Value = other.Value
                Me.Devices = other.Devices
            End If
        End Sub

        Friend Sub Dispatch()
            Me.Owner.SyncDiscoveredDevices(Me.Value, Me.Devices)
        End Sub
    End Class

    Friend NotInheritable Class ExistingSystemFilter
        Public User As UserCoreSystem

        Public Sub New(other As ExistingSystemFilter)
            If other IsNot Nothing Then
                Me.User = other.User
            End If
        End Sub

        ''' <summary>
        ''' Matches on uid alone; User must be set, because Me.User.uid is read, and a Nothing
        ''' system argument also throws.
        ''' </summary>
        Friend Function IsSameUser(system As UserCoreSystem) As Boolean
            Return system.uid = Me.User.uid
        End Function
    End Class

    Friend NotInheritable Class ChangedSystemFilter
        Public User As UserCoreSystem

        Public Sub New(other As ChangedSystemFilter)
            If other IsNot Nothing Then
                Me.User = other.User
            End If
        End Sub

        Friend Function IsSameUser(system As UserCoreSystem) As Boolean
            ' Same uid-only test as ExistingSystemFilter, with the same need for User to be set
            ' first.
            Return system.uid = Me.User.uid
        End Function
    End Class

    Friend NotInheritable Class ConnectedSystemFilter
        Public User As UserCoreSystem

        Public Sub New(other As ConnectedSystemFilter)
            If other IsNot Nothing Then
                Me.User = other.User
            End If
        End Sub

        Friend Function IsSameUser(system As UserCoreSystem) As Boolean
            ' Returns True whenever the uids are equal, even if the other fields of the two
            ' records differ.
            Return system.uid = Me.User.uid
        End Function
    End Class

    Friend NotInheritable Class MissingSystemFilter
        Public User As UserCoreSystem

        Public Sub New(other As MissingSystemFilter)
            If other IsNot Nothing Then
                Me.User = other.User
            End If
        End Sub

        Friend Function IsSameUser(system As UserCoreSystem) As Boolean
            ' Same uid comparison; with User left as Nothing after New(Nothing), this call throws.
            Return system.uid = Me.User.uid
        End Function
    End Class

    Friend NotInheritable Class SameUserCheckFilter
        Public User As UserCoreSystem

        Public Sub New(other As SameUserCheckFilter)
            If other IsNot Nothing Then
                Me.User = other.User
            End If
        End Sub

        Friend Function IsSameUser(system As UserCoreSystem) As Boolean
            ' Same uid comparison as the filters above.
            Return system.uid = Me.User.uid
        End Function
    End Class

    Friend NotInheritable Class SameUserTestFilter
        Public User As UserCoreSystem

        Public Sub New(other As SameUserTestFilter)
            If other IsNot Nothing Then
                Me.User = other.User
            End If
        End Sub

        Friend Function IsSameUser(system As UserCoreSystem) As Boolean
            ' Same uid comparison as the filters above.
            Return system.uid = Me.User.uid
        End Function
    End Class

    Friend NotInheritable Class AsyncDeviceRefresher
        Public Token As CancellationToken
        Public Owner As MainForm

        Public Sub New()
        End Sub

        ''' <summary>
        ''' As an Async Sub it cannot be awaited: it returns to its caller at the first unfinished
        ''' await. Any exception from RunMonitorAsync is raised on the synchronization context, not
        ''' in the caller's Try.
        ''' </summary>
        Friend Async Sub RefreshDevices()
            Await Me.Owner.RunMonitorAsync(Me.Token)
        End Sub
    End Class

    Private Enum ConnectionStage As Integer
        Idle = 0
        Starting = 1
        Running = 2
        Stopping = 3
        Stopped = 4
        ' The stages GoToStageAsync handles.
        Login = 5
        AccountSelect = 6
        CoreSystems = 7
        Connected = 8
        Disconnected = 9
        ''' <summary>
        ''' None shares the value 0 with Idle, so a zero-initialized ConnectionStage equals both
        ''' names and ToString may print either one.
        ''' </summary>
        None = Idle
    End Enum

    ''' <summary>
    ''' Being a Structure, each assignment copies Email and Password into a separate value, so
    ''' changing a copy leaves the original unchanged.
    ''' </summary>
    Private Structure SessionState
        Public Email As String
        Public Password As String
    End Structure

End Class
End Namespace
