/*
 * Inserts template data fields: plain or checkbox fields, eNote fields and properties, eNote table
 * fields, footnote tables and an active eNote count.
 */
namespace ElriZa.Robin.TemplateData.Services
{
    using ElriZa.Robin.TemplateData.Models;
    using ElriZa.Templates.AppData;
    using System.Threading.Tasks;

    public interface ITemplateDataFieldService
    {
        void InsertField(TemplateItem templateItem, bool insertAsCheckbox, bool isRepeating);

        void InsertEnoteField(ENote eNote, ENoteProperty property);

        void InsertFieldFromEnote(ENote eNote);

        /// <summary>
        /// Returns Task, as does InsertTableFieldFromEnote; these two can be awaited, while the
        /// other members return void.
        /// </summary>
        Task InsertEnoteTableField(TemplateItem templateItem, ENoteProperty property, bool isRepeating);

        Task InsertTableFieldFromEnote(TemplateItem templateItem, bool isRepeating);

        void InsertFootnoteTable(TableValue table);

        void InsertActiveEnoteCount();
    }
}
