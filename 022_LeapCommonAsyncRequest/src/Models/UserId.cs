/*
 * User identifier that rejects Guid.Empty through BaseId.
 */
using System;

namespace Leap.Common.AsyncRequest.Models
{
    public class UserId : BaseId
    {
        public UserId(Guid id) : base(id) { }
    }
}
