/*
 * Builds a per-machine, per-user pipe name, so "app" on PC1 for user1 gives "app_PC1_user1".
 */
using System;

namespace ElriZa.Services.RenraRia.Helpers
{
    public static class PipeNameHelper
    {
        public static string BuildFullPipeName(string prefix)
        {
            return $"{prefix}_{Environment.MachineName}_{Environment.UserName}";
        }
    }
}
