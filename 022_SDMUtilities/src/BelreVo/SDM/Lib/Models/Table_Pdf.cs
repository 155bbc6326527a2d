using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Xml.Schema;
using System.Xml.Serialization;

namespace BelreVo.SDM.Lib.Models
{
    [GeneratedCode("xsd", "4.0.30319.1"), Serializable, DebuggerStepThrough, DesignerCategory("code"), XmlType(AnonymousType=true), XmlRoot(Namespace="", IsNullable=false)]
    public class PdfTable
    {
        private object[] itemsField;

        [XmlElement("Block", typeof(Block)),
         XmlElement("Location", typeof(PdfTableLocation), Form=XmlSchemaForm.Unqualified),
         XmlElement("TR", typeof(PdfTableTR), Form=XmlSchemaForm.Unqualified)]
        public object[] Items
        {
            get { return itemsField; }
            set { itemsField = value; }
        }

        public int RowCount
        {
            get {
                if (Items != null) {
                    return Items.Length - 1;
                }

                return 0;
            }
        }

        public int Columncount
        {
            get
            {
                if (RowCount == 0)
                {
                    return 0;
                }

                var maxRows = 0;
                for (var i = 1; i <= RowCount; i++)
                {
                    var tr = Items[i] as PdfTableTR;
                    if (tr != null &&
                        tr.TD != null)
                    {
                        maxRows = tr.TD.Length > maxRows
                                      ? tr.TD.Length
                                      : maxRows;
                    }

                }
                return maxRows;
            }
        }
    }

    [GeneratedCode("xsd", "4.0.30319.1"), Serializable, DebuggerStepThrough, DesignerCategory("code"), XmlType(AnonymousType=true)]
    public class PdfTableLocation
    {
        private Block blockField;
        private string pageField;

        private string rotationField;

        private string tableIndexField;

        [XmlElement(Form=XmlSchemaForm.Unqualified)]
        public string Page
        {
            get { return pageField; }
            set { pageField = value; }
        }

        [XmlElement(Form=XmlSchemaForm.Unqualified)]
        public string Rotation
        {
            get { return rotationField; }
            set { rotationField = value; }
        }

        [XmlElement(Form=XmlSchemaForm.Unqualified)]
        public string TableIndex
        {
            get { return tableIndexField; }
            set { tableIndexField = value; }
        }

        public Block Block
        {
            get { return blockField; }
            set { blockField = value; }
        }
    }

    [GeneratedCode("xsd", "4.0.30319.1"), Serializable, DebuggerStepThrough, DesignerCategory("code"), XmlType(AnonymousType=true)]
    public class PdfTableTR
    {
        private PdfTableTRTD[] tdField;

        [XmlElement("TD", Form=XmlSchemaForm.Unqualified)]
        public PdfTableTRTD[] TD
        {
            get { return tdField; }
            set { tdField = value; }
        }
    }

    [GeneratedCode("xsd", "4.0.30319.1"), Serializable, DebuggerStepThrough, DesignerCategory("code"), XmlType(AnonymousType=true)]
    public class PdfTableTRTD
    {
        private Block blockField;

        private string numericField;

        private string valueField;

        [XmlElement(Form=XmlSchemaForm.Unqualified)]
        public string Numeric
        {
            get { return numericField; }
            set { numericField = value; }
        }

        [XmlElement(Form=XmlSchemaForm.Unqualified)]
        public string Value
        {
            get { return valueField; }
            set { valueField = value; }
        }

        public Block Block
        {
            get { return blockField; }
            set { blockField = value; }
        }
    }
}
