// Stand-in for the Plugin.Fingerprint package, which no registry here serves: the desktop host has
// no fingerprint reader, so the answer is the one the person running the host gives in
// RENVARIO_FINGERPRINT (read at each call): "yes", "ok" or "true" authenticates, any other value
// fails, and with none given the reader is not available.
using System;
using System.Threading.Tasks;
using Plugin.Fingerprint.Abstractions;

namespace Plugin.Fingerprint
{
    public sealed class CrossFingerprint
    {
        public static CrossFingerprint Current { get; } = new CrossFingerprint();

        CrossFingerprint()
        {
        }

        public Task<bool> IsAvailableAsync() => Task.FromResult(Given() != null);

        public Task<FingerprintAuthenticationResult> AuthenticateAsync(string reason)
        {
            Console.WriteLine("[Fingerprint] " + reason);
            var given = Given();
            FingerprintAuthenticationResult result;
            if (given == null)
                result = new FingerprintAuthenticationResult(FingerprintAuthenticationResultStatus.NotAvailable, "not available");
            else if (given == "yes" || given == "ok" || given == "true")
                result = new FingerprintAuthenticationResult(FingerprintAuthenticationResultStatus.Succeeded, null);
            else
                result = new FingerprintAuthenticationResult(FingerprintAuthenticationResultStatus.Failed, "fingerprint not recognized");
            return Task.FromResult(result);
        }

        static string Given()
        {
            var given = Environment.GetEnvironmentVariable("RENVARIO_FINGERPRINT");
            return string.IsNullOrWhiteSpace(given) ? null : given.Trim().ToLowerInvariant();
        }
    }
}

namespace Plugin.Fingerprint.Abstractions
{
    public class FingerprintAuthenticationResult
    {
        internal FingerprintAuthenticationResult(FingerprintAuthenticationResultStatus status, string errorMessage)
        {
            Status = status;
            ErrorMessage = errorMessage;
        }

        public bool Authenticated => Status == FingerprintAuthenticationResultStatus.Succeeded;

        public FingerprintAuthenticationResultStatus Status { get; }

        public string ErrorMessage { get; }
    }

    public enum FingerprintAuthenticationResultStatus
    {
        Succeeded,
        FallbackRequested,
        Failed,
        NotAvailable,
    }
}
