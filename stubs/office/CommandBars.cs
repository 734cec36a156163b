// Stand-in for Office's command bars (Microsoft.Office.Core.CommandBars): the old menu bars, which the add-ins only
// query; only the members the parts call.
using System.Collections;
using System.Collections.Generic;

namespace Microsoft.Office.Core
{
    public partial class CommandBars : IEnumerable
    {
        private readonly List<object> _items = new List<object>();
        public int Count => _items.Count;
        public IEnumerator GetEnumerator() => _items.GetEnumerator();
    }
}
