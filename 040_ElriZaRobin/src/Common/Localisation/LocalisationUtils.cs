/*
 * Looks up localised strings from the project resources in the user-interface language of the
 * running Word instance. The culture comes from Word's LanguageSettings through COM. If Word
 * cannot be reached, or its language id gives no valid culture, the error is logged and en-US is
 * used. A string that is null or whitespace in the chosen culture is then read from the en-US
 * resource set instead.
 */
using System;
using System.Globalization;
using System.Resources;
using System.Runtime.InteropServices;

using ElriZa.Robin.Properties;
using ElriZa.Services.Logging;

using Microsoft.Office.Core;
using Microsoft.Office.Interop.Word;

namespace ElriZa.Robin.Common.Localisation
{
	public static class LocalisationUtils
	{
		private static readonly ILogger _logger;
		private static readonly CultureInfo _defaultCulture;

		static LocalisationUtils()
		{
			_defaultCulture = new CultureInfo("en-US");
			_logger = LoggerFactory.Create("LocalisationUtils");
		}

		/// <summary>
		/// Any failure here is logged and answered with en-US, including the
		/// InvalidOperationException from GetWordLanguage, so GetResource never stops because Word
		/// is closed.
		/// </summary>
		private static CultureInfo GetCurrentCultureInfo()
		{
			try
			{
				return new CultureInfo(GetWordLanguage());
			}
			catch (Exception ex)
			{
				_logger.Error(ex);
				return _defaultCulture;
			}
		}

		/// <summary>
		/// Returns Word's UI language id; for example, 1033 becomes en-US in the CultureInfo
		/// constructor. A COMException from GetActiveObject is rewrapped with a message read from
		/// the en-US resources, because reading localised text here would call back into Word.
		/// </summary>
		private static int GetWordLanguage()
		{
			try
			{
				return (Marshal.GetActiveObject("Word.Application") as Application ??
				        throw new InvalidOperationException(GetDefaultResource("messageBox_MSWordIsNotOpen_Error")))
					.LanguageSettings[MsoAppLanguageID.msoLanguageIDUI];
			}
			catch (COMException ex)
			{
				throw new InvalidOperationException(GetDefaultResource("messageBox_UnableToAccessMSWord_Error"), ex);
			}
		}

		private static ResourceSet GetResourceSet(ResourceManager resourceManager, CultureInfo cultureInfo)
		{
			// tryParents lets a specific culture fall back to its parent, e.g. fr-CA to fr and
			// then to the neutral resources.
			return resourceManager.GetResourceSet(cultureInfo, createIfNotExists: true, tryParents: true);
		}

		private static ResourceSet GetDefaultResourceSet(ResourceManager resourceManager)
		{
			return resourceManager.GetResourceSet(_defaultCulture, createIfNotExists: true, tryParents: true);
		}

		private static string GetResourceString(string resourceName, ResourceSet resourceSet, ResourceSet defaultResourceSet)
		{
			string resourceString = resourceSet.GetString(resourceName);

			// Only null or whitespace entries fall back to en-US; a name missing from both sets
			// returns null.
			if (string.IsNullOrWhiteSpace(resourceString))
			{
				resourceString = defaultResourceSet.GetString(resourceName);
			}

			return resourceString;
		}

		public static string GetResource(string resourceName)
		{
			// Each call asks Word for its language again, since no culture is cached.
			CultureInfo cultureInfo = GetCurrentCultureInfo();
			ResourceManager resourceManager = Resources.ResourceManager;
			ResourceSet resourceSet = GetResourceSet(resourceManager, cultureInfo);
			ResourceSet defaultResourceSet = GetDefaultResourceSet(resourceManager);

			return GetResourceString(resourceName, resourceSet, defaultResourceSet);
		}

		private static string GetDefaultResource(string resourceName)
		{
			return GetDefaultResourceSet(Resources.ResourceManager).GetString(resourceName);
		}
	}
}
