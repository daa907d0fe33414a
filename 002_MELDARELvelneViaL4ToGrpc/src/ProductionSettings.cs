/*
 * Holds the client's runtime settings as one lazily created, process-wide instance, grouped into
 * nested sections for gRPC, TCP, UDP, limits, TLS, logging, circuit breaker and Firebase, each
 * starting from built-in defaults. On first access the private constructor looks for a JSON file
 * in a fixed search order, replaces each section the file supplies, and then lets a handful of
 * environment variables override single values, so the environment wins over the file and the file
 * wins over the defaults. Reload repeats the same file-then-environment pass on the existing
 * object. SaveTemplate writes the current values back as camelCase JSON, and ValidateForProduction
 * turns risky values into warning strings.
 */
using System;
using System.IO;
using System.Text.Json;
using System.Text.Json.Serialization;

namespace MELDAREL.velneVia.L4ToGrpc
{
    /// <summary>
    /// Configuración para entorno de producción
    /// Permite leer parámetros de conexión desde appsettings.json o variables de entorno
    /// </summary>
    public class ProductionSettings
    {
        /// <summary>Instancia singleton</summary>
        public static ProductionSettings Instance => _instance.Value;
        
        /// <summary>Configuración de gRPC</summary>
        public GrpcSettings Grpc { get; set; } = new GrpcSettings();
        
        /// <summary>Configuración de TCP</summary>
        public TcpSettings Tcp { get; set; } = new TcpSettings();
        
        /// <summary>Configuración de UDP</summary>
        public UdpSettings Udp { get; set; } = new UdpSettings();
        
        /// <summary>Límites y recursos</summary>
        public LimitsSettings Limits { get; set; } = new LimitsSettings();
        
        /// <summary>Configuración de seguridad SSL/TLS</summary>
        public SslSettings Ssl { get; set; } = new SslSettings();
        
        /// <summary>Configuración de logging</summary>
        public LoggingSettings Logging { get; set; } = new LoggingSettings();
        
        /// <summary>Configuración de Circuit Breaker</summary>
        public CircuitBreakerSettings CircuitBreaker { get; set; } = new CircuitBreakerSettings();
        
        /// <summary>Configuración de Firebase</summary>
        public FirebaseSettings Firebase { get; set; } = new FirebaseSettings();
        
        /// <summary>
        /// Configuración de gRPC
        /// </summary>
        public class GrpcSettings
        {
            /// <summary>Timeout para llamadas gRPC en segundos</summary>
            public int DeadlineSeconds { get; set; } = 30;
            
            /// <summary>Tiempo de keep-alive en segundos</summary>
            public int KeepAliveTimeSeconds { get; set; } = 60;
            
            /// <summary>Intervalo de keep-alive en segundos</summary>
            public int KeepAliveIntervalSeconds { get; set; } = 30;
            
            /// <summary>Número máximo de intentos de reconexión</summary>
            public int MaxRetryAttempts { get; set; } = 3;
            
            /// <summary>Tiempo inicial de backoff en segundos</summary>
            public int InitialBackoffSeconds { get; set; } = 3;
            
            /// <summary>Tiempo máximo de backoff en segundos</summary>
            public int MaxBackoffSeconds { get; set; } = 30;
            
            /// <summary>Factor de multiplicación para backoff exponencial</summary>
            public double BackoffMultiplier { get; set; } = 1.5;
        }
        
        /// <summary>
        /// Configuración de TCP
        /// </summary>
        public class TcpSettings
        {
            /// <summary>Intervalo para enviar datos dummy (keep-alive) en segundos</summary>
            public int DummySendPeriodSeconds { get; set; } = 10;
            
            /// <summary>Timeout de inactividad TCP en segundos</summary>
            public int IdleTimeoutSeconds { get; set; } = 600;
            
            /// <summary>Periodo de limpieza de clientes zombie en segundos</summary>
            public int ZombieCleanupPeriodSeconds { get; set; } = 120; // 2 minutos
            
            /// <summary>Timeout de recepción en milisegundos</summary>
            public int ReceiveTimeoutMs { get; set; } = 120000; // 120 segundos
            
            /// <summary>Timeout de envío en milisegundos</summary>
            public int SendTimeoutMs { get; set; } = 120000; // 120 segundos
            
