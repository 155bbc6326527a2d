/*
 * Holds a named, fixed set of comparable values. The input sequence is copied into an array at
 * construction, so later changes to the source don't show, but DataValues hands out that same
 * array.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.Model
{
   public class DataPayload
   {
      private readonly string _name;
      private readonly IComparable[] _dataValues;

      public string Name 
      { 
         get
         {
            return _name;
         }
      }

      public IComparable[] DataValues 
      { 
         get
         {
            return _dataValues;
         }
      }

      public DataPayload(string name, IEnumerable<IComparable> dataValues)
      {
         Contract.Requires(!string.IsNullOrEmpty(name));
         Contract.Requires(dataValues != null);

         _name = name;
         _dataValues = dataValues.ToArray();
      }
   }
}
