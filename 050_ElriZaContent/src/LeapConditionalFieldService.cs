/*
 * Forwards list, replace, upsert and remove calls for LeapConditionalField items to an injected
 * repository, and keeps no state besides that repository.
 */
using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ElriZa.Content
{
    public class LeapConditionalFieldService: ILeapConditionalFieldService
    {
        private IRepository<LeapConditionalField> _repository;

        public LeapConditionalFieldService(IRepository<LeapConditionalField> repository)
        {
            _repository = repository;
        }

        public IList<LeapConditionalField> getConditionalFields()
        {
            return _repository.List();
        }

        public void Save(IList<LeapConditionalField> leapConditionals)
        {
            // Passes null root attributes, so only the item list is given to the repository.
            _repository.Save(leapConditionals.ToList(), null);
        }

        public void AddOrUpdate(LeapConditionalField leapConditional, int position = -1)
        {
            // The item's own Id is the key, and position is -1 when the caller leaves it out.
            _repository.AddOrUpdate(leapConditional, leapConditional.Id, position);
        }
                
        public void Remove(String id)
        {
            _repository.Remove(id);
        }
    }
}
