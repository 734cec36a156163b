/*
 * Describes a matter type with its cards, tables, substitution tables, guide overrides, states,
 * relations and ancestors, nesting several other models from this namespace.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace ElriZa.Services.Contracts.Models
{
    public class MatterTypeScheme
    {
        public string? Id { get; set; }
        public string? Name { get; set; }
        /// <summary>
        /// DeleteCode is kept as a string here, unlike the int DeleteCode in MatterListDTO.
        /// </summary>
        public string? DeleteCode { get; set; }
        public string? DeleteDescription { get; set; }
        public int MatterCategoryId { get; set; }
        public string? MatterCategoryName { get; set; }
        public string? ParentId { get; set; }
        public string? ShortcutId { get; set; }
        public string? CriticalDateSchemeId { get; set; }
        public string? Type { get; set; }
        public int Application { get; set; }
        public string? Path { get; set; }
        public TitleInfo? Title { get; set; }
        public List<string>? PrecedentProfiles { get; set; }
        /// <summary>
        /// Cards and DefinableTables both use the Table model, so the two lists hold entries of the
        /// same shape.
        /// </summary>
        public List<Table>? Cards { get; set; }
        public List<Table>? DefinableTables { get; set; }
        public SubstitutionTablesData? SubstitutionTables { get; set; }
        public List<GuideRoleOverride>? GuideRoleOverrides { get; set; }
        public List<MatterTypeState>? States { get; set; }
        public List<Relation>? Relations { get; set; }
        /// <summary>
        /// Ancestors maps string keys to Ancestor entries and is null when absent.
        /// </summary>
        public Dictionary<string, Ancestor>? Ancestors { get; set; }
        public CustomDescriptionInfo? CustomDescription { get; set; }
    }
}
