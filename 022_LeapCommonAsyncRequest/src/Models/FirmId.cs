/*
 * Firm identifier that rejects Guid.Empty through BaseId.
 */
using System;

namespace Leap.Common.AsyncRequest.Models
{
    public class FirmId : BaseId
    {
        public FirmId(Guid id) : base(id) { }
    }
}
