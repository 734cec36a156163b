/*
 * Builds user-agent strings from the host assembly's file version and a short commit hash, loading
 * both lazily on the first property read. HostAssembly must be set before that first read to take
 * effect; otherwise the entry assembly is used.
 */
using System;
using System.Diagnostics;
using System.Reflection;

namespace RenteFen.Client.Common.Utils;

public static class UserAgentHelper
{
    private static FileVersionInfo _versionInfo;
    private static string _fileVersion;
    private static string? _fullCommitHash;
    private static string? _commitHash;

    public static Assembly? HostAssembly { get; set; }
    public static string FileVersion
    {
        get
        {
            EnsureInitialized();
            return _fileVersion;
        }
    }

    public static string? FullCommitHash
    {
        get
        {
            EnsureInitialized();
            return _fullCommitHash;
        }
    }

    public static string? CommitHash
    {
        get
        {
            EnsureInitialized();
            return _commitHash;
        }
    }

    private static void EnsureInitialized()
    {
        // A null file version keeps this guard open, so initialization repeats on every access.
        if (_fileVersion != null)
            return;

        var assembly = HostAssembly
                       ?? Assembly.GetEntryAssembly()
                       ?? throw new InvalidOperationException(
                           "UserAgentHelper.HostAssembly must be set at startup.");

        _versionInfo = FileVersionInfo.GetVersionInfo(assembly.Location);

        var informationalVersion = assembly
            .GetCustomAttribute<AssemblyInformationalVersionAttribute>()?
            .InformationalVersion;

        _fileVersion = _versionInfo.FileVersion;
        _fullCommitHash = string.Empty;
        _commitHash = string.Empty;
        
        if (informationalVersion != null)
        {
            _fullCommitHash = informationalVersion.Replace("Commit: ", "");
            // Values longer than 12 characters are cut to 7, so a 40-character hash gives its
            // first 7 characters, while shorter values such as 1.2.3 are kept whole.
            _commitHash = _fullCommitHash.Length > 12 ? _fullCommitHash.Substring(0, 7) : _fullCommitHash;
        }
    }

    public static string CCUserAgentString
    {
        get
        {
            return string.IsNullOrWhiteSpace(CommitHash) ? $"ClientComponent/{FileVersion}" : $"ClientComponent/{FileVersion} ({CommitHash})";
        }
    }

    public static string SystrayUserAgentString
    {
        get
        {
            return string.IsNullOrWhiteSpace(CommitHash) ? $"LeapSystem/{FileVersion}" : $"LeapSystem/{FileVersion} ({CommitHash})";
        }
    }
}
