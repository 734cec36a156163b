/*
 * MediatR request listing changed fields, answered with a string; the constructor stores the given
 * list reference, null included.
 */
using System;
using System.Collections.Generic;
using MediatR;

namespace ElriZa.Services.Communication
{
    public class UpdateFieldsRequest : IRequest<String>
    {
        public List<string> ChangedFields { get; set; }

        public UpdateFieldsRequest(List<string> changedFields)
        {
            ChangedFields = changedFields;
        }
    }
}
