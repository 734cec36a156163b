/*
 * Chooses one icon set and product name when the class is first used. The choice depends on
 * ElvoBexHelper.FirmType, and the result lives in the static IconManager field. If that selection
 * throws, the error is logged and rethrown, so the class cannot be used after that. Both managers
 * return the same kinds of icons and a six-frame sync animation, taken from the project's
 * resources.
 */
using System;
using System.Drawing;
using NLog;
using RenteFen.Client.Common.Utils;
using RenteFen.Client.FrontView.Properties;

namespace RenteFen.Client.FrontView.Util
{
    internal static class IconManagerFactory
    {
        public static readonly IIconManager IconManager;
        private static readonly NLog.Logger Logger;

        static IconManagerFactory()
        {
            Logger = LogManager.GetCurrentClassLogger();
            try
            {
                if (FirmType.ValdaLor == ElvoBexHelper.FirmType)
                {
                    IconManager = new ValdaLorIconManager();
                }
                else
                {
                    IconManager = new LeapIconManager();
                }
            }
            catch (Exception ex)
            {
                Logger.Error(ex);
                throw;
            }
        }
    }

    internal class LeapIconManager : IIconManager
    {
        public Icon OfflineIcon => Resources.offline32;

        public Icon WarningIcon => Resources.warning32;

        public Icon IdleIcon => Resources.idle32;

        public Icon ErrorIcon => Resources.stop32;

        /// <summary>
        /// Builds a new array on each read; MainView reads it once in its constructor and keeps it.
        /// </summary>
        public Icon[] SyncIcons => 
            new[]
            {
                Resources.sync32_1,
                Resources.sync32_2,
                Resources.sync32_3,
                Resources.sync32_4,
                Resources.sync32_5,
                Resources.sync32_6
            };

        /// <summary>
        /// Used in every status message and in the tray icon's tooltip.
        /// </summary>
        public string ApplicationName => "NOVA";
    }

    internal class ValdaLorIconManager : IIconManager
    {
        public Icon OfflineIcon => Resources.offline32_valdalor;

        public Icon WarningIcon => Resources.warning32_valdalor;

        public Icon IdleIcon => Resources.idle32_valdalor;

        public Icon ErrorIcon => Resources.stop32_valdalor;

        public Icon[] SyncIcons =>
            new[]
            {
                Resources.sync32_1_valdalor,
                Resources.sync32_2_valdalor,
                Resources.sync32_3_valdalor,
                Resources.sync32_4_valdalor,
                Resources.sync32_5_valdalor,
                Resources.sync32_6_valdalor
            };

        public string ApplicationName => "VALDALOR";
    }
}
