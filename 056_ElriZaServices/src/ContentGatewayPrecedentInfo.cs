/*
 * Plain data holder for a precedent record: string identifiers, name, code, type, class, parent,
 * shortcut, latest version and delete code, plus an integer sort order, with no logic or
 * validation.
 */
using System;

namespace ElriZa.Services
{
    public class ContentGatewayPrecedentInfo
    {
        public string PrecedentId { get; set; }
        public string Name { get; set; }
        public string Code { get; set; }
        public string Type { get; set; }

        public string PrecedentType { get; set; }
        public string MatterTypeId { get; set; }
        public string ShortcutId { get; set; }
        public string ParentId { get; set; }
        public string LatestDocVersion { get; set; }
        public string Class { get; set; }
        public string DeleteCode { get; set; }
        public int SortOrder { get; set; }
    }
}
