/*
 * Declares token state (auth token, refresh token and expiry) and two services. Both services
 * generate TOTP codes and update the TOTP secret; only ITokenService updates or clears the current
 * token from an auth code and verifier.
 */
using System;

namespace ElriZa.Services.Contracts
{
	public interface ITokenInfo
	{
		string AuthToken { get; set; }

		string RefreshToken { get; set; }

		DateTime Expiry { get; set; }
	}

	public interface ITokenService
	{
		ITokenInfo CurrentToken { get; }

		void UpdateCurrentToken(string authCode, string authCodeVerifier);

		void ClearCurrentToken();

		string GenerateTOTP();

		void UpdateTOTPSecret(string totpSecret);
	}

	public interface ITotpService
	{
		string GenerateTOTP();

		void UpdateTOTPSecret(string totpSecret);

		void CheckForTotpSecret();
	}
}
