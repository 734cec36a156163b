/*
 * Records which sheet event, or a manual call, started a sheet-name change check.
 */
namespace ElriZa.Services
{
    public enum DetectSheetNameChangeCaller
    {
        SheetDeactivate,
        SheetActivate,
        SheetSelectionChange,
        Manual
    }
}
