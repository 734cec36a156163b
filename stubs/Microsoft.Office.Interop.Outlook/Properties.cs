// Stand-in for the Outlook interop assembly: assembly settings.
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("LEAPRedemption")]
