/*
 * Plain data for the last logged-on session, which SessionTracker writes to and reads from
 * last.dat; the derived type adds the separately stored authentication state.
 */
using System;

namespace RenteFen.Client.Common.Models;

public class LogOnSession
{
    public Guid FirmId { get; set; }
    public Guid InstanceId { get; set; }
    public Guid UserId { get; set; }
    public string UserDataPath { get; set; }
    public DateTime SessionStartTime { get; set; }
	public string Pname { get; set; }
	public string Pid { get; set; }
	public DateTimeOffset? NeedAuth { get; set; }
}

public class LogOnSessionWithAuthInfo : LogOnSession
{
    public AuthInfo AuthInfo { get; set; }
}
