/*
 * Works out which value sources, ask groups and fields a list of changed field names affects. The
 * first method returns value sources only. The other two also take the parsed collections and
 * return an AffectedFieldsAndValueSources, one covering groups and one covering fields.
 */
using System.Collections.Generic;
using ElriZa.Content.Models;
using ElriZa.Core.DTOs;

namespace ElriZa.Content.Evaluator
{
    public interface IChangeFieldsService
    {
        List<IValueSource> GetAffectedValueSourcesOnly(List<IValueSource> allValueSources,
            IList<string> changedFields);

        AffectedFieldsAndValueSources GetAffectedGroupsAndValueSources(CustomXmlFieldsCollections customXmlFields,
            List<IValueSource> allValueSources, IList<string> changedFields);
        
        AffectedFieldsAndValueSources GetAffectedFieldsAndValueSources(
            CustomXmlFieldsCollections customXmlFields, List<IValueSource> allValueSources,
            IList<string> changedFields);
    }
}
