using System.Runtime.CompilerServices;

// The string converters (IStringConverter and its StringTo* classes) are shared with the XML
// helpers of BrataNia.Common (048) and BrataNia.Contracts (024).
[assembly: InternalsVisibleTo("BrataNia.Common")]
[assembly: InternalsVisibleTo("BrataNia.Contracts")]
