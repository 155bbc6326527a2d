/*
 * Checks the defaults and bounds of the extraction filters. A filter left unset means everything
 * is included. Giving one child filter makes its siblings opt-in, while an explicit Include =
 * false excludes only that part. Slide and cell ranges take zero-based indices with the total
 * count as the last argument, and a missing end bound reaches the last slide, row or column.
 */
using System;
using BelreVo.OfficeExtractor.PowerPoint.Core.Filtering;
using BelreVo.OfficeExtractor.PowerPoint.Core.Filtering.Enums;
using Xunit;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.Tests
{
    /// <summary>The rules that decide which parts of a presentation an extraction reads.</summary>
    public class FilteringTests
    {
        [Fact]
        public void Sections_AllByDefault_OnlyTheGivenOnesOnceOneIsGiven_NeverAnExcludedOne()
        {
            var none = new ExtractorFilterOptions();
            // With no section filter given, all four sections are extracted.
            Assert.True(none.ShouldExtractSlides && none.ShouldExtractDesigns && none.ShouldExtractNotesMaster && none.ShouldExtractPresentation);

            // Giving only a slides filter makes the other sections opt-in, so they are excluded.
            var slidesOnly = new ExtractorFilterOptions { SlidesFilter = new SlidesFilterOptions() };
            Assert.True(slidesOnly.ShouldExtractSlides);
            Assert.False(slidesOnly.ShouldExtractDesigns);
            Assert.False(slidesOnly.ShouldExtractPresentation);

            // An excluded slides filter does not make the other sections opt-in, so designs are
            // still extracted.
            var noSlides = new ExtractorFilterOptions { SlidesFilter = new SlidesFilterOptions { Include = false } };
            Assert.False(noSlides.ShouldExtractSlides);
            Assert.True(noSlides.ShouldExtractDesigns);
        }

        [Fact]
        public void PresentationProperties_SwitchedOffWhole_OptInOnceAChildIsSet_OptOutOtherwise()
        {
            // Include = false on the whole presentation filter wins over a child filter that
            // includes.
            var off = new PresentationFilterOptions { Include = false, Tags = new BasicFilterOptions { Include = true } };
            Assert.False(off.ShouldExtract(PresentationPropertyFilterType.Tags));

            var tagsOnly = new PresentationFilterOptions { Tags = new BasicFilterOptions() };
            Assert.True(tagsOnly.ShouldExtract(PresentationPropertyFilterType.Tags));
            Assert.False(tagsOnly.ShouldExtract(PresentationPropertyFilterType.PageSetup));

            // When the only child given is an exclusion, the other properties are still extracted.
            var noPageSetup = new PresentationFilterOptions { PageSetup = new BasicFilterOptions { Include = false } };
            Assert.False(noPageSetup.ShouldExtract(PresentationPropertyFilterType.PageSetup));
            Assert.True(noPageSetup.ShouldExtract(PresentationPropertyFilterType.Sections));
        }

        [Fact]
        public void SlideRange_ChecksItsBounds_RunsOpenRangesToTheLastSlide_MatchesIdsOnlyById()
        {
            // A negative start, an end below the start and an empty slide ID each throw
            // ArgumentException.
            Assert.Throws<ArgumentException>(() => SlideRange.FromIndexRange(-1));
            Assert.Throws<ArgumentException>(() => SlideRange.FromIndexRange(3, 2));
            Assert.Throws<ArgumentException>(() => SlideRange.FromSlideId(""));

            // An open range from index 1 over 4 slides covers indices 1 to 3, so index 4 is
            // outside it.
            var fromSecond = SlideRange.FromIndexRange(1);
            Assert.True(fromSecond.IsUnbounded);
            Assert.False(fromSecond.ContainsIndex(0, 4));
            Assert.True(fromSecond.ContainsIndex(3, 4));
            Assert.False(fromSecond.ContainsIndex(4, 4));

            var single = SlideRange.FromIndexRange(2, 2);
            Assert.True(single.ContainsIndex(2, 10));
            Assert.False(single.ContainsIndex(3, 10));

            // A range built from an ID matches no index, and an index range matches no ID.
            var byId = SlideRange.FromSlideId("257");
            Assert.False(byId.ContainsIndex(0, 4));
            Assert.True(byId.HasSlideId("257"));
            Assert.False(fromSecond.HasSlideId("257"));
        }

        [Fact]
        public void CellRange_MissingBoundsReachTheTableEdges()
        {
            // ContainsCell takes row, column, row count and column count. Starting at row 1 with 3
            // rows and 2 columns, cell (2,1) is inside and column 2 is past the edge.
            var rowsFromSecond = new CellRangeFilter { StartRowIndex = 1 };
            Assert.False(rowsFromSecond.ContainsCell(0, 0, 3, 2));
            Assert.True(rowsFromSecond.ContainsCell(2, 1, 3, 2));
            Assert.False(rowsFromSecond.ContainsCell(2, 2, 3, 2));

            // When only end column 0 is given, every row of column 0 is included and column 1 is
            // not.
            var firstColumn = new CellRangeFilter { EndColumnIndex = 0 };
            Assert.True(firstColumn.ContainsCell(2, 0, 3, 2));
            Assert.False(firstColumn.ContainsCell(0, 1, 3, 2));
        }
    }
}
