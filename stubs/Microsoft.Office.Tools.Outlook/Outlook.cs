// Stand-in for VSTO's Outlook types (Microsoft.Office.Tools.Outlook): the base of an Outlook add-in and the factory a
// host hands it (the Outlook application the add-in runs in).
using System;

namespace Microsoft.Office.Tools.Outlook
{
    public partial class Factory : Microsoft.Office.Tools.Factory
    {
        public Factory(Microsoft.Office.Interop.Outlook.Application application) : base(application) { }
    }

    public partial class OutlookAddInBase : AddInBase
    {
        protected OutlookAddInBase(Factory factory, IServiceProvider serviceProvider, string primaryCookie, string identifier)
            : base(factory, serviceProvider, primaryCookie, identifier) { }
    }
}
