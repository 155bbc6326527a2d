namespace BelreVo.Utilities.Office.DMFactory
{
    /// <summary>
    /// The ProgID and the .NET type name (099's class, in DMXLLibB_NET) differ; only the second is read.
    /// </summary>
    public class XLLibPublicTypeInfo : TypeInfoBase
    {
        public XLLibPublicTypeInfo() : base("DMXLLibB.iXLLibPublic", "GaldaTro.iXLLibPublic", new DMXLLibBAssemblyInfo())
        {
        }
    }
}
