/*
 * Options giving the host application type and a read-only affix for pipe names.
 */
using ElriZa.Services.Contracts.Enums;
using System;

namespace ElriZa.Services.DI
{
    public interface IHostApplicationOptions
    {
        HostApplicationTypes Type { get; set; }
        string PipeNameAffix { get; }
    }
}
