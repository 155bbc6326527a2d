/*
 * A plain list of strings under its own type name, adding no members.
 */
using System.Collections.Generic;
using Newtonsoft.Json;
namespace BelreVo.TaskPane.FuelService.Models
{
	public class FormulaCategory : List<string>
	{
    public FormulaCategory() : base()
    {
    }
	}
}
