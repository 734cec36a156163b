/*
 * Declares generating a TOTP code and verifying one, reporting the time window that matched.
 */
using OtpNet;

namespace RenteFen.Client.Common.Utils
{
    public interface ITotpGenerator
    {
        string GenerateTotp();
        bool VerifyTotp(string totp, out long timeWindowUsed, VerificationWindow? window = null);
    }
}
