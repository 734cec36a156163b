/*
 * Computes value sources in dependency order, then applies the results to fields and ask groups.
 * The two value-source methods first clear Resolved flags, then call Resolve on every source.
 * Resolve evaluates a source's unresolved dependencies before the source itself, and throws
 * DependencyNotFoundException for a dependency id that is missing from ValueSources. Every
 * evaluation, field and group is given the formatter and currency symbol from the constructor, and
 * evaluations also get the script runner.
 */
using System.Collections.Generic;
using ElriZa.Content.Evaluator.Exceptions;
using ElriZa.Content.SelriTixter;
using ElriZa.Content.Models;
using ElriZa.JS.Contracts.Models;
using ValbeLio.Api.Model;
using System.Linq;

namespace ElriZa.Content.Evaluator
{
    public class EvaluationManager : IEvaluationManager
    {
        private ISelriTixter _fieldFormatter;
        private IValueProvider _scriptRunner;
        private string _CurrencySymbol = string.Empty;
        public EvaluationManager(ISelriTixter fieldFormatter, IValueProvider scriptRunner, string currencySymbol)
        {
            _fieldFormatter = fieldFormatter;
            _scriptRunner = scriptRunner;
            _CurrencySymbol = currencySymbol;
        }

        public void EvaluateValueSources(ContentValues values, IContext context,string token,string totp,bool isNew)
        {
            //Reset all for fresh calculations
            foreach (var contentValue in values.ValueSources)
            {
                var valueSource = contentValue.Value;
                // Clearing every flag first makes each source evaluate again, even if it was
                // resolved before.
                valueSource.Resolved = false;
            }
            //Calculate all values
            foreach (var contentValue in values.ValueSources)
            {
                var valueSource = contentValue.Value;
                // The order of the loop does not affect results, because Resolve pulls in
                // dependencies first; a source already resolved as someone's dependency returns at
                // once.
                Resolve(valueSource, values, context,token,totp,isNew);
            }
        }

        /// <summary>
        /// Only the listed sources are reset; the rest keep Resolved and are skipped, so a
        /// dependent that is not in the list keeps its old value. isNew is always false here.
        /// </summary>
        public void EvaluateAffectedValueSources(ContentValues values, IList<IValueSource> affctedValueSources, IContext context, string token, string totp)
        {
            //Reset only affected  for fresh calculations
            foreach (var valueSource in affctedValueSources)
            {
                valueSource.Resolved = false;
            }
            //Calculate all values
            foreach (var contentValue in values.ValueSources)
            {
                var valueSource = contentValue.Value;
                Resolve(valueSource, values, context, token,totp,false);
            }
        }

        public void EvaluateFields(ContentValues values, IList<IField> Fields)        
        {
            if (Fields != null)
            {
                foreach(var field in Fields)
                {
                    field.SetValue(_fieldFormatter, values,_CurrencySymbol);
                }
            }
        }
        public List<LeapAsk> EvaluateGroups(ContentValues values, IList<LeapAskGroup> groups)
        {
            var askValues = new List<LeapAsk>();
            if (groups != null)
            {
                if (groups.Count > 0)
                {
                    // This query is deferred, so it runs again for each visible group; a source
                    // with TypeName "Question" that is not a LeapAsk makes the cast throw.
                    var questions = values.ValueSources.Where(a => a.Value.TypeName == "Question").Select(a => (LeapAsk)a.Value);
                    foreach (var grp in groups)
                    {
                        // Group values are set before the display check, so hidden groups
                        // are still updated.
                        grp.SetValue(_fieldFormatter, values, _CurrencySymbol);
                        if (grp.DisplayType != AskDisplayMode.Hidden)
                        {
                            // Example: a visible group with Id 3 collects every question whose
                            // GroupId is 3; questions in hidden groups are neither disabled nor
                            // returned.
                            var groupQuestions = questions.Where(a => a.GroupId == grp.Id);
                            foreach (var groupQuestion in groupQuestions)
                            {
                                groupQuestion.ForceDisable();
                                askValues.Add(groupQuestion);
                            }
                        }
                    }
                }
            }
            return askValues;
        }
        /// <summary>
        /// Returns true if the source was already resolved. Otherwise it returns Evaluate's result,
        /// or false when dependencies are still unresolved after resolving them, in which case the
        /// source is not evaluated. Dependencies must form no cycle, or the recursion never ends.
        /// </summary>
        private bool Resolve(IValueSource valueSource, ContentValues values, IContext context,string token,string totp,bool isNew)
        {
            if (!valueSource.Resolved)
            {
                valueSource.GetDependencies();
                foreach (var dependency in valueSource.Dependencies)
                {
                    if (values.ValueSources.ContainsKey(dependency))
                    {
                        if (!values.ValueSources[dependency].Resolved)
                        {
                            Resolve(values.ValueSources[dependency], values, context,token,totp,isNew);
                        }
                    }
                    else
                    {
                      // Example message: "Dependency (id=X) of Question Q1 is not found in
                      // ValueSources."
                      throw new DependencyNotFoundException("Dependency (id=" + dependency + ") of " + valueSource.TypeName + " " + valueSource.Name + " is not found in ValueSources.");
                    }
                }
                if (!valueSource.HasUnresolvedDependencies(values.ValueSources))
                {
                    //Calculate current valuesource                    
                    return valueSource.Evaluate(values, _scriptRunner, _fieldFormatter, context, token, totp, _CurrencySymbol, isNew);

                }
                return false;
            }
            return true;
        }
    }
}
