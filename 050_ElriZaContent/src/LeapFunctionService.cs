/*
 * Forwards list, get-by-id, replace, upsert and remove calls for LeapFunction items to an injected
 * repository, and keeps no state besides that repository.
 */
using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ElriZa.Content
{
    public class LeapFunctionService : ILeapFunctionService
    {
        private IRepository<LeapFunction> _repository;

        public LeapFunctionService(IRepository<LeapFunction> repository)
        {
            _repository = repository;
        }

        public IList<LeapFunction> getFunctions()
        {
            return _repository.List();
        }
        public LeapFunction getFunction(string id)
        {
            return _repository.Get(id);
        }
        public void Save(IList<LeapFunction> leapFunction)
        {
            // Null root attributes are passed, so only the function list reaches the repository.
            _repository.Save(leapFunction.ToList(), null);
        }
        public void AddOrUpdate(LeapFunction leapFunction, int position = -1)
        {
            // The function's own Id is the key, and position is -1 unless the caller gives one.
            _repository.AddOrUpdate(leapFunction, leapFunction.Id, position);
        }
        
        public void Remove(String id)
        {
            _repository.Remove(id);
        }
    }
}
