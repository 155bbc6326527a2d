namespace BelreVo.Utilities.Office.DMFactory
{
    /// <summary>
    /// Both the ProgID and the .NET type name use the same string.
    /// </summary>
    public class XLLibPublicTypeInfo : TypeInfoBase
    {
        public XLLibPublicTypeInfo() : base("DMXLLibB.iXLLibPublic", "DMXLLibB.iXLLibPublic", new DMXLLibBAssemblyInfo())
        {
        }
    }
}
