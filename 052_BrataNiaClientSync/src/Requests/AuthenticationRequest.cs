/*
 * Carries authentication data for a sync request: an optional user id, tokens and an authorization
 * code with its verifier are read from, and written back to, child elements of the request XML.
 * Validate reports whether a usable pair of credentials is present.
 */
using System;
using System.Xml.Linq;

using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Requests
{
  internal class AuthenticationRequest : Request
  {
    public Guid? UserId { get; set; }
    public string Token { get; private set; }
    public string RefreshToken { get; private set; }
    public string AuthCode { get; private set; }
    public string AuthCodeVerifier { get; private set; }

    protected override void ReadOtherInfo(XElement requestXml)
    {
      this.UserId = XmlHelper.GetOptional<Guid?>(requestXml, "UserId");
      this.Token = XmlHelper.GetOptional<string>(requestXml, "Token");
      this.RefreshToken = XmlHelper.GetOptional<string>(requestXml, "RefreshToken");
      this.AuthCode = XmlHelper.GetOptional<string>(requestXml, "AuthCode");
      this.AuthCodeVerifier = XmlHelper.GetOptional<string>(requestXml, "AuthCodeVerifier");
    }

    protected override void AttachOtherInfoXml(XElement requestXml)
    {
      // Every field is written even when null, in which case the element appears with empty
      // content.
      requestXml.Add(new XElement("UserId", this.UserId));
      requestXml.Add(new XElement("Token", this.Token));
      requestXml.Add(new XElement("RefreshToken", this.RefreshToken));
      requestXml.Add(new XElement("AuthCode", this.AuthCode));
      requestXml.Add(new XElement("AuthCodeVerifier", this.AuthCodeVerifier));
    }

    protected override void ReadHeader(XElement requestXml)
    {
      // Action comes from an attribute, date and id from child elements; Enum.Parse is
      // case-sensitive and throws on a name not in RequestAction.
      Header = new RequestHeader
      {
        Action = (RequestAction)Enum.Parse(typeof(RequestAction), XmlHelper.GetAttr<string>(requestXml, "Action")),
        RequestDate = XmlHelper.Get<DateTime>(requestXml, "RequestDate"),
        RequestId = XmlHelper.Get<Guid>(requestXml, "RequestId")
      };
    }

    /// <summary>
    /// Returns null when valid and an error message otherwise; a code plus verifier or a token plus
    /// refresh token is enough, e.g. AuthCode set with a blank verifier fails unless both tokens
    /// are present.
    /// </summary>
    public string Validate()
    {
      if (!string.IsNullOrWhiteSpace(this.AuthCode) && !string.IsNullOrWhiteSpace(this.AuthCodeVerifier))
        return null;

      if (!string.IsNullOrWhiteSpace(this.Token) && !string.IsNullOrWhiteSpace(this.RefreshToken))
        return null;

      return "The request " + this.GetType().Name + " is missing auth info";
    }
  }
}
