/*
 * Holds the device address, the device port and the local port for one device stream as plain
 * settable values, with no validation or defaults.
 */
namespace MELDAREL.velneVia.L4ToGrpc
{
    /// <summary>
    /// Configuración para el stream TCP hacia un dispositivo
    /// </summary>
    public class DeviceTcpStreamConfig
    {
        public DeviceTcpStreamConfig(string deviceAddr, int devicePort, int localPort)
        {
            DeviceAddr = deviceAddr;
            DevicePort = devicePort;
            LocalPort = localPort;
        }

        public string DeviceAddr { get; set; }
        public int DevicePort { get; set; }
        public int LocalPort { get; set; }
    }
}
