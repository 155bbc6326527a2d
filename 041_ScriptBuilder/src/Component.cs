/*
 * Holds one scriptable component and its readiness flags. Each flag setter rebuilds StatusString,
 * which lists the failing output and document checks or falls back to Path; StateOk counts toward
 * IsOkay but never appears in that text. Identity is the Guid alone: it is created lazily on first
 * read, and Equals and GetHashCode both read it, so comparing or hashing a component fixes its
 * Guid.
 */
using Newtonsoft.Json.Linq;
using System;

namespace ScriptBuilder
{
    public class Component : IEquatable<Component>
    {
        private Guid _backingGuid = Guid.Empty;
        private bool _stateOk;
        private bool _outputOk;
        private bool _documentOk;        

        public bool StateOk
        {
            get { return this._stateOk; }
            set
            {
                this._stateOk = value;
                SetStatusString();
            }
        }

        public bool OutputOk
        {
            get { return this._outputOk; }
            set
            {
                this._outputOk = value;
                SetStatusString();
            }
        }

        public bool DocumentOk
        {
            get { return this._documentOk; }
            set
            {
                this._documentOk = value;
                SetStatusString();
            }
        }

        public bool IsOkay
        {
            get
            {
                return this.OutputOk && this.DocumentOk && this.StateOk;
            }
        }

        public bool RequiresScriptDocument { get; set; }

        public bool IgnoresTickers { get; set; }

        public bool UnableToEdit { get; set; }

        public bool Dirty { get; set; }

        public string Name { get; set; }

        public string Path { get; set; }

        public string ScriptDocument { get; set; }

       
        
        public string StatusString { get; set; }
        
        public string Description { get; set; }

        public Guid Guid
        {
            get
            {
                // Guid.Empty means unassigned, so setting Guid to Empty makes the next read
                // generate a fresh value; changing Guid while the component is a hash set member
                // or dictionary key breaks its lookup.
                if (this._backingGuid == Guid.Empty)
                {
                    this._backingGuid = Guid.NewGuid();
                }

                return this._backingGuid;
            }
            set
            {
                this._backingGuid = value;
            }
        }

        public string GuidString => this.Guid.ToString();
        public JObject CompDef { get; set; }

        public override string ToString()
        {
            return this.Path;
        }
        public override bool Equals(Object obj)
        {
            if (obj == this)
            {
                return true;
            }

            if (obj == null)
            {
                return false;
            }

            // Requires the exact Component type, so an instance of a derived type never equals
            // one.
            if (obj.GetType() != typeof(Component))
            {
                return false;
            }

            return Equals((Component)obj);
        }

        public bool Equals(Component other)
        {
            // The object cast forces a reference comparison.
            if (other == (object)this)
            {
                return true;
            }

            if (other == null)
            {
                return false;
            }

            return other.Guid == this.Guid;
        }

        public override int GetHashCode()
        {
            return this.Guid.GetHashCode();
        }

        /// <summary>
        /// Example: OutputOk false and DocumentOk true give the header plus only the output-type
        /// reason; with both true the text is just Path.
        /// </summary>
        public void SetStatusString()
        {
            if (!this.OutputOk || !this.DocumentOk)
            {
                this.StatusString = "This instruction will not be scripted because:";
                if (!this.OutputOk)
                {
                    this.StatusString += "\n - The component does not support the selected output type.";
                }

                if (!this.DocumentOk)
                {
                    this.StatusString += "\n - The component requires a document to be selected.";
                }
            }
            else
            {
                this.StatusString = this.Path;
            }
        }
    }
}
