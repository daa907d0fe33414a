' Turns core-side data into objects for the cloud layer. CoreDiscoveredDeviceV1 copies a
' Core.DiscoveredPlusDevice into its own string and flag properties. UserCoreSystem extends
' FireBaseClient.System with connection and display properties, and can be built from an existing
' System or from the full set of base fields.
Imports FireBaseClient


Namespace MELDAREL.velneVia.L4ToGrpc

#Region "Core to Cloud Classes."


    Public Class CoreDiscoveredDeviceV1
        Inherits DiscoveredDeviceV1


        Public Property Description As String
        Public Property L4CloudPort As String
        Public Property L4CloudPortAction As String
        Public Property DevicePort As String
        Public Property DeviceProtocol As String
        Public Property StreamState As String
        Public Property Excluded As Boolean

        Public Sub New(dd As Core.DiscoveredPlusDevice)
            IP = dd.Ip
            MAC = dd.Mac
            FW = dd.Versionfw
            SN = dd.Serial
            Model = dd.Model
            ' LastSeen is the time this object is built on the local clock, not a time reported by
            ' the device. It is formatted with a pattern taken from the localization string table.
            LastSeen = Now.ToString(Localization.StringTable.GetText8())

            Description = dd.Description
            ' Both cloud-port fields, and StreamState below, start empty because the source device
            ' carries no cloud-side data.
            L4CloudPort = String.Empty
            L4CloudPortAction = String.Empty

            DevicePort = CStr(dd.Port)
            DeviceProtocol = dd.Protocol.ToString
            ' Only these four protocols are uppercased, so Http becomes "HTTP". Any other protocol
            ' keeps its enum name exactly as ToString returns it.
            If dd.Protocol = Core.tProtocol.None OrElse
                dd.Protocol = Core.tProtocol.Udp OrElse
                dd.Protocol = Core.tProtocol.Http OrElse
                dd.Protocol = Core.tProtocol.Https Then
                DeviceProtocol = DeviceProtocol.ToUpper
            End If
            StreamState = String.Empty
            Excluded = dd.Excluded
        End Sub

    End Class


#End Region

    Public Class UserCoreSystem
        Inherits FireBaseClient.System

        Public Property connected As Boolean
        Public Property enabled As Boolean
        Public Property lastConnectionDate As String
        Public Property partnerDisplay As String
        Public Property accountDisplay As String

        ''' <summary>
        ''' Cuts the version at its first hyphen and trims the rest. For example, "2.1.0 -beta"
        ''' gives "2.1.0", a version with no hyphen is returned whole, and null or empty gives an
        ''' empty string.
        ''' </summary>
        Public ReadOnly Property CoreSoftwareVersionDisplay As String
            Get
                If String.IsNullOrEmpty(coreSoftwareVersion) Then
                    Return String.Empty
                End If

                Dim index As Integer = coreSoftwareVersion.IndexOf("-"c)

                If index < 0 Then Return CoreSoftwareVersion
                Return CoreSoftwareVersion.Substring(0, index).Trim()
            End Get
        End Property

        Public Sub New(sys As FireBaseClient.System)
            ' Copies every base field from sys. The properties added by this class are not taken
            ' from sys, so connected and enabled start False and the strings start Nothing.
            MyBase.New(sys.serialNumber, sys.parentUid, sys.parentName, sys.name, sys.uid, sys.disabled, sys.model, sys.userGroups, sys.coreSoftwareId, sys.coreSoftwareVersion, sys.projectName, sys.country, sys.location, sys.comments, sys.expirationDate, sys.expired, sys.accountName)
        End Sub

        Public Sub New(serialNumber As String, parentUid As String, parentName As String, name As String, uid As String, disabled As Boolean, model As String, userGroups As List(Of String), coreSoftwareId As String, coreSoftwareVersion As String, projectName As String, country As String, location As String, comments As String, expirationDate As String, expired As Boolean, accountName As String)
            MyBase.New(serialNumber, parentUid, parentName, name, uid, disabled, model, userGroups, coreSoftwareId, coreSoftwareVersion, projectName, country, location, comments, expirationDate, expired, accountName)
        End Sub
    End Class


End Namespace
