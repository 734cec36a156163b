/*
 * Describes document fields and resolves their values. AlbeRel holds a field's data type, format,
 * sample data, schema and path. ValueFromMatter returns placeholder data when the path begins with
 * apiTables. For any other path it evaluates the path through CalcService and applies Op.
 * CalcService picks a local or remote calculation service, builds a session context from the
 * TalveRexumentInfo and awaits EvaluatePath.
 */
using ElriZa.Services.Contracts;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Schema;
using ElriZa.Content.Contracts.Models;
using System;
using System.Threading.Tasks;
using Newtonsoft.Json;
using ElriZa.Services;
using ElriZa.Services.DI;
using ElriZa.Services.Extensions;

namespace ElriZa.Robin.Common.FieldInfoList
{
    public abstract class AlbeRelBase
    {
        public string id { get; set; }
        public string dataType { get; set; } = string.Empty;
        public string docName { get; set; }

        public string name { get; set; }

        public bool hidden { get; set; }
    }

    public class PlaceholderField : AlbeRelBase
    {
        public string PlaceHolderText { get; set; }
        public bool Singleton { get; set; }
    }

    public class AlbeRel : AlbeRelBase
    {
        public string format { get; set; } = string.Empty;

        public string propertyName { get; set; } = string.Empty;

        public JArray sampleData { get; set; }

        public string jsPath { get; set; }

        public JSchema fieldSchema { get; set; }

        public LeapValueOps Op { get; set; }

        /// <summary>
        /// Example: jsPath "apiTables.rows" with sampleData ["abc"] returns "abc". With null or
        /// empty sampleData, DummyData builds a value from dataType, format and fieldSchema. Any
        /// other path waits on the task's Result, then the value is transformed by Op.
        /// </summary>
        public string ValueFromMatter(TalveRexumentInfo talveRexumentInfo)
        {
            if (ReturnDummyData())
            {
                if (sampleData != null && sampleData.Count > 0)
                {
                    return sampleData[0].Value<string>();
                }


                return Services.DummyData.GetDummyData(this.dataType, this.format, fieldSchema);
            }
            var value = CalcService.GetJSValue(talveRexumentInfo, jsPath).Result;
            return Content.Models.LeapValue.PerformOperation(value, Op);
        }

        protected bool ReturnDummyData()
        {
            return IsApiTableField();
        }

        /// <summary>
        /// Matches by prefix only and is case-sensitive, so a null, empty or blank path is never an
        /// API table field.
        /// </summary>
        public bool IsApiTableField()
        {
            if (!string.IsNullOrWhiteSpace(jsPath)
                && jsPath.StartsWith("apiTables")
                )
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// MemberwiseClone makes a shallow copy, so the child shares the sampleData and fieldSchema
        /// objects with this field and differs only in jsPath. For example, "order" with key
        /// "total" becomes "order.total".
        /// </summary>
        public AlbeRel GetChild(string key)
        {
            var child = this.MemberwiseClone() as AlbeRel;
            child.jsPath += "." + key;
            return child;
        }

        public bool HasSchema()
        {
            return fieldSchema != null;
        }
    }

    public class CalcService
    {
        public static async Task<string> GetJSValue(TalveRexumentInfo talverexumentInfo, string path)
        {
            var globalProp = new JObject();

            var localCalcService = ServiceLocator.Resolve<LocalCalcServiceFactory>();
            // UseRenraRiaServices picks direct local calculation; otherwise the path is
            // evaluated over remote HTTP.
            var calcService = localCalcService.Resolve(talverexumentInfo.UseRenraRiaServices ? Services.Contracts.Enums.CommunicationServiceType.DirectLocalCalc : Services.Contracts.Enums.CommunicationServiceType.RemoteHttp);

            var context = SessionContextUtil.GetSessionContext(talverexumentInfo.SessionId, talverexumentInfo.DefaultTableId, talverexumentInfo.DefaultTableOrder, null);
            var res = await calcService.EvaluatePath(talverexumentInfo.Token, path, context, globalProp);
            return res;
        }
    }
}
