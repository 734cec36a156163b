using System.ComponentModel;

namespace ElriZa.Content.Contracts.Models
{
    /// <summary>
    /// The value type of a field, function or parameter. The second line holds the other names the parts use for
    /// the same types; each carries the canonical name as its description.
    /// </summary>
    public enum DataType
    {
        Number, Boolean, String, Text, Table, Array, Image, Date, List,
        [Description("Boolean")] Bool = Boolean, [Description("Boolean")] TrueFalse = Boolean, [Description("Boolean")] True_False = Boolean, [Description("Boolean")] Checkbox = Boolean, [Description("Number")] Whole = Number, [Description("Number")] Integer = Number
    }

    /// <summary>
    /// Where a field or value takes its data from. A JS-path mapping is written as "LEAPJsPath" in tags and
    /// custom XML; JsPath and JSPath are other names for it.
    /// </summary>
    public enum MappingType
    {
        None, Expression, LEAPJsPath, JsTemplateData, TemplateData, LeapTemplateData, Rule, AreaTable, ConstantOption, Information, JavaScript, ManualDraftField, MatterField, SystemField,
        App, AppData, AppList, Application, ArrayItemValue, Ask, CALCULATORFIELDMAPPING, Calc, Calculated, CalculatedArray, CalculatedColumn, Calculation, CalculationParameter, CalculationValue,
        CheckboxQuestion, ContentControl, DIRECT, Default, DependentLeapAsk, Dialog, DirectArray, Field, Free, Function, FunctionID, Functions, Inquiry, JsPathTable, LEAPAsk, LEAPAskCardLink,
        LEAPFunction, LEAPWordAppData, LeapTable, Literal, NoMapping, PropertyJsPath, Question, RawData, Response, Static, Table, TableColumn, TableCustomColumn, TableField, Template, TemplateField,
        Text, Triggering, Undefined, Unknown, Unmapped, UserDefined, Value, WordApp, WordAppData,
        JsPath = LEAPJsPath, JSPath = LEAPJsPath, LEAPJSPath = LEAPJsPath
    }

    /// <summary>
    /// An operation applied to a value before it is shown: an empty test or one digit of a date. Tags store the
    /// short lowercase names; the other names the parts use stand for the same operations.
    /// </summary>
    public enum LeapValueOps
    {
        None, isempty, isnotempty, d1, d2, m1, m2, y1, y2, y3, y4,
        NONE = None, NoOp = None, AsValue = None, GetValue = None, Equals = None, EqualsOp = None,
        IsEmpty = isempty, ValueEmpty = isempty, IsBlank = isempty, NullValue = isempty, IsNotEmpty = isnotempty, ValueNotEmpty = isnotempty, IsNotBlank = isnotempty, NotNullValue = isnotempty,
        DayMSD = d1, DayLSD = d2, MonthMSD = m1, MonthLSD = m2, YearMSD = y1, YearMLSD = y2, YearMMSD = y3, YearLSD = y4
    }
}