            /// <summary>Tiempo keep-alive en segundos</summary>
            public int KeepAliveTimeSeconds { get; set; } = 10;
            
            /// <summary>Intervalo keep-alive en segundos</summary>
            public int KeepAliveIntervalSeconds { get; set; } = 2;
            
            /// <summary>Número de reintentos keep-alive</summary>
            public int KeepAliveRetries { get; set; } = 3;
        }
        
        /// <summary>
        /// Configuración de UDP
        /// </summary>
        public class UdpSettings
        {
            /// <summary>Intervalo de monitoreo en milisegundos</summary>
            public int MonitorIntervalMs { get; set; } = 500;
        }
        
        /// <summary>
        /// Límites del sistema
        /// </summary>
        public class LimitsSettings
        {
            /// <summary>Número máximo de conexiones concurrentes</summary>
            public int MaxConcurrentConnections { get; set; } = 100;
            
            /// <summary>Tamaño máximo de buffer TCP en bytes</summary>
            public int MaxBufferSizeBytes { get; set; } = 16777216; // 16MB
            
            /// <summary>Tamaño máximo de buffer UDP en bytes</summary>
            public int MaxUdpBufferSizeBytes { get; set; } = 16777216; // 16MB
            
            /// <summary>Tamaño de buffer por defecto en bytes</summary>
            public int DefaultBufferSizeBytes { get; set; } = 262144; // 256KB
        }
        
        /// <summary>
        /// Configuración de seguridad SSL/TLS
        /// </summary>
        public class SslSettings
        {
            /// <summary>Si es true, permite certificados autofirmados (NO recomendado para producción)</summary>
            public bool AllowSelfSigned { get; set; } = false;
            
            /// <summary>Si es true, valida certificados del servidor</summary>
            public bool ValidateCertificates { get; set; } = true;
            
            /// <summary>Thumbprints de certificados permitidos (si AllowSelfSigned es true)</summary>
            public string[] AllowedCertificateThumbprints { get; set; } = Array.Empty<string>();
        }
        
        /// <summary>
        /// Configuración de logging
        /// </summary>
        public class LoggingSettings
        {
            /// <summary>Nivel mínimo de logging (Verbose, Debug, Information, Warning, Error, Fatal)</summary>
            public string MinimumLevel { get; set; } = "Information";
            
            /// <summary>Intervalo de rotación de archivos (Day, Hour, Month, Year)</summary>
            public string RotationInterval { get; set; } = "Day";
            
            /// <summary>Número máximo de archivos retenidos</summary>
            public int RetainedFileCountLimit { get; set; } = 90;
            
            /// <summary>Directorio para archivos de log</summary>
            public string LogPath { get; set; } = "logs";
            
            /// <summary>Si es true, habilita logging a consola</summary>
            public bool EnableConsoleLogging { get; set; } = true;
            
            /// <summary>Si es true, habilita logging a archivo</summary>
            public bool EnableFileLogging { get; set; } = true;
            
            /// <summary>Si es true, habilita logging estructurado (JSON)</summary>
            public bool EnableStructuredLogging { get; set; } = true;
        }
        
        /// <summary>
        /// Configuración de Circuit Breaker
        /// </summary>
        public class CircuitBreakerSettings
        {
            /// <summary>Si es true, el Circuit Breaker está habilitado</summary>
            public bool Enabled { get; set; } = true;
            
            /// <summary>Número de fallos consecutivos antes de abrir el circuito</summary>
            public int FailureThreshold { get; set; } = 5;
            
            /// <summary>Tiempo en segundos antes de intentar cerrar el circuito</summary>
            public int TimeoutSeconds { get; set; } = 60;
            
            /// <summary>Tiempo en segundos entre intentos durante el estado Half-Open</summary>
            public int HalfOpenRetryDelaySeconds { get; set; } = 30;
        }
        
        /// <summary>
        /// Configuración de Firebase
        /// </summary>
        public class FirebaseSettings
        {
            /// <summary>Timeout de conexión a Firebase en milisegundos</summary>
            public int ConnectionTimeoutMs { get; set; } = 5000; // 5 segundos
            
