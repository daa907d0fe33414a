/*
 * Builds Serilog's static logger from ProductionSettings.Logging: the minimum level, a console
 * sink, and a rolling file sink in LogPath (JSON when structured logging is on) that keeps
 * RetainedFileCountLimit files. Every new client calls Initialize; only the first call builds.
 */
using System;
using System.IO;
using Serilog;
using Serilog.Events;
using Serilog.Formatting.Json;

namespace MELDAREL.velneVia.L4ToGrpc.Classes
{
    public static class LoggingConfiguration
    {
        private static readonly object _lock = new();
        private static bool _initialized;

        public static void Initialize()
        {
            lock (_lock)
            {
                if (_initialized)
                    return;

                var settings = ProductionSettings.Instance.Logging;
                var level = Enum.TryParse(settings.MinimumLevel, true, out LogEventLevel parsedLevel) ? parsedLevel : LogEventLevel.Information;
                var interval = Enum.TryParse(settings.RotationInterval, true, out RollingInterval parsedInterval) ? parsedInterval : RollingInterval.Day;

                var config = new LoggerConfiguration().MinimumLevel.Is(level);

                if (settings.EnableConsoleLogging)
                    config = config.WriteTo.Console();

                if (settings.EnableFileLogging)
                {
                    string path = Path.Combine(settings.LogPath, "L4ToGrpcClient-.log");
                    config = settings.EnableStructuredLogging
                        ? config.WriteTo.File(new JsonFormatter(), path, rollingInterval: interval, retainedFileCountLimit: settings.RetainedFileCountLimit)
                        : config.WriteTo.File(path, rollingInterval: interval, retainedFileCountLimit: settings.RetainedFileCountLimit);
                }

                Log.Logger = config.CreateLogger();
                _initialized = true;
            }
        }
    }
}
