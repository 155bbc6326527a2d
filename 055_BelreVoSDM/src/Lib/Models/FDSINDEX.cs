using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Xml.Serialization;

namespace BelreVo.SDM.Lib.Models
{
    /// <summary>
    /// 
    /// </summary>
    /// <seealso cref="object" />
    [GeneratedCode("xsd", "2.0.50727.3038"), DesignerCategory("code"), XmlRoot(Namespace = "", IsNullable = false),
        Serializable, DebuggerStepThrough(), XmlType(AnonymousType = true)]
    public class FDSINDEX
    {
        private FDSINDEXWORD[] wORDField;

        private string verField;

        private string creationField;

        /// <summary>
        /// Gets or sets the word.
        /// </summary>
        /// <value>The word.</value>
        [XmlElement("WORD", Form = System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public FDSINDEXWORD[] WORD
        {
            get
            {
                return this.wORDField;
            }
            set
            {
                this.wORDField = value;
            }
        }

        /// <summary>
        /// Gets or sets the ver.
        /// </summary>
        /// <value>The ver.</value>
        [XmlAttribute]
        public string Ver
        {
            get
            {
                return this.verField;
            }
            set
            {
                this.verField = value;
            }
        }

        /// <summary>
        /// Gets or sets the creation.
        /// </summary>
        /// <value>The creation.</value>
        [XmlAttribute]
        public string Creation
        {
            get
            {
                return this.creationField;
            }
            set
            {
                this.creationField = value;
            }
        }
    }
}
