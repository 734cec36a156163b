/*
 * Stores LeapBookmarkField items through an injected repository by forwarding list, get-by-id,
 * replace, upsert and remove calls, and checks a proposed bookmark name before it is used.
 */
using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace ElriZa.Content
{
    public class LeapBookmarkFieldsService: ILeapBookmarkFieldsService
    {
        private IRepository<LeapBookmarkField> _repository;

        public LeapBookmarkFieldsService(IRepository<LeapBookmarkField> repository)
        {
            _repository = repository;
        }
        public IList<LeapBookmarkField> GetBookmarkFields()
        {
            return _repository.List();
        }
        public LeapBookmarkField GetBookmarkField(string id)
        {
            return _repository.Get(id);
        }
        public void Save(IList<LeapBookmarkField> bookmarkField)
        {
            _repository.Save(bookmarkField.ToList(), null);
        }
        public void AddOrUpdate(LeapBookmarkField bookmarkField, int position = -1)
        {
            _repository.AddOrUpdate(bookmarkField, bookmarkField.Id, position);
    }
        public void Remove(string id)
        {
            _repository.Remove(id);
        }
        /// <summary>
        /// Throws ApplicationException for the first rule broken: a null or empty name, a name
        /// longer than 40 characters (40 passes, 41 fails), or a name that fails the pattern. The
        /// pattern needs a leading ASCII letter followed only by ASCII letters, digits or
        /// underscores, so "Total_2" passes while "2Total", "my name" and "é" fail. On success the
        /// method returns without any effect.
        /// </summary>
        public void ValidateBookmarkName(string bookmarkName)
        {
            if (bookmarkName == null || bookmarkName.Length < 1)
            {
                throw new ApplicationException("Name is required");
            }
            else if (bookmarkName.Length > 40)
            {
                throw new ApplicationException("Name length must not be longer than 40 characters");
            }
            else
            {
                var regex = new Regex(@"^[a-zA-Z]+[a-zA-Z0-9_]*$");

                if (!regex.IsMatch(bookmarkName))
                {
                    throw new ApplicationException("Name must begin with a letter, and can only contain numbers, letters, or the underscore character — no spaces");
                }
            }           
        }
    }
}
