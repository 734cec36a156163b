/*
 * Caller's start index and row count, copied into Context by the module's map.
 */
using ElriZa.Robin.PrismCommon;

namespace ElriZa.Robin.TableFieldProperties
{
    public class TableFieldPropertiesInput : WindowInputBase, IContext
    {
      public int StartIndex { get; set; }
      public int NumRows { get; set; }
    }

}
