using System;
using System.Linq;
using BelreVo.Platform.Application.ICS.Application.BatchingDialog;
using BelreVo.Platform.Application.ICS.Application.Controls;
using BelreVo.Platform.Application.ICS.Application.InputMasks;
using Xunit;

namespace BelreVo.Platform.Application.ICS.Application.Tests
{
    /// <summary>
    /// The batching dialog's pages: their headers and footers written as the text the batch
    /// prints, and read back from it.
    /// </summary>
    public class BatchingTests
    {
        [Fact]
        public void HeaderAndFooterTextsReadBackAsTheirOptionsAndTheSourceStaysOutOfTheHeader()
        {
            var options = Enum.GetValues(typeof(BatchingHeaderFooterOptions)).Cast<BatchingHeaderFooterOptions>().ToList();

            Assert.Equal("Page &p", BatchingHeaderFooterOptions.PageNumber.GetBatchedString());
            Assert.All(options, option => Assert.Equal(option, option.GetBatchedString().StringToHeaderFooterOpt()));
            Assert.Equal(BatchingHeaderFooterOptions.Blank, "no such text".StringToHeaderFooterOpt());
            Assert.Equal(options.Where(o => o != BatchingHeaderFooterOptions.Source), options.Where(o => o.AvailableForHeader()));
            Assert.True(BatchingHeaderFooterOptions.Source.AvailableForFooter());
        }
    }

    /// <summary>
    /// The settings dialogs' numeric fields and their validation.
    /// </summary>
    public class InputTests
    {
        [Fact]
        public void NumericFieldsTakeOnlyPositiveNumbersOfTheirKind()
        {
            Assert.Equal(string.Empty, new PositiveIntegerMask().Mask("14"));
            Assert.Equal("Value is not an integer", new PositiveIntegerMask().Mask("1.5"));
            Assert.Equal("Value must be an integer greater than 0", new PositiveIntegerMask().Mask("-2"));
            Assert.Equal(string.Empty, new PositiveDoubleMask().Mask("1.5"));
            Assert.Equal("Value is not a floating point number", new PositiveDoubleMask().Mask("abc"));
            Assert.Equal("Value must be positive", new PositiveDoubleMask().Mask("-0.5"));
        }

        [Fact]
        public void TheValidatorGivesEachFieldsErrorAndAllOfThemTogether()
        {
            var validator = new InputValidator();
            var period = "x";
            validator.RegisterValidationField("Period", () => new PositiveIntegerMask().Mask(period));
            validator.RegisterValidationField("Name", () => null);

            Assert.Equal("Value is not an integer", validator["Period"]);
            Assert.Equal("Value is not an integer" + Environment.NewLine, validator.Error);
            Assert.Throws<System.Collections.Generic.KeyNotFoundException>(() => validator["Width"]);

            period = "20";
            Assert.Equal(string.Empty, validator.Error);
        }
    }

    /// <summary>
    /// The chart's comparison benchmarks as the comparison parameter (and the COI component's
    /// references) set them.
    /// </summary>
    public class BenchmarkTests
    {
        [Fact]
        public void AStaticBenchmarkIsCurrentUntilItIsRemoved()
        {
            var benchmark = BenchmarkIdentifier.Static("GLOBEX-US");
            var benchmarks = BenchmarkIdentifierCollection.Empty.WithActive(benchmark);

            Assert.Equal("GLOBEX-US", benchmarks.Current);
            Assert.Equal(new[] { benchmark }, benchmarks.Active);
            Assert.Same(benchmarks, benchmarks.WithActive(benchmark));

            var without = benchmarks.Without(benchmark);
            Assert.Equal(string.Empty, without.Current);
            Assert.Empty(without.All);
        }
    }

    /// <summary>
    /// Identifier sets (IdentifierCollection) written as the identifiers state a chart keeps, and
    /// read back from it.
    /// </summary>
    public class IdentifierTests
    {
        [Fact]
        public void ACollectionWrittenAsStateReadsBackAsItWasAndAnEmptyCurrentIsNotWrittenAsAnIdentifier()
        {
            var ids = new IdentifierCollection("GLOBEX-US", new[] { "ACME-US", "GLOBEX-US" }, new[] { "ACME-US", "INITECH-US", "GLOBEX-US" });
            Assert.Equal(ids, IdentifierCollection.IdentifierStateToCollection(ids.ToIdentifiersState()));

            var noCurrent = new IdentifierCollection("", new[] { "ACME-US", "GLOBEX-US" }, new[] { "ACME-US", "GLOBEX-US" });
            Assert.Equal(new[] { "ACME-US", "GLOBEX-US" }, noCurrent.ToIdentifiersState().ActiveIdentifiers);
        }
    }
}

namespace BelreVo.Platform.Application.ICS.Application.Tests
{
    using BelreVo.Platform.Application.ICS.Application.ToastMessage;
    using BelreVo.Platform.Application.ICS.Core;

    /// <summary>
    /// The messages the shell and the chart show (ToastMessageView): each once, its link runs its
    /// action, its X dismisses it.
    /// </summary>
    public class ToastTests
    {
        [Fact]
        public void AMessageIsShownOnceItsLinkRunsItsActionAndDismissingItRemovesIt()
        {
            var toasts = new ToastMessageManagerViewModel(new ServiceProvider());
            var restored = 0;
            var unsaved = ToastMessageParameters.CreateToastMessageWithActionParams("Tabs with unsaved charts were detected. ", "click here", " to restore them.", () => restored++, "Unsaved tabs");

            toasts.AddToast(unsaved);
            toasts.AddToast(unsaved);
            toasts.AddToast(ToastMessageParameters.CreateToastMessageParams("The chart was refreshed.", "Refresh"));
            var toast = toasts.ToastMessages.First();
            Assert.Equal(2, toasts.ToastMessages.Count);

            toast.LinkAction.Execute(null);
            Assert.Equal(1, restored);

            toast.Visible = false;
            Assert.Equal(new[] { "The chart was refreshed." }, toasts.ToastMessages.Select(t => t.MessageBeforeLink));
        }
    }
}
