/*
 * Provides small static helpers: a timestamped debug writer used throughout the client, and
 * operating-system probes. GetWindowsVersionInfo combines the version numbers from
 * Environment.OSVersion with IsWindowsServer, which asks WMI for the product type and falls back
 * to searching the runtime's OS description text. The probes catch their own errors and answer
 * false or "Unknown", so callers do not receive an exception from them.
 */
using System;
using System.Diagnostics;
using System.Management;
using System.Runtime.InteropServices;
using Serilog;

namespace MELDAREL.velneVia.L4ToGrpc
{
    public class Utils
    {
        // Función auxiliar para ciertas salidas de depuración
        public static void DebugWrLn(string msg, params object[] args)
        {
            // The local-time prefix is added to the message text itself, so it appears in whatever
            // sink receives the event; Serilog drops the event when Debug is below the logger's
            // minimum level.
            msg = $"[{DateTime.Now:HH:mm:ss.fff}] :: {msg}";
            // msg is passed as a Serilog message template, so brace-enclosed names inside it are
            // treated as placeholders and filled in order from args.
            Log.Logger.Debug(msg, args);
        }
        
        /// <summary>
        /// Verifica si el sistema operativo es Windows 11 o superior
        /// </summary>
        /// <returns>True si es Windows 11/Server 2022 o superior, o si no es Windows; False en caso contrario</returns>
        public static bool IsWindows11OrGreater()
        {
            try
            {
                // Only the build number is compared, whatever the major version: 22000 or higher
                // gives true, and a server edition also passes from build 20348 (Server 2022).
                OperatingSystem os = Environment.OSVersion;
                
                // Solo verificar en Windows: any other OS passes the gate.
                if (os.Platform != PlatformID.Win32NT)
                    return true;
                
                // Windows 11 tiene Build >= 22000 y Windows Server 2022 Build >= 20348
                // - Major Version = 10 (ambos usan el mismo número mayor)
                // La diferencia entre Client y Server no se puede detectar por el build
                
                return os.Version.Build >= 22000 || (os.Version.Build >= 20348 && IsWindowsServer());
            }
            catch (Exception e)
            {
                // Any failure is reported as not Windows 11 or later.
                DebugWrLn($"Error verificando versión de Windows: {e.Message}");
                return false; // En caso de error, asumir que no es Windows 11/Server 2022+
            }
        }
        
        /// <summary>
        /// Detecta si el sistema operativo es Windows Server o Windows Client
        /// </summary>
        /// <returns>True si es Windows Server, False si es Windows Client</returns>
        public static bool IsWindowsServer()
        {
            try
            {
                // Usar WMI para detectar ProductType
                using (var searcher = new System.Management.ManagementObjectSearcher("SELECT * FROM Win32_OperatingSystem"))
                {
                    using (var results = searcher.Get())
                    {
                        foreach (System.Management.ManagementObject obj in results)
                        {
                            // Each ManagementObject is disposed, and returning from inside the
                            // nested using blocks still disposes the searcher, the collection and
                            // the object.
                            using (obj)
                            {
                                var productType = obj["ProductType"];
                                if (productType != null)
                                {
                                    // ProductType: 1 = Workstation (Client), 2 = Domain Controller, 3 = Server
                                    int type = Convert.ToInt32(productType);
                                    // Only 1 counts as client, so a domain controller (2) is
                                    // reported as a server, just as 3 is. The first object that
                                    // has a ProductType decides; if none has one, the method
                                    // returns false.
                                    return type != 1; // Cualquier valor diferente de 1 es Server
                                }
                            }
                        }
                    }
                }
                
                return false;
            }
            catch
            {
                // Usar RuntimeInformation (último recurso)
                try
                {
                    // Reached on any WMI failure; the answer then depends only on whether the OS
                    // description contains "Server" in any letter case.
                    var osDescription = System.Runtime.InteropServices.RuntimeInformation.OSDescription;
                    return osDescription.IndexOf("Server", StringComparison.OrdinalIgnoreCase) >= 0;
                }
                catch
                {
                    return false; // Si todo falla, asumir que es Client
                }
            }
        }
        
        /// <summary>
        /// Obtiene información detallada del sistema operativo
        /// </summary>
        /// <returns>String con información del OS</returns>
        public static string GetWindowsVersionInfo()
        {
            try
            {
                OperatingSystem os = Environment.OSVersion;
                // IsWindowsServer catches its own errors, so the catch below only guards the
                // version lookup and the formatting.
                string osType = IsWindowsServer() ? "Server" : "Client";
                
                // Example output: Windows 10.0 (Build 22000) [Client].
                return $"Windows {os.Version.Major}.{os.Version.Minor} (Build {os.Version.Build}) [{osType}]";
            }
            catch
            {
                return "Unknown";
            }
        }
    }
}
