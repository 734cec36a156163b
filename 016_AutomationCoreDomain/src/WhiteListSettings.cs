/*
 * Settings holding a list of domain strings, null unless assigned.
 */
namespace AutomationCore.Domain;

using System.Collections.Generic;

public class WhiteListSettings
{
    public List<string> WhiteListedDomains { get; set; }
}
