/*
 * Maps an entity name, ignoring case, to a storage folder of the given context: an empty name or
 * precedent gives the image and documents directory, wordtemplate and documentregister give their
 * own folders, and any other name throws.
 */
using BrataNia.Client.Sync.Runtime;

namespace BrataNia.Client.Sync.Helper
{
	using System;

	class DirectoryResolver : IDirectoryResolver
	{
		public string ResolveByEntity(string entity, IContext context)
		{
			if (string.IsNullOrEmpty(entity))
			{
				return context.Storage.ImageAndDocumentsDirectory;
			}

			switch (entity.ToLower())
			{
				case "precedent":
					return context.Storage.ImageAndDocumentsDirectory;
				case "wordtemplate":
					return context.Storage.BinaryWordTemplateFolder;
				case"documentregister":
						return context.Storage.DocumentRegisterFolder;
				default:
					throw new InvalidOperationException("Unknown entity : " + entity);
			}
		}
	}
}