            /// <summary>Timeout de desconexión de Firebase en milisegundos</summary>
            public int DisconnectTimeoutMs { get; set; } = 2000; // 2 segundos

            /// <summary>Dirección base de los servicios Firebase (Auth, Realtime Database, funciones)</summary>
            public string Url { get; set; } = string.Empty;
        }
        
        /// <summary>
        /// Lazy defers construction, and with it the file and environment read, until Instance is
        /// first read. Its default thread-safe mode runs the factory only once, even when several
        /// threads race on that first access.
        /// </summary>
        private static readonly Lazy<ProductionSettings> _instance = 
            new Lazy<ProductionSettings>(() => { var settings = new ProductionSettings(); settings.LoadFromFile(); return settings; });
        
        /// <summary>
        /// Private, so outside code reaches the settings only through Instance. Every section
        /// already holds its initializer defaults before LoadFromFile runs, so a missing or
        /// unreadable file still leaves a usable object. The JSON reader builds the file's copy
        /// through it too, so the file is read by the Instance factory, not here.
        /// </summary>
        [JsonConstructor]
        private ProductionSettings()
        {
        }
        
        /// <summary>
        /// Carga la configuración desde el archivo appsettings.json
        /// </summary>
        private void LoadFromFile()
        {
            // If reading or parsing the file throws, the values already held stay as they were:
            // defaults on the first load, previous values on a Reload. The environment step runs
            // after the file either way.
            try
            {
                // When no candidate file exists this still returns the base-directory path, so the
                // existence check below is what separates a real file from the portable no-file
                // case.
                string configPath = GetConfigFilePath();
                if (File.Exists(configPath))
                {
                    string json = File.ReadAllText(configPath);
                    // Case-insensitive matching lets the camelCase keys written by SaveTemplate
                    // match the PascalCase properties, and skipping comments and allowing trailing
                    // commas lets a hand-edited file still parse.
                    var options = new JsonSerializerOptions
                    {
                        PropertyNameCaseInsensitive = true,
                        ReadCommentHandling = JsonCommentHandling.Skip,
                        AllowTrailingCommas = true
                    };
                    
                    // Parses into a separate object rather than into this instance, so its values
                    // reach the singleton only through CopyFrom. A file whose whole content is the
                    // JSON literal null yields null, and the check below then makes this a no-op.
                    var loadedSettings = JsonSerializer.Deserialize<ProductionSettings>(json, options);
                    if (loadedSettings != null)
                    {
                        // Copiar valores desde el archivo
                        CopyFrom(loadedSettings);
                        Utils.DebugWrLn($"ProductionSettings :: Configuration loaded from {configPath}");
                    }
                }
                else
                {
                    // Not treated as an error: the defaults stay in place and the environment
                    // variables are still applied below.
                    Utils.DebugWrLn($"ProductionSettings :: Configuration file not found, using default values (portable mode)");
                }
            }
            catch (Exception e)
            {
                Utils.DebugWrLn($"ProductionSettings :: Error loading configuration: {e.Message}, using defaults");
            }

            // Cargar desde variables de entorno
            LoadFromEnvironment();
        }
        
        /// <summary>
        /// Determina la ruta del archivo de configuración de manera portable
        /// </summary>
        private string GetConfigFilePath()
        {
            // Orden de prioridad:
            // 1. Directorio actual (donde está el ejecutable) - prioridad más alta para portabilidad
            string currentDir = Path.Combine(Directory.GetCurrentDirectory(), "appsettings.json");
            // The first match wins. A file in the working directory shadows one next to the
            // executable, which in turn shadows the per-user copy under ApplicationData. For
            // example, when the process is started with a working folder that holds its own
            // appsettings.json, that file is used even if the executable folder has another.
            if (File.Exists(currentDir))
                return currentDir;
            
            // 2. Directorio base de la aplicación
            string appDir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "appsettings.json");
            if (File.Exists(appDir))
                return appDir;
            
            // 3. Directorio de datos de aplicación (solo como fallback)
            string userDataPath = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                "MELDAREL", "L4ToGrpcClient", "appsettings.json"
            );
            // The per-user path is returned only if the file exists there. When no location has
            // the file, the base-directory path is returned anyway, and that is also where
            // SaveTemplate will then create the file.
            if (File.Exists(userDataPath))
                return userDataPath;
            
