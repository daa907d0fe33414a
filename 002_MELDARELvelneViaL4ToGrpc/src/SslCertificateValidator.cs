/*
 * Decides whether a server's TLS certificate is accepted, with a signature shaped to be used as a
 * RemoteCertificateValidationCallback. Each call reads the current Ssl section from
 * ProductionSettings.Instance, and the reported policy errors are checked in a fixed order (name
 * mismatch, then chain errors, then missing certificate); the first one present decides. Only an
 * untrusted-root chain can be rescued, through the self-signed switch and an optional thumbprint
 * allow-list. The other helpers wrap a plain X509Certificate in an X509Certificate2 when needed,
 * and dispose only the copy they create, to read its thumbprint, details and validity dates.
 */
using System;
using System.Linq;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;

namespace MELDAREL.velneVia.L4ToGrpc
{
    /// <summary>
    /// Validador de certificados SSL/TLS para conexiones gRPC seguras
    /// </summary>
    public static class SslCertificateValidator
    {
        /// <summary>
        /// Valida un certificado SSL/TLS desde el servidor
        /// </summary>
        /// <param name="sender">Objeto que inició la solicitud de validación</param>
        /// <param name="certificate">Certificado X.509 del servidor (puede ser null)</param>
        /// <param name="chain">Cadena de certificados X.509 (puede ser null)</param>
        /// <param name="sslPolicyErrors">Errores de política SSL detectados</param>
        /// <returns>True si el certificado es válido, False en caso contrario</returns>
        public static bool ValidateServerCertificate(
            object sender,
            X509Certificate? certificate,
            X509Chain? chain,
            SslPolicyErrors sslPolicyErrors)
        {
            // Read on every call rather than cached, so the live settings, including any applied
            // by a Reload, govern each validation.
            var sslSettings = ProductionSettings.Instance.Ssl;
            
            // Si la validación está completamente deshabilitada (solo para desarrollo)
            if (!sslSettings.ValidateCertificates)
            {
                // Accepts before any inspection, so even a null certificate or a name mismatch
                // passes while this switch is off.
                Serilog.Log.Warning("[SSL] Validation DISABLED: Accepting all certificates (NOT for production!)");
                Utils.DebugWrLn("⚠️ SSL Validation DISABLED - accepting all certificates (NOT for production!)");
                return true;
            }
            
            // Si no hay errores de política SSL, el certificado es válido
            if (sslPolicyErrors == SslPolicyErrors.None)
            {
                Serilog.Log.Debug("[SSL] Certificate validated successfully");
                return true;
            }
            
            // Log del error detectado con detalles
            Serilog.Log.Error("[SSL] Certificate validation error: {SslPolicyErrors}", sslPolicyErrors);
            // The branches below are tested in order and each one returns, so when several flags
            // are set together the first matching branch decides. For example, NameMismatch
            // combined with ChainErrors is rejected at the name check, even when self-signed
            // certificates are allowed.
            Utils.DebugWrLn($"SSL Certificate validation error: {sslPolicyErrors}");
            
            // Manejar errores específicos
            if ((sslPolicyErrors & SslPolicyErrors.RemoteCertificateNameMismatch) != 0)
            {
                Serilog.Log.Error("[SSL] Certificate name mismatch");
                Utils.DebugWrLn("❌ SSL Certificate name mismatch");
                
                // Log detalles del certificado para diagnóstico
                if (certificate != null)
                {
                    // Subject and issuer are read only from an X509Certificate2; a plain
                    // X509Certificate skips this detail logging but is still rejected.
                    if (certificate is X509Certificate2 cert2)
                    {
                        Serilog.Log.Error("[SSL] Certificate validation failed: Name mismatch");
                        Utils.DebugWrLn($"   Certificate Subject: {cert2.Subject}");
                        Utils.DebugWrLn($"   Certificate Issuer: {cert2.Issuer}");
                    }
                }
                
                return false; // Rechazar si los nombres no coinciden
            }
            
            if ((sslPolicyErrors & SslPolicyErrors.RemoteCertificateChainErrors) != 0)
            {
                Serilog.Log.Warning("[SSL] Certificate chain errors detected");
                Utils.DebugWrLn("⚠️ SSL Certificate chain errors detected");
                
                // Without chain status entries nothing can trigger the self-signed allowance, so
                // the certificate falls through to rejection.
                if (chain != null && chain.ChainStatus != null)
                {
                    foreach (var status in chain.ChainStatus)
                    {
                        Serilog.Log.Error("[SSL] Chain status: {ChainStatus} - {StatusInfo}", status.Status, status.StatusInformation);
                        Utils.DebugWrLn($"   Chain Status: {status.Status} - {status.StatusInformation}");
                        
                        // Si es un certificado autofirmado y están permitidos: only a chain
                        // whose sole error is the untrusted root qualifies.
                        if (status.Status == X509ChainStatusFlags.UntrustedRoot &&
                            chain.ChainStatus.All(s => s.Status == X509ChainStatusFlags.UntrustedRoot || s.Status == X509ChainStatusFlags.NoError))
                        {
                            // Only UntrustedRoot together with AllowSelfSigned ends the loop with
                            // a decision, and statuses after it are then not logged. An expired,
                            // revoked or badly signed self-signed certificate is rejected below.
                            if (sslSettings.AllowSelfSigned)
                            {
                                Serilog.Log.Warning("[SSL] Self-signed certificate allowed by configuration");
                                Utils.DebugWrLn("   ⚠️ Self-signed certificate allowed by configuration");
                                
                                // Verificar thumbprint si se especificaron certificados permitidos
                                if (sslSettings.AllowedCertificateThumbprints != null && 
                                    sslSettings.AllowedCertificateThumbprints.Length > 0)
                                {
                                    // With a non-empty allow-list the certificate must also match
                                    // one of the listed thumbprints, and the helper's answer is
                                    // returned directly.
                                    return ValidateCertificateThumbprint(
                                        certificate, 
                                        sslSettings.AllowedCertificateThumbprints);
                                }
                                
                                // Si no hay thumbprint específico, aceptar cualquier autofirmado
                                return true;
                            }
                        }
                    }
                }
                
                // Reached when no chain status was UntrustedRoot, when the chain has other errors
                // too, or when self-signed certificates are not allowed.
                Serilog.Log.Error("[SSL] Certificate chain validation failed: Certificate rejected");
                return false; // Rechazar si falla la cadena de certificados
            }
            
            // Checked only when neither the name flag nor the chain flag was set, because those
            // branches return first.
            if ((sslPolicyErrors & SslPolicyErrors.RemoteCertificateNotAvailable) != 0)
            {
                Serilog.Log.Error("[SSL] Remote certificate not available");
                Utils.DebugWrLn("❌ SSL Remote certificate not available");
                return false;
            }
            
            // Error desconocido o no manejado
            Serilog.Log.Error("[SSL] Certificate rejected: {SslPolicyErrors}", sslPolicyErrors);
            // Reached only when the flags carry none of the three bits handled above; any such
            // value is rejected.
            Utils.DebugWrLn($"❌ SSL Certificate rejected: {sslPolicyErrors}");
            return false;
        }
        
