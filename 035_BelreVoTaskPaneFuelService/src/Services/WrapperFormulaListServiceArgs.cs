/*
 * Formula list arguments plus category and data type; starts from the single-string constructor's
 * defaults, then replaces the insert mode through SetInsertModeEnum.
 */
using BelreVo.TaskPane.FuelService;

namespace BelreVo.TaskPane.FuelService.Services
{
  public class WrapperFormulaListServiceArgs : FormulaListServiceArgs
  {

    public WrapperFormulaListServiceArgs(string searchString, string category, string dataType, InsertModeEnum insertMode) 
      : base(searchString)
    {
      DataType = dataType;
      Category = category;
      SetInsertModeEnum(insertMode);
    }

    public string Category { get; set; }

    public string DataType { get; set; }

  }
}
