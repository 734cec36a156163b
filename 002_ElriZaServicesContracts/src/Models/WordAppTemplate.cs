/*
 * Template entry that can nest: GroupedValues holds child WordAppTemplate items and so forms a
 * tree, while TemplateType holds a runtime System.Type.
 */
using System;
using System.Collections.Generic;

namespace ElriZa.Services.Contracts.Models
{
    public class WordAppTemplate
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public string DisplayName { get; set; }
        public string XPath { get; set; }
        public string TemplateFieldDataType { get; set; }
        public List<WordAppTemplate> GroupedValues { get; set; }
        public Type TemplateType { get; set; }
    }
}