        /// <summary>
        /// Valida el thumbprint de un certificado contra una lista de certificados permitidos
        /// </summary>
        /// <param name="certificate">Certificado a validar (puede ser null)</param>
        /// <param name="allowedThumbprints">Array de thumbprints permitidos</param>
        /// <returns>True si el thumbprint está en la lista permitida, False en caso contrario</returns>
        private static bool ValidateCertificateThumbprint(X509Certificate? certificate, string[] allowedThumbprints)
        {
            // Handles the null that the callback signature allows; a self-signed acceptance then
            // fails.
            if (certificate == null)
            {
                Utils.DebugWrLn("❌ Certificate is null for thumbprint validation");
                return false;
            }
            
            // Repeats the caller's non-empty check so the helper gives a defined answer when
            // called on its own.
            if (allowedThumbprints == null || allowedThumbprints.Length == 0)
            {
                Utils.DebugWrLn("⚠️ No allowed thumbprints configured");
                return false;
            }
            
            X509Certificate2? cert2 = null;
            bool shouldDispose = false;
            
            try
            {
                // A certificate that already is an X509Certificate2 is used as it is and left to
                // its owner; only a wrapper created here is disposed in the finally block.
                if (certificate is X509Certificate2 cert2_cast)
                {
                    cert2 = cert2_cast;
                }
                else
                {
                    cert2 = new X509Certificate2(certificate);
                    shouldDispose = true; // Solo dispose si lo creamos nosotros
                }
                
                // Upper-cased so that it compares equal to the normalized allow-list entries
                // regardless of letter case.
                string? serverThumbprint = cert2.Thumbprint?.ToUpperInvariant();
                if (string.IsNullOrEmpty(serverThumbprint))
                {
                    Utils.DebugWrLn("❌ Certificate thumbprint is empty");
                    return false;
                }
                
                Utils.DebugWrLn($"   Certificate Thumbprint: {serverThumbprint}");
                
                // Normalizar thumbprints permitidos (eliminar espacios y dos puntos, convertir a mayúsculas)
                var normalizedAllowed = allowedThumbprints
                    .Select(t => t?.Replace(":", "").Replace(" ", "").ToUpperInvariant())
                    .Where(t => !string.IsNullOrEmpty(t))
                    .ToArray();
                
                // Exact ordinal match after normalization: an allowed entry written as "ab:cd:ef"
                // or "AB CD EF" becomes "ABCDEF" and matches a thumbprint of ABCDEF. Null or blank
                // entries are dropped, so a list holding only blanks accepts nothing.
                bool isAllowed = normalizedAllowed.Contains(serverThumbprint);
                
                if (isAllowed)
                {
                    Utils.DebugWrLn("✅ Certificate thumbprint is in allowed list");
                }
                else
                {
                    Utils.DebugWrLn("❌ Certificate thumbprint NOT in allowed list");
                    // Lists the normalized forms, since those are what the comparison actually
                    // used.
                    Utils.DebugWrLn($"   Allowed thumbprints: {string.Join(", ", normalizedAllowed)}");
                }
                
                return isAllowed;
            }
            finally
            {
                if (shouldDispose && cert2 != null)
                {
                    cert2.Dispose();
                }
            }
        }
        
