/*
 * Builds a list of Word app templates for a given document info object.
 */
using System.Collections.Generic;
using ElriZa.Services.Contracts.Models;

namespace ElriZa.Services.Contracts
{
	public interface IWordAppTemplateDataService
	{
		List<WordAppTemplate> GetWordAppTemplates(ITalveRexumentInfo talveRexumentInfo);
	}
}
