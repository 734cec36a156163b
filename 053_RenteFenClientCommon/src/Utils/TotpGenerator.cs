/*
 * Generates and checks time-based one-time codes with Otp.NET from a secret fixed in the
 * constructor, using 30-second steps and SHA-256, so every instance produces and accepts the same
 * codes.
 */
using OtpNet;
using System;

namespace RenteFen.Client.Common.Utils;

public class TotpGenerator : ITotpGenerator
{
    private readonly Totp _totp;

    public TotpGenerator()
    {
        var totpSecret = "TOTPSECRETPLACEHOLDER";
        _totp = new Totp(Base32Encoding.ToBytes(totpSecret), 30, OtpHashMode.Sha256);
    }

    public string GenerateTotp()
    {
        return _totp.ComputeTotp(DateTime.UtcNow);
    }

    public bool VerifyTotp(string totp, out long timeWindowUsed, VerificationWindow window = null)
    {
        return _totp.VerifyTotp(totp, out timeWindowUsed, window);
    }
}
