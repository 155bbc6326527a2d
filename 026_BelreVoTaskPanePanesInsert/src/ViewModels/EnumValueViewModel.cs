/*
 * Wraps an EnumValue model as one choice of an enumerated argument, substituting an empty
 * EnumValue for null so every getter can read the model. Properties read straight through except
 * three: Output also writes back to the model, MasterValue falls back to Display, and IsCustom is
 * a local flag that starts false.
 */
using BelreVo.TaskPane.FuelService.Models;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    public class EnumValueViewModel : ViewModelBase
    {
        private EnumValue _enum;

        public EnumValueViewModel(EnumValue e)
        {
            if (e != null)
            {
                this._enum = e;
            }
            else
            {
                this._enum = new EnumValue();
            }

            this.IsCustom = false;
        }

        public string Display
        {
            get
            {
                return this._enum.Display;
            }
        }

        public string Output
        {
            get
            {
                return this._enum.Output;
            }
            set
            {
                // Writes into the wrapped model instance, so other holders of the same EnumValue
                // see the new output.
                this._enum.Output = value;
            }
        }
        public string VisibleOn
        {
            get
            {
                return this._enum.VisibleOn;
            }
        }
        public string MasterValue
        {
            get
            {
                // Example: MasterValue null or "" with Display "Annual" returns "Annual".
                if (string.IsNullOrEmpty(this._enum.MasterValue))
                {
                    return this._enum.Display;
                }
                return this._enum.MasterValue;
            }
        }
        public bool NoPaste 
        { 
            get 
            { 
                return this._enum.NoPaste;
            }
        }
        public bool IsCustom
        {
            get;
            set;
        }

        public bool IsToolTipAvailable
        {
            get
            {
                // Whitespace-only tooltips count as unavailable, as do null and empty ones.
                return !string.IsNullOrWhiteSpace(this.ToolTip);
            }
        }

        public string ToolTip
        {
            get
            {
                return this._enum.ToolTip;
            }
        }
    }
}
