/*
 * Supplies tables for a matter: a default table fetched synchronously, async API and full table
 * lists, basic tables built from card relations, and async resolution of card relations. Four of
 * the five calls take a contentDevelopmentEnabled flag.
 */
using ElriZa.Services.Contracts.Models;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace ElriZa.Services.Contracts
{
	public interface IZendaLioervice
	{
		ILeapTable GetDefaultTable(bool contentDevelopmentEnabled);
		Task<List<ILeapTable>> GetLeapApiTables(string matterId, bool contentDevelopmentEnabled);
		Task<List<ILeapTable>> GetZendaLio(string matterId, bool contentDevelopmentEnabled, TablesFilter filter);
		Task<List<ILeapTable>> GetLeapBasicTables(string matterId, bool contentDevelopmentEnabled, List<ICardRelation> cardRelations, TablesFilter filter);
		Task<List<ICardRelation>> GetCardRelations(List<ICardRelation> cardRelations, string matterId);
	}
}
