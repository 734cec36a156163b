/*
 * Carries the answer to a precedent usage query: the precedent, a numeric response code with its
 * description, and the user's choice. That choice names a choice type, a precedent, a document
 * version and whether that version is the latest.
 */
using MediatR;

namespace ElriZa.Services.Communication
{
    public class PrecedentUsageResponse : IRequest<string>
    {
        public string PrecedentId { get; set; }

        public string PrecedentType { get; set; }

        public int Response { get; set; }

        public string Description { get; set; }

        public UserChoice Choice { get; set; }
    }

    public class UserChoice
    {
        public PrecedentUsageUserChoiceType UserChoiceType { get; set; }

        public string PrecedentId { get; set; }

        public string PrecedentType { get; set; }

        public string DocumentVersionId { get; set; }

        public bool IsLatestVersion { get; set; }
    }
}
