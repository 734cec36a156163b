// Stand-in for Office's shared library (assembly office): assembly settings.
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Microsoft.Office.Interop.Word")]
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Microsoft.Office.Interop.Excel")]
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Microsoft.Office.Interop.Outlook")]
