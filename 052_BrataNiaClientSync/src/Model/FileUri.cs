/*
 * Splits a file URI into its extension, a path relative to a base URI and a bare filename, using
 * plain string operations.
 */
using System;

namespace BrataNia.Client.Sync.Model
{
    class FileUri
    {
        private readonly string _uri;
        private readonly string _baseUri;

        public FileUri(string baseUri, string uri)
        {
            _baseUri = baseUri;
            _uri = uri;
        }

        public string GetExtension()
        {
            return _uri.Substring(_uri.LastIndexOf("."));
        }

        public string GetRelativePath()
        {
            // Replace removes every occurrence of the base string. With base 'store/' and uri
            // 'store/m1/a.txt' this gives 'm1/a.txt', and GetFilename then gives 'a.txt'.
            return _uri.Replace(_baseUri, "");
        }

        public string GetFilename()
        {
            var relativePath = _uri.Replace(_baseUri, "");
            return relativePath.Substring(relativePath.LastIndexOf("/") + 1);
        }

    }
}
