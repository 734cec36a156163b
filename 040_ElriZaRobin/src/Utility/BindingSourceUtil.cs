using System.Collections.Generic;
using ElriZa.Robin.Common.Mapping;

namespace ElriZa.Robin.Utility
{
    public static class BindingSourceUtil
    {
        /// <summary>
        /// Provides a list of all binding sources including <see cref="BindingSource.None"/>
        /// </summary>
        public static List<BindingSource> GetAllBindingSources()
        {
            // Builds a new list on each call, so callers can change it without affecting others.
            var sources = new List<BindingSource>
            {
                BindingSource.None,
                BindingSource.LEAPJsPath,
                BindingSource.LEAPAsk,
                BindingSource.LEAPFunction,
                BindingSource.LEAPTemplateData,
            };

            return sources;
        }

        /// <summary>
        /// Provides a list of all binding sources apart from <see cref="BindingSource.None"/>
        /// </summary>
        public static List<BindingSource> GetAllBindingSourcesExceptNone()
        {
            // Keep this in step with the list above: the same sources in the same order, without
            // None.
            var sources = new List<BindingSource>
            {
                BindingSource.LEAPJsPath,
                BindingSource.LEAPAsk,
                BindingSource.LEAPFunction,
                BindingSource.LEAPTemplateData,
            };

            return sources;
        }
    }
}
