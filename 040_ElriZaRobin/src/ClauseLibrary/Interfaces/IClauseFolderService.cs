/*
 * Plain data holders for the clause library: the result of inserting a clause and the details of
 * one clause.
 */
using ElriZa.Services;
using ElriZa.Services.Contracts;
using System;

namespace ElriZa.Robin.ClauseLibrary.Interfaces
{
    public class InsertClauseResult
    {
        public bool IsSuccess { get; set; }

        public bool IsMergeFieldClause { get; set; }

        /// <summary>
        /// Defaults to empty rather than null, so readers can use it without a null check.
        /// </summary>
        public string ErrorMessage { get; set; } = string.Empty;
    }

    public class ClauseInfo
    {
        public string Id { get; set; }

        public string Name { get; set; }

        public bool IsCustomOrFirmPrecedent { get; set; }

        public string DocVersionId { get; set; }

        public bool IsLatestDocVersion { get; set; }

        public string Type { get; set; }

        public bool MatchSurroundingTextFormat { get; set; }
    }
}
