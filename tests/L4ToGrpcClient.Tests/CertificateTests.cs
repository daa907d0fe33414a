/*
 * Tests SslCertificateValidator against two fixed self-signed certificates. One test turns on the
 * shared production setting that allows self-signed certificates and runs a real chain build. The
 * other checks only the expiry warning. The setting belongs to a process-wide singleton, so the
 * test that changes it restores it in a finally block.
 */
using System;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using MELDAREL.velneVia.L4ToGrpc;
using Xunit;

namespace LibraryTests;

/// <summary>The rules the gRPC channel's certificate check rests on, with self-signed certificates for CN=core.test.</summary>
public class CertificateTests
{
    private static readonly X509Certificate2 Expired = new(Convert.FromBase64String(
        "MIIBnDCCAQWgAwIBAgIBATANBgkqhkiG9w0BAQsFADAUMRIwEAYDVQQDDAljb3JlLnRlc3QwHhcNMjAwMTAxMDAwMDAwWhcNMjEwMTAxMDAwMDAwWjAUMRIwEAYDVQQDDAljb3JlLnRlc3QwgZ8wDQYJKoZIhvcNAQEBBQADgY0AMIGJAoGBAMBDGWHOKcOF3NwZhaPlk9bVYFKeZwnEsmL0qdwY7FGdRZ1EoX7mAMaUCui6i6GfoDtgkZ0lrC3/tT0Ia/4w94DrhzlAe1yrtYhuD2GHq4d6WdDR053Cb5VUaGpH8Y5r89qv1DlzDoKGUFcMUmQK3v2EWwfP09IPufY15RtW9glRAgMBAAEwDQYJKoZIhvcNAQELBQADgYEAcos2hwT8TVrLjq0EcnQIXiNIas2lOjHBF9qocw+Rm7QYniwDxfkW01itlLIz+7zIv+i9fKDODNOs0QRF8dJsqQXrhv34l5osi3cAgopkz9It2158oQnAYYfYyrSv/XRfuyZlp0CxCvY4iio3JzkoqTxFJwEoq+ISUmpaXMkolaY="));
    private static readonly X509Certificate2 ValidUntil2060 = new(Convert.FromBase64String(
        "MIIBnjCCAQegAwIBAgIBATANBgkqhkiG9w0BAQsFADAUMRIwEAYDVQQDDAljb3JlLnRlc3QwIBcNMjUwMTAxMDAwMDAwWhgPMjA2MDAxMDEwMDAwMDBaMBQxEjAQBgNVBAMMCWNvcmUudGVzdDCBnzANBgkqhkiG9w0BAQEFAAOBjQAwgYkCgYEAwEMZYc4pw4Xc3BmFo+WT1tVgUp5nCcSyYvSp3BjsUZ1FnUShfuYAxpQK6LqLoZ+gO2CRnSWsLf+1PQhr/jD3gOuHOUB7XKu1iG4PYYerh3pZ0NHTncJvlVRoakfxjmvz2q/UOXMOgoZQVwxSZAre/YRbB8/T0g+59jXlG1b2CVECAwEAATANBgkqhkiG9w0BAQsFAAOBgQC9WcBwjgH/oR6INqGNFBbaIn/2fswztJE8yaa3s1Uq51qePbQWGAFkS1jO90R4e/XCFgK33Bb+Zu8WRkx9SyxTkdpuMB3BLA83VmaBXY1laMAz3rF91n4PTi95v3ydkQRR8/Eezt8cGM2d9PcBY6mUEaatccf5c+qXcDf/2e6xaQ=="));

    [Fact]
    public void SelfSignedIsAcceptedOnlyWhenTheUntrustedRootIsItsOnlyChainError()
    {
        var ssl = ProductionSettings.Instance.Ssl;
        // ProductionSettings.Instance is shared by every test in the process. Switching
        // AllowSelfSigned on here and back off in finally keeps it from leaking into other tests,
        // which run one at a time because of the assembly-wide CollectionBehavior attribute.
        ssl.AllowSelfSigned = true;
        try
        {
            Assert.True(Validate(ValidUntil2060));
            // Per the test's name, self-signed is accepted only when the untrusted root is the
            // chain's sole error, so any further chain error on Expired must make the validator
            // refuse it.
            Assert.False(Validate(Expired));
        }
        finally { ssl.AllowSelfSigned = false; }
    }

    [Fact]
    public void ACertificateFarFromExpiryIsNotReportedAsExpiringSoon()
    {
        // The message goes into Assert.False so that a failure shows the validator's own text.
        var (isExpiringSoon, message) = SslCertificateValidator.CheckCertificateExpiration(ValidUntil2060);
        Assert.False(isExpiringSoon, message);
    }

    private static bool Validate(X509Certificate2 certificate)
    {
        using var chain = new X509Chain();
        // Revocation checking is off so that revocation status adds no chain error beside the ones
        // under test.
        chain.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck;
        // Build must fail for a self-signed certificate the machine does not trust, since that
        // failure is what leaves chain errors for the validator to judge.
        Assert.False(chain.Build(certificate));
        // A null sender and RemoteCertificateChainErrors reproduce what the TLS layer passes for
        // such a chain.
        return SslCertificateValidator.ValidateServerCertificate(null, certificate, chain, SslPolicyErrors.RemoteCertificateChainErrors);
    }
}
