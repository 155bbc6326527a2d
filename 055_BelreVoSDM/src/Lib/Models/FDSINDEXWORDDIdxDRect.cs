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
    public class FDSINDEXWORDDIdxDRect
    {
        private int tField;

        private int lField;

        private int bField;

        private int rField;

        /// <summary>
        /// Gets or sets the t.
        /// </summary>
        /// <value>The t.</value>
        [XmlAttribute]
        public int t
        {
            get
            {
                return this.tField;
            }
            set
            {
                this.tField = value;
            }
        }

        /// <summary>
        /// Gets or sets the l.
        /// </summary>
        /// <value>The l.</value>
        [XmlAttribute]
        public int l
        {
            get
            {
                return this.lField;
            }
            set
            {
                this.lField = value;
            }
        }

        /// <summary>
        /// Gets or sets the b.
        /// </summary>
        /// <value>The b.</value>
        [XmlAttribute]
        public int b
        {
            get
            {
                return this.bField;
            }
            set
            {
                this.bField = value;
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
    }
}
