using BelreVo.Platform.Application.ICS.Model.FormulaMetadata;
using BelreVo.Platform.Application.ICS.Model.SeriesMathandTransforms;
using Xunit;

namespace BelreVo.Platform.Application.ICS.Model.Tests
{
    /// <summary>
    /// A series formula's metadata: the formula with the series' transformations, and the base
    /// formula that relative mode compares against (the series' relative data, varREL_DATA).
    /// </summary>
    public class FormulaMetadataTests
    {
        [Fact]
        public void AFormulaWithoutTransformationsIsItsOwnRelativeBase()
        {
            const string formula = "P_PRICE(varSD,varED,varFRQ)";
            var dao = new FormulaMetadataDao(new PcSideFormulaMetadataProtocol());

            var metadata = dao.DoFetch(new FormulaDescriptor(new SeriesTransformationsList(), formula));

            Assert.Equal(formula, metadata.FormulaWithTransformations);
            Assert.Equal(formula, metadata.RelativeBaseFormula);
        }
    }
}
