/*
 * Represents one field of a leap table and resolves its current value from a matter. The two
 * interface-based GetValueFromMatter overloads take a session context and token from their
 * argument and pass them to the main overload. That overload asks CalcSharedService to evaluate
 * JsPath, falls back to SampleData where needed, then applies Op. GetChild and Copy make shallow
 * clones, and Equals compares a fixed subset of properties.
 */
using ElriZa.Content;
using ElriZa.Content.Contracts.Models;
using ElriZa.Content.Models;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Enums;
using ElriZa.Services.DI;
using ElriZa.Services.Extensions;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;
using ValbeLio.Api;
using ValbeLio.Api.Model;
using Newtonsoft.Json.Linq;
using System;
using System.Xml.Linq;

namespace ElriZa.Services.Models;

public class LocalAlbeRel : IAlbeRel, IEquatable<LocalAlbeRel>
{
    public string Id { get; set; } = null!;

    public string DocName { get; set; } = null!;

    public string Name { get; set; } = null!;

    public bool Hidden { get; set; }

    public string DataType { get; set; } = null!;

    /// <summary>
    /// GetValueFromMatter reads only the first element, as a fallback value.
    /// </summary>
    public JArray SampleData { get; set; } = null!;

    public string JsPath { get; set; } = null!;

    public string Format { get; set; } = string.Empty;

    public string PropertyName { get; set; } = string.Empty;

    public string Type { get; set; } = string.Empty;

    public string SaveTo { get; set; } = string.Empty;

    public Newtonsoft.Json.Schema.JSchema FieldSchema { get; set; } = null!;

    /// <summary>
    /// Applied to the fetched value by LeapValue.PerformOperation as the last step of
    /// GetValueFromMatter.
    /// </summary>
    public LeapValueOps Op { get; set; }

    internal XElement CardTableXML { get; set; } = null!;

    public bool UseDefaultPersonInstance { get; set; }

    public string Description { get; set; } = null!;

    private readonly ILogger _logger = null!;

    public LocalAlbeRel() => _logger = LoggerFactory.Create<LocalAlbeRel>();

    /// <summary>
    /// Gets field's value from the matter.
    /// </summary>
    /// <param name="talveRexumentInfo">The <see ref="ITalveRexumentInfo"/>.</param>
    /// <returns>Value of the field</returns>
    public string GetValueFromMatter(ITalveRexumentInfo talveRexumentInfo)
    {
        return GetValueFromMatter(talveRexumentInfo.GetSessionContext(), talveRexumentInfo.Token, talveRexumentInfo.UseRenraRiaServices, talveRexumentInfo.InvoiceId);
    }

    /// <summary>
    /// Gets field's value from the matter.
    /// </summary>
    /// <param name="leapWorkbookInfo">The <see ref="ILeapWorkbookInfo"/>.</param>
    /// <returns>Value of the field</returns>
    public string GetValueFromMatter(ILeapWorkbookInfo leapWorkbookInfo)
    {
        // Passes no invoice id and turns RenraRia services off, so a workbook never reaches the
        // bulk invoice branch.
        return GetValueFromMatter(leapWorkbookInfo.GetSessionContext(), leapWorkbookInfo.Token, false);
    }

    public string GetValueFromMatter(IContext sessionContext, string token, bool useRenraRiaServices, string invoiceId = null)
    {
        var fieldValueString = string.Empty;
        var hasInvoiceId = !string.IsNullOrWhiteSpace(invoiceId);
        // Both conditions select the first branch. For example, JsPath
        // "apiTables.BulkInvoice.Total" with invoice id "7" takes it, while the same path with no
        // invoice id takes the normal path.
        var isBulkInvoiceTable = this.JsPath.StartsWith("apiTables.BulkInvoice");
        try
        {
            if (hasInvoiceId && isBulkInvoiceTable)
            {
                // Placing this above the legacy line of code since this table uses the leap cloud api which doesnt require a token to 
                // fetch data from the apis.
                fieldValueString = CalcSharedService.GetJSValue(this.JsPath, sessionContext, this.UseDefaultPersonInstance, token, useRenraRiaServices, new JObject()
                {
                    { "invoiceId", invoiceId }
                }).Result;
            }
            else
            {
                //Return dummy values when there is no (valid) matter selected
                if (ReturnDummyData() && SampleData != null && SampleData.Count > 0)
                {
                    // This early return skips both the legalRates fallback and Op, so any api
                    // table field with sample data yields its raw first sample.
                    return SampleData[0].ToString() ;
                }

                fieldValueString = CalcSharedService.GetJSValue(this.JsPath, sessionContext, this.UseDefaultPersonInstance, token, useRenraRiaServices).Result;
            }

            // E.g. In BuildPad, legalRates fields are empty initially. We need to return sample data to get legalRates functions to evaluate
            if (IsLegalRateField() && string.IsNullOrEmpty(fieldValueString) && SampleData != null && SampleData.Count > 0)
            {
                // Applies only when the fetched value is empty, so a real value always takes
                // precedence.
                fieldValueString = SampleData[0].ToString();
            }

            fieldValueString = LeapValue.PerformOperation(fieldValueString, this.Op);
        }
        catch (Exception ex)
        {
            // Errors are logged, not thrown. The caller gets the value reached so far: empty if
            // the fetch failed, unconverted if PerformOperation failed.
            _logger.Error(ex);
        }

        return fieldValueString;
    }

    protected bool ReturnDummyData()
    {
        // True for every field whose JsPath starts with "apiTables", whatever the session context.
        return IsApiTableField();
    }

    public bool IsApiTableField()
    {
        return(JsPath != null && JsPath.StartsWith("apiTables"));
    }

    public bool IsLegalRateField()
    {
        return (JsPath != null && JsPath.StartsWith("legalRates"));
    }

    public LocalAlbeRel GetChild(string key)
    {
        // MemberwiseClone is shallow, so the child shares SampleData, FieldSchema and CardTableXML
        // with its parent; JsPath "matter.client" with key "name" becomes "matter.client.name".
        var child = this.MemberwiseClone() as LocalAlbeRel;
        child!.JsPath = child.JsPath + "." + key;
        return child;
    }

    public bool HasSchema()
    {
        if (this.FieldSchema != null)
        {
            return true;
        }

        return false;
    }

    /// <summary>
    ///  Make a clone of current object
    /// </summary>
    /// <returns></returns>
    public LocalAlbeRel Copy()
    {
        return this.MemberwiseClone() as LocalAlbeRel;
    }

    /// <summary>
    /// Compares only Id, DocName, Name, Hidden, DataType, SaveTo, Type and
    /// UseDefaultPersonInstance, so two fields that differ only in JsPath, Format, PropertyName, Op
    /// or Description count as equal.
    /// </summary>
    public bool Equals(LocalAlbeRel other)
    {
        if (this.Id.Equals(other.Id) && 
            this.DocName.Equals(other.DocName) && 
            this.Name.Equals(other.Name) && 
            this.Hidden.Equals(other.Hidden) && 
            this.DataType.Equals(other.DataType) && 
            this.SaveTo.Equals(other.SaveTo) && 
            this.Type.Equals(other.Type) && 
            this.UseDefaultPersonInstance.Equals(other.UseDefaultPersonInstance))
        {
            return true;
        }

        return false;
    }
}
