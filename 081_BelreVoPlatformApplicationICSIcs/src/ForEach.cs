/*
 * Wraps a for-each element that names a loop variable and a list and carries a prefetch block with
 * a symbol and a formula. The symbol and formula accessors read and write inside that block
 * directly. The element must therefore already contain PreFetch with its Fql, Symbol and Formula
 * parts before these accessors are used.
 */
using System.Xml;

using BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
    public class ForEach : IcsObject<ForEachElement>
    {
        public string Var
        {
            get
            {
                return this.XmlElement.Var;
            }
            set
            {
                this.XmlElement.Var = value;
            }
        }

        public string List
        {
            get
            {
                return this.XmlElement.List;
            }
            set
            {
                this.XmlElement.List = value;
            }
        }

        public string Symbol
        {
            get
            {
                // Unlike AlvatecProperty, these accessors assume the prefetch element is present
                // and throw a NullReferenceException when it is missing.
                return this.XmlElement.PreFetch.Fql.Symbol.Var.Value;
            }
            set
            {
                // As in AlvatecProperty, the symbol is written as both the variable's value and
                // its id.
                this.XmlElement.PreFetch.Fql.Symbol.Var.Value = value;
                this.XmlElement.PreFetch.Fql.Symbol.Var.Id = value;
            }
        }

        public string Formula
        {
            get
            {
                return this.RawFormula.InnerText;
            }
            set
            {
                // The text is placed in a standalone <formula> element, so reading Formula back
                // through InnerText returns the same text.
                XmlDocument document = new XmlDocument();
                XmlElement formula = document.CreateElement("formula");
                formula.AppendChild(document.CreateTextNode(value));
                document.AppendChild(formula);

                this.RawFormula = document.DocumentElement;
            }
        }

        public XmlElement RawFormula
        {
            get
            {
                // Formula reads the text of whatever element is stored here, so an element set
                // directly through RawFormula also defines Formula.
                return this.XmlElement.PreFetch.Fql.Formula.Content;
            }
            set
            {
                this.XmlElement.PreFetch.Fql.Formula.Content = value;
            }
        }

        internal ForEach(ForEachElement XmlElement)
            : base(XmlElement)
        {
        }

        public ForEach()
            : this(new ForEachElement())
        {
        }
    }
}
