/*
 * Wraps a list of FieldScheme entries under a Type tag.
 */
using System.Collections.Generic;

public class GetFieldsResponse
{
    public string Type { get; set; }
    public List<FieldScheme> Data { get; set; }
}