            // Por defecto, usar el directorio base de la aplicación (más portable)
            return appDir;
        }
        
        /// <summary>
        /// Carga configuración desde variables de entorno
        /// </summary>
        private void LoadFromEnvironment()
        {
            // Only these seven values can be overridden from the environment; every other setting
            // comes solely from the file or the defaults. Each call passes the current value as
            // the fallback, so an unset or unparsable variable leaves whatever the file set.
            try
            {
                Grpc.DeadlineSeconds = GetEnvInt("L4TOGRPC_GRPC_DEADLINESECONDS", Grpc.DeadlineSeconds);
                Grpc.MaxRetryAttempts = GetEnvInt("L4TOGRPC_GRPC_MAXRETRYATTEMPTS", Grpc.MaxRetryAttempts);
                Tcp.IdleTimeoutSeconds = GetEnvInt("L4TOGRPC_TCP_IDLETIMEOUTSECONDS", Tcp.IdleTimeoutSeconds);
                Ssl.ValidateCertificates = GetEnvBool("L4TOGRPC_SSL_VALIDATECERTIFICATES", Ssl.ValidateCertificates);
                Ssl.AllowSelfSigned = GetEnvBool("L4TOGRPC_SSL_ALLOWSELFSIGNED", Ssl.AllowSelfSigned);
                // The variable name ends in MAXCONNECTIONS while the property is
                // MaxConcurrentConnections; the key string shown here is the one that must be set.
                Limits.MaxConcurrentConnections = GetEnvInt("L4TOGRPC_LIMITS_MAXCONNECTIONS", Limits.MaxConcurrentConnections);
                // Any value that is set is taken verbatim; nothing here checks it against the
                // level names listed on MinimumLevel.
                Logging.MinimumLevel = GetEnvString("L4TOGRPC_LOGGING_MINIMUMLEVEL", Logging.MinimumLevel);
            }
            catch (Exception e)
            {
                Utils.DebugWrLn($"ProductionSettings :: Error loading environment variables: {e.Message}");
            }
        }
        
        /// <summary>
        /// Obtiene un valor entero desde variable de entorno
        /// </summary>
        private int GetEnvInt(string key, int defaultValue)
        {
            // An unset variable yields null, which int.TryParse rejects, so defaultValue is
            // returned.
            string? value = Environment.GetEnvironmentVariable(key);
            // For example, "45" gives 45, while "45s", "4.5" or a missing variable give
            // defaultValue. Any integer, including a negative one such as "-1", is passed through
            // as it is.
            return int.TryParse(value, out int result) ? result : defaultValue;
        }
        
        /// <summary>
        /// Obtiene un valor booleano desde variable de entorno
        /// </summary>
        private bool GetEnvBool(string key, bool defaultValue)
        {
            string? value = Environment.GetEnvironmentVariable(key);
            // bool.TryParse accepts only true or false, in any letter case and with surrounding
            // whitespace; values such as 1 or yes keep defaultValue.
            return bool.TryParse(value, out bool result) ? result : defaultValue;
        }
        
        /// <summary>
        /// Obtiene un valor string desde variable de entorno
        /// </summary>
        private string GetEnvString(string key, string defaultValue)
        {
            // Unlike the int and bool helpers there is no parsing, so any value that is set
            // replaces the current one.
            return Environment.GetEnvironmentVariable(key) ?? defaultValue;
        }
        
        /// <summary>
        /// Copia valores desde otra instancia
        /// </summary>
        private void CopyFrom(ProductionSettings other)
        {
            // Whole section objects are swapped, not merged field by field: a key missing from a
            // section in the file takes that class's initializer default, not the value loaded
            // earlier. The null checks skip only sections given as an explicit null in the JSON.
            // Code that kept a reference to an old section object keeps seeing the old values.
            if (other.Grpc != null) Grpc = other.Grpc;
            if (other.Tcp != null) Tcp = other.Tcp;
            if (other.Udp != null) Udp = other.Udp;
            if (other.Limits != null) Limits = other.Limits;
            if (other.Ssl != null) Ssl = other.Ssl;
            if (other.Logging != null) Logging = other.Logging;
            if (other.CircuitBreaker != null) CircuitBreaker = other.CircuitBreaker;
            if (other.Firebase != null) Firebase = other.Firebase;
        }
        
        /// <summary>
        /// Guarda la configuración por defecto como plantilla en appsettings.json
        /// </summary>
        public void SaveTemplate()
        {
            try
            {
                // Writes to the same path LoadFromFile would read, so an existing file there is
                // overwritten. With no file anywhere, the template lands in the base directory.
                string configPath = GetConfigFilePath();
                string? configDir = Path.GetDirectoryName(configPath);
                
                // GetDirectoryName can return null or empty for a bare file name; this guard keeps
                // such a value away from CreateDirectory.
                if (!string.IsNullOrEmpty(configDir) && !Directory.Exists(configDir))
                {
                    Directory.CreateDirectory(configDir);
                }
                
                var options = new JsonSerializerOptions
                {
                    WriteIndented = true,
                    PropertyNamingPolicy = JsonNamingPolicy.CamelCase
                };
                
                // Serializes the current in-memory values, so any file or environment overrides
                // already applied are written too, not only the built-in defaults. The static
                // Instance property is not part of the output.
                string json = JsonSerializer.Serialize(this, options);
                File.WriteAllText(configPath, json);
                Utils.DebugWrLn($"ProductionSettings :: Template configuration saved to {configPath}");
            }
            catch (Exception e)
            {
                // Failures, such as a read-only folder, are only logged; callers get no signal
                // that nothing was written.
                Utils.DebugWrLn($"ProductionSettings :: Error saving template: {e.Message}");
            }
        }
        
        /// <summary>
        /// Recarga la configuración desde el archivo
        /// </summary>
        public void Reload()
        {
            // Runs the same file-then-environment pass on the existing object. If the file has
            // been removed in the meantime, the previously loaded values stay and the environment
            // overrides are laid over them again.
            LoadFromFile();
        }
        
        /// <summary>
        /// Valida la configuración y retorna si es segura para producción
        /// </summary>
        public (bool isValid, string[] warnings) ValidateForProduction()
        {
            // Each check appends at most one message. With the built-in defaults (100 connections,
            // 600 idle seconds, both log outputs on, validation on, self-signed off) the list
            // comes back empty.
            var warnings = new System.Collections.Generic.List<string>();
            
            // Validar SSL
            if (!Ssl.ValidateCertificates)
            {
                warnings.Add("⚠️ CRÍTICO: Validación de certificados SSL está deshabilitada. Esto es inseguro para producción.");
            }
            
            // Only adds an ordinary warning, so allowing self-signed certificates never makes
            // isValid false on its own.
            if (Ssl.AllowSelfSigned)
            {
                warnings.Add("⚠️ ADVERTENCIA: Certificados autofirmados están permitidos. No recomendado para producción.");
            }
            
            // Validar límites
            if (Limits.MaxConcurrentConnections > 200)
            {
                // Strictly above 200: a limit of 200 passes and 201 warns.
                warnings.Add($"⚠️ ADVERTENCIA: Límite de conexiones muy alto ({Limits.MaxConcurrentConnections}). Considere reducir para evitar sobrecarga.");
            }
            
            // Validar timeouts
            if (Tcp.IdleTimeoutSeconds < 300)
            {
                // Strictly below 300: 299 warns and 300 passes.
                warnings.Add($"⚠️ ADVERTENCIA: Timeout de inactividad TCP muy bajo ({Tcp.IdleTimeoutSeconds}s). Puede causar desconexiones prematuras.");
            }
            
            // Validar logging
            if (!Logging.EnableFileLogging && !Logging.EnableConsoleLogging)
            {
                // Only the file and console switches count; the structured-logging switch is not
                // considered.
                warnings.Add("⚠️ ADVERTENCIA: Logging está completamente deshabilitado. Se perderán diagnósticos importantes.");
            }
            
            // Validity is derived from the message text: only an entry containing CRÍTICO makes it
            // false, so rewording that message changes the result. For example, self-signed
            // allowed plus 250 connections gives two warnings and isValid true, while turning
            // certificate validation off makes isValid false.
            bool isValid = !warnings.Exists(w => w.Contains("CRÍTICO"));
            return (isValid, warnings.ToArray());
        }
    }
}