        /// <summary>
        /// Obtiene información detallada del certificado para diagnóstico
        /// </summary>
        /// <param name="certificate">Certificado a inspeccionar (puede ser null)</param>
        /// <returns>String con información del certificado o mensaje si es null</returns>
        public static string GetCertificateInfo(X509Certificate? certificate)
        {
            // Null input returns a message instead of throwing, and the catch below does the same
            // for any failure while reading fields, so callers always get a string.
            if (certificate == null)
            {
                return "Certificate is null";
            }
            
            X509Certificate2? cert2 = null;
            bool shouldDispose = false;
            
            try
            {
                if (certificate is X509Certificate2 cert2_cast)
                {
                    cert2 = cert2_cast;
                }
                else
                {
                    cert2 = new X509Certificate2(certificate);
                    shouldDispose = true;
                }
                
                // Lines are separated by \n, and the dates are formatted from NotBefore and
                // NotAfter as the certificate object returns them.
                return $"Certificate Info:\n" +
                       $"  Subject: {cert2.Subject}\n" +
                       $"  Issuer: {cert2.Issuer}\n" +
                       $"  Thumbprint: {cert2.Thumbprint}\n" +
                       $"  Valid From: {cert2.NotBefore:yyyy-MM-dd HH:mm:ss}\n" +
                       $"  Valid Until: {cert2.NotAfter:yyyy-MM-dd HH:mm:ss}\n" +
                       $"  Serial Number: {cert2.SerialNumber}\n" +
                       $"  Version: {cert2.Version}\n" +
                       $"  Signature Algorithm: {cert2.SignatureAlgorithm?.FriendlyName ?? "Unknown"}";
            }
            catch (Exception ex)
            {
                return $"Error getting certificate info: {ex.Message}";
            }
            finally
            {
                if (shouldDispose && cert2 != null)
                {
                    cert2.Dispose();
                }
            }
        }
        
        /// <summary>
        /// Verifica si el certificado está próximo a expirar
        /// </summary>
        /// <param name="certificate">Certificado a verificar</param>
        /// <param name="warningDays">Días de advertencia antes de expirar (default: 30)</param>
        /// <returns>Tupla con si está próximo a expirar y mensaje</returns>
        public static (bool isExpiringSoon, string message) CheckCertificateExpiration(
            X509Certificate? certificate, 
            int warningDays = 30)
        {
            // Every outcome is reported through the tuple; the catch below turns any failure into
            // false together with the error text.
            if (certificate == null)
            {
                return (false, "Certificate is null");
            }
            
            X509Certificate2? cert2 = null;
            bool shouldDispose = false;
            
            try
            {
                if (certificate is X509Certificate2 cert2_cast)
                {
                    cert2 = cert2_cast;
                }
                else
                {
                    cert2 = new X509Certificate2(certificate);
                    shouldDispose = true;
                }
                
                var now = DateTime.UtcNow;
                // TimeSpan.Days keeps only whole days, so 30 days and 20 hours left reads as 30.
                // The count is computed here but used only in the last two branches.
                var daysUntilExpiration = (cert2.NotAfter - now).Days;
                
                // Not-yet-valid and expired certificates both return false with the boundary date,
                // before the day count is used.
                if (now < cert2.NotBefore)
                {
                    return (false, $"Certificate not yet valid (valid from {cert2.NotBefore:yyyy-MM-dd})");
                }
                
                if (now > cert2.NotAfter)
                {
                    return (false, $"Certificate expired on {cert2.NotAfter:yyyy-MM-dd}");
                }
                
                // Inclusive bound: with warningDays 30, a count of 30 gives the warning text, and
                // 31 goes on to the plain valid-until message.
                if (daysUntilExpiration <= warningDays)
                {
                    return (true, $"⚠️ Certificate expires in {daysUntilExpiration} days ({cert2.NotAfter:yyyy-MM-dd})");
                }
                
                return (false, $"Certificate valid until {cert2.NotAfter:yyyy-MM-dd} ({daysUntilExpiration} days remaining)");
            }
            catch (Exception ex)
            {
                return (false, $"Error checking expiration: {ex.Message}");
            }
            finally
            {
                if (shouldDispose && cert2 != null)
                {
                    cert2.Dispose();
                }
            }
        }
    }
}
