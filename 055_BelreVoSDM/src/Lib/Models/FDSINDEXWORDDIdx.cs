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
    public class FDSINDEXWORDDIdx
    {
        private string foundField;

        private string extDataField;

        private FDSINDEXWORDDIdxDRect dRectField;

        private int pgField;

        private string pField;

        private int rField;

        private string wsField;

        private string weField;

        private string csField;

        private string ceField;

        /// <summary>
        /// Gets or sets the found.
        /// </summary>
        /// <value>The found.</value>
        [XmlElement(Form = System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string Found
        {
            get
            {
                return this.foundField;
            }
            set
            {
                this.foundField = value;
            }
        }

        /// <summary>
        /// Gets or sets the ext data.
        /// </summary>
        /// <value>The ext data.</value>
        [XmlElement(Form = System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string ExtData
        {
            get
            {
                return this.extDataField;
            }
            set
            {
                this.extDataField = value;
            }
        }

        /// <summary>
        /// Gets or sets the d rect.
        /// </summary>
        /// <value>The d rect.</value>
        [XmlElementAttribute(Form = System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public FDSINDEXWORDDIdxDRect DRect
        {
            get
            {
                return this.dRectField;
            }
            set
            {
                this.dRectField = value;
            }
        }

        /// <summary>
        /// Gets or sets the page g.
        /// </summary>
        /// <value>The pg.</value>
        [XmlAttribute]
        public int pg
        {
            get
            {
                return this.pgField;
            }
            set
            {
                this.pgField = value;
            }
        }

        /// <summary>
        /// Gets or sets the p.
        /// </summary>
        /// <value>The p.</value>
        [XmlAttribute]
        public string p
        {
            get
            {
                return this.pField;
            }
            set
            {
                this.pField = value;
            }
        }

        /// <summary>
        /// Gets or sets the r.
        /// </summary>
        /// <value>The r.</value>
        [XmlAttribute]
        public int r
        {
            get
            {
                return this.rField;
            }
            set
            {
                this.rField = value;
            }
        }

        /// <summary>
        /// Gets or sets the ws.
        /// </summary>
        /// <value>The ws.</value>
        [XmlAttribute]
        public string ws
        {
            get
            {
                return this.wsField;
            }
            set
            {
                this.wsField = value;
            }
        }

        /// <summary>
        /// Gets or sets the we.
        /// </summary>
        /// <value>The we.</value>
        [XmlAttribute]
        public string we
        {
            get
            {
                return this.weField;
            }
            set
            {
                this.weField = value;
            }
        }

        /// <summary>
        /// Gets or sets the cs.
        /// </summary>
        /// <value>The cs.</value>
        [XmlAttribute]
        public string cs
        {
            get
            {
                return this.csField;
            }
            set
            {
                this.csField = value;
            }
        }

        /// <summary>
        /// Gets or sets the ce.
        /// </summary>
        /// <value>The ce.</value>
        [XmlAttribute]
        public string ce
        {
            get
            {
                return this.ceField;
            }
            set
            {
                this.ceField = value;
            }
        }
    }
}
