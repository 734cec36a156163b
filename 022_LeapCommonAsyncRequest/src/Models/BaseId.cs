/*
 * Base for Guid-backed ids. The constructor throws ArgumentException for Guid.Empty, so every
 * instance holds a non-empty Guid that Value returns.
 */
using System;

namespace Leap.Common.AsyncRequest.Models
{
    public abstract class BaseId
    {
        private readonly Guid _id;

        protected BaseId(Guid id)
        {
            if (id == Guid.Empty)
            {
                throw new ArgumentException("id cannot be empty.");
            }
            _id = id;
        }

        public Guid Value()
        {
            return _id;
        }
    }
}
