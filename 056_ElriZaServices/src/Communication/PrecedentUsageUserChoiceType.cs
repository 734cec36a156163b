/*
 * Lists the two precedent usage choices: standard or customised.
 */
using System.Xml.Serialization;

namespace ElriZa.Services.Communication
{
    public enum PrecedentUsageUserChoiceType { standard, customised };
}
