using ElriZa.Content.SelriTixter;
using System;
using System.Collections;
using ElriZa.JS.Contracts.Models;
using System.Collections.Generic;
using System.ComponentModel;
using ValbeLio.Api.Model;

namespace ElriZa.Content.Models
{
    /// <summary>A document entity kept in a custom XML part under its id.</summary>
    public interface ILeapEntity
    {
        string Id { get; set; }
    }

    /// <summary>Compares the values (not the identity) of two entities, to find the changed ones.</summary>
    public interface IValueEquatable<T>
    {
        bool ValueEquals(T other);
    }

    /// <summary>An entity that reads matter data by JS path.</summary>
    public interface IJsPathSource
    {
        IList<string> GetJsPaths();
    }

    /// <summary>An entity that reads template (app) data by path.</summary>
    public interface ITemplateDataSource
    {
        IList<string> GetPaths();
    }

    /// <summary>An entity whose value depends on other values.</summary>
    public interface ILeapValueSource
    {
        IList<LeapValue> GetLeapValues();
    }

    /// <summary>A document field that shows a value taken from the content values.</summary>
    public interface IField
    {
        string Id { get; set; }
        string TypeName { get; set; }
        void SetValue(ISelriTixter fieldFormatter, ContentValues values, string currencySymbol);
    }

    /// <summary>A question or function: a value computed from its dependencies.</summary>
    public interface IValueSource
    {
        string Id { get; set; }
        string Name { get; set; }
        string TypeName { get; set; }
        string Value { get; set; }
        bool Resolved { get; set; }
        IList<string> Dependencies { get; set; }
        void GetDependencies(bool includeTemplateData = false);
        bool HasUnresolvedDependencies(Dictionary<string, IValueSource> ValueSources);
        bool Evaluate(ContentValues values, IValueProvider ScriptRunner, ISelriTixter fieldFormatter, IContext context, string token, string totp, string currencySymbol, bool isNew = false);
    }

    /// <summary>
    /// Base of the XML list wrappers: a collection that passes every call on to the collection it wraps, given
    /// directly or by a getter that is asked each time (so the wrapper follows the owner's current collection).
    /// </summary>
    public abstract class CollectionWrapper<T> : ICollection<T>
    {
        private readonly Func<ICollection<T>> _getCollection;

        protected CollectionWrapper(ICollection<T> baseCollection) : this(() => baseCollection) { }

        protected CollectionWrapper(Func<ICollection<T>> getCollection)
        {
            _getCollection = getCollection ?? throw new ArgumentNullException(nameof(getCollection));
        }

        private ICollection<T> Inner => _getCollection();

        public bool IsWrapperFor(ICollection<T> collection) => ReferenceEquals(Inner, collection);
        public int Count => Inner.Count;
        public bool IsReadOnly => Inner.IsReadOnly;
        public void Add(T item) => Inner.Add(item);
        public void Clear() => Inner.Clear();
        public bool Contains(T item) => Inner.Contains(item);
        public void CopyTo(T[] array, int arrayIndex) => Inner.CopyTo(array, arrayIndex);
        public bool Remove(T item) => Inner.Remove(item);
        public IEnumerator<T> GetEnumerator() => Inner.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public enum AskDisplayMode { Enabled, Disabled, Hidden, Hide = Hidden, Visible = Enabled }

    public enum LeapAskUIType
    {
        Unknown, Text, TextArea, Date, Select, MultiSelect, CheckboxList, SingleCheckbox, RadioList, Label, NumbericOnly,
        String = Text, Paragraph = TextArea, Number = NumbericOnly, Dropdown = Select, Checkboxes = CheckboxList, ListView = MultiSelect, Listview = MultiSelect,
        Radios = RadioList, Checkbox = SingleCheckbox, Boolean = SingleCheckbox, YesNo = SingleCheckbox
    }

    public enum LeapAskAnswerType
    {
        SingleValue, List, MultiLine, Object,
        Single = SingleValue, SingleChoice = SingleValue, OptionSingle = SingleValue, MultipleChoice = List, OptionMultiple = List, MultipleAnswer = List
    }

    public enum LeapFunctionModes { None, Advance, Basic, Expression, Advanced = Advance }

    public enum OperandTypes { Field, Literal, Parameter, Value = Literal, LeapFunctionParameterType = Parameter }

    /// <summary>The description is the operator written into the function's code.</summary>
    public enum ComparisonOperators
    {
        [Description("==")] Equals, [Description("!=")] NotEqual, [Description(">")] GreaterThan, [Description(">=")] GreaterThanOrEqual,
        [Description("<")] LessThan, [Description("<=")] LessThanOrEqual, [Description("==")] Equal = Equals
    }

    public enum LogicalOperators { [Description("&&")] And, [Description("||")] Or }

    public enum ColumnAlignment { Unknown, Center, Right }

    public enum LeapBookmarkServiceType { Bookmark, ContentControl, SVC2, Bookmarks = Bookmark }

    /// <summary>What a document is linked to (stored by name in TalveRexumentData).</summary>
    public enum Mode { Matter }

    /// <summary>An action named in lower case by LeapActionConverter.</summary>
    public enum LeapAction { }
}
