/*
 * Groups the scaling values found in DataItemFormat objects by scaling category and turns them
 * into one readable text. AddScalingFromFormat is called once per format to fill the per-category
 * sets, and ScalingMessage then reads those sets, naming only the values 1, 1000, 1000000 and
 * 1000000000.
 */
using System.Collections.Generic;
using System.Linq;
using Microsoft.Office.Interop.Excel;

namespace BelreVo.LEO.CoiHook.CydaDex
{
    public class ScalingInfo
    {
        /// <summary>
        /// Each category maps to a set, so a repeated scaling in the same category is counted once;
        /// values other than the four named ones are stored but never appear in the message.
        /// </summary>
        Dictionary<string, HashSet<float>> _scalingDictionary = new Dictionary<string, HashSet<float>>();

        public void AddScalingFromFormat(DataItemFormat format)
        {
            // Formats with a null or empty category, or with Scaling equal to -1, add nothing.
            if(string.IsNullOrEmpty(format.ScalingCategory) || format.Scaling == -1)
            {
                return;
            }

            if (!_scalingDictionary.ContainsKey(format.ScalingCategory))
            {
                _scalingDictionary.Add(format.ScalingCategory, new HashSet<float>());
            }
            _scalingDictionary[format.ScalingCategory].Add(format.Scaling);
        }       
        
        public string ScalingMessage
        {
            get
            {
                // The message is an empty string when nothing was added, and also when no category
                // holds any of the named values.
                if (_scalingDictionary.Keys.Count() == 0)
                {
                    return "";
                }

                // Each category with at least one named value appends ", <category> in " and then
                // the names in the fixed order Actuals, Thousands, Millions, Billions, joined with
                // ", " and with " and " before the last, so a non-empty message always starts with
                // ", ". For example, Sales with {1000, 1000000} gives ", Sales in Thousands and
                // Millions", and Sales with {1, 1000, 1000000} gives ", Sales in Actuals,
                // Thousands and Millions".
                string message = "";
                foreach(var pair in _scalingDictionary)
                {
                    if (!string.IsNullOrEmpty(pair.Key))
                    {
                        var singleMessageBuilder = new List<string>();

                        if (pair.Value.Contains(1))
                        {
                            singleMessageBuilder.Add("Actuals");
                        }

                        if (pair.Value.Contains(1000))
                        {
                            singleMessageBuilder.Add("Thousands");
                        }

                        if (pair.Value.Contains(1000000))
                        {
                            singleMessageBuilder.Add("Millions");
                        }

                        if (pair.Value.Contains(1000000000))
                        {
                            singleMessageBuilder.Add("Billions");
                        }

                        if (singleMessageBuilder.Count() != 0)
                        {
                            message += ", " + pair.Key + " in ";
                            for (int i = 0; i < singleMessageBuilder.Count; i++)
                            {
                                if (i != 0)
                                {
                                    if (i == singleMessageBuilder.Count - 1)
                                    {
                                        message += " and ";
                                    }
                                    else
                                    {
                                        message += ", ";
                                    }
                                }
                                message += singleMessageBuilder[i];
                            }
                        }
                    }
                }

                return message;
            }
        }
    }
}
