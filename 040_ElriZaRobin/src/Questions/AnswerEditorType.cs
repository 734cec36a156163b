/*
 * Kinds of editor an answer can use: text, list, boolean or date.
 */
namespace ElriZa.Robin.Questions
{
    using System;
    using System.Collections.Generic;

    public enum AnswerEditorType
    {
        Text,
        List,
        Boolean,
        Date
    }
}
