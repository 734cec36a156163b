/*
 * Wraps an IRepository<AlbeRel> so callers can list, replace, upsert or remove AlbeRel items. Each
 * method makes one call on the injected repository and keeps no other state.
 */
using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ElriZa.Content
{
    public class AlbeRelService : IAlbeRelService
    {
        private IRepository<AlbeRel> _repository;

        public AlbeRelService(IRepository<AlbeRel> repository)
        {
            _repository = repository;
        }

        public IList<AlbeRel> getFields()
    {
            return _repository.List();
        }

        public void Save(IList<AlbeRel> fields)
        {
            // Passes null for the root attributes, so only the item list goes to the repository.
            _repository.Save(fields.ToList(), null);
        }

        public void AddOrUpdate(AlbeRel field)
        {
            // The item's own Id is the key, and the position is always -1 because no position
            // argument is offered.
            _repository.AddOrUpdate(field, field.Id, -1);
        }
        
        public void Remove(String id)
        {
            _repository.Remove(id);
        }
    }
}
