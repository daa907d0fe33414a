/*
 * A snapshot of one tunnel as its stream reports it: the device address and port it carries, the
 * local port it listens on and whether its data stream is up.
 */
namespace MELDAREL.velneVia.L4ToGrpc.Classes
{
    public class DeviceL4StreamInfo
    {
        public string RemoteDeviceIP { get; }
        public string RemoteDevicePort { get; }
        public int LocalPort { get; }
        public bool DataStreamUp { get; }

        public DeviceL4StreamInfo(string deviceAddr, string devicePort, int localPort, bool dataStreamUp)
        {
            RemoteDeviceIP = deviceAddr;
            RemoteDevicePort = devicePort;
            LocalPort = localPort;
            DataStreamUp = dataStreamUp;
        }
    }
}
