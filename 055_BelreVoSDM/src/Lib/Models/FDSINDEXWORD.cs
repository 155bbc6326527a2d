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
    [GeneratedCode("xsd", "2.0.50727.3038"), DesignerCategory("code"), Serializable, DebuggerStepThrough(),
                                             XmlType(AnonymousType = true)]
    public class FDSINDEXWORD
    {
        private string strField;

        private string dataField;

        private FDSINDEXWORDDIdx[] gEOINFOSField;

        /// <summary>
        /// Gets or sets the string.
        /// </summary>
        /// <value>The string.</value>
        [XmlElement(Form = System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string str
        {
            get
            {
                return this.strField;
            }
            set
            {
                this.strField = value;
            }
        }

        /// <summary>
        /// Gets or sets the data.
        /// </summary>
        /// <value>The data.</value>
        [XmlElement(Form = System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string data
        {
            get
            {
                return this.dataField;
            }
            set
            {
                this.dataField = value;
            }
        }

        /// <summary>
        /// Gets or sets the GE OINFOS.
        /// </summary>
        /// <value>The GE OINFOS.</value>
        [XmlArray(Form = System.Xml.Schema.XmlSchemaForm.Unqualified)]
        [XmlArrayItem("DIdx", Form = System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable = false)]
        public FDSINDEXWORDDIdx[] GEOINFOS
        {
            get
            {
                return this.gEOINFOSField;
            }
            set
            {
                this.gEOINFOSField = value;
            }
        }
    }
}
