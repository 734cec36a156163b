/*
 * Carries the user id, client credentials and scopes for a user token request. It rejects an empty
 * user id, or a blank client id or secret, with ArgumentNullException; scopes are stored unchecked
 * and may be null.
 */
using System;
using System.Collections.Generic;

namespace RenteFen.Client.Common.AuthClient;

public class GetAuthTokenRequest
{
    public GetAuthTokenRequest(
        Guid userId,
        string clientId,
        string clientSecret,
        List<string> scopes)
    {
        if (userId == Guid.Empty)
        {
            throw new ArgumentNullException(nameof(userId));
        }

        if (string.IsNullOrWhiteSpace(clientId))
        {
            throw new ArgumentNullException(nameof(clientId));
        }

        if (string.IsNullOrWhiteSpace(clientSecret))
        {
            throw new ArgumentNullException(nameof(clientSecret));
        }

        UserId = userId;
        ClientId = clientId;
        ClientSecret = clientSecret;
        Scopes = scopes;
    }

    public Guid UserId { get; }
    public string ClientId { get; }
    public string ClientSecret { get; }
    public List<string> Scopes { get; }
}
