/*
 * Request identifier that rejects Guid.Empty and prints as its Guid text, which the repository
 * uses as the table key.
 */
using System;

namespace Leap.Common.AsyncRequest.Models
{
    public class RequestId : BaseId
    {

        public RequestId(Guid id) : base(id) { }

        public override string ToString()
        {
            return this.Value().ToString();
        }
    }
}
