/*
 * Holds a field's name, its SytaRen schema and the IAlbeRel it describes; only Schema raises
 * change notification for bindings.
 */
using ElriZa.Content.Models;
using ElriZa.Services.Contracts;
using Prism.Mvvm;

namespace ElriZa.Robin.Common.FieldInfoList
{
    public class FieldInfo : BindableBase
    {
        public string Name { get; set; }

        private SytaRen _schema;
        public SytaRen Schema 
        {
            get
            {
                return _schema;
            }

            set
            {
                SetProperty(ref _schema, value);
            }
        }

        public IAlbeRel FieldObject { get; set; }
    }
}
