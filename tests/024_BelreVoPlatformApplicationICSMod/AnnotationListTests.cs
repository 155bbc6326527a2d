/*
 * Feeds the annotation list parser canned server replies keyed by request code and checks one
 * annotation whose attribute and checkbox replies are empty. AnnotationServer fills each request's
 * Response with a one-element list holding the reply for its code, so the parser reads it as a
 * server answer.
 */
using System.Collections.Generic;
using System.Threading;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using Xunit;

namespace BelreVo.Platform.Application.ICS.Model.Tests
{
    /// <summary>
    /// The annotation list read from the chart server's three replies: the annotations, their
    /// attributes and their checkboxes, matched by position.
    /// </summary>
    public class AnnotationListTests
    {
        /// <summary>Answers each annotation call with the reply given for it.</summary>
        private sealed class AnnotationServer : IHistoricalFetcher
        {
            private readonly IDictionary<string, string> _replies;
            public AnnotationServer(IDictionary<string, string> replies) { _replies = replies; }

            public void Execute(FqlGroup fqlRequests, CancellationToken cancellationToken = default)
            {
                foreach (var request in fqlRequests.Requests)
                {
                    // The indexer throws KeyNotFoundException for a code with no reply, so any
                    // request beyond the three listed fails the test.
                    request.Value.Response = new List<object> { _replies[request.Key.RequestCode] };
                }
            }

            public void SetCalendar(string calendar) { }
        }

        [Fact]
        public void AnAnnotationWithoutAttributesOrCheckboxesHasEmptyOnes()
        {
            var server = new AnnotationServer(new Dictionary<string, string>
            {
                ["FDSCHART_ANNOTATION_LIST2"] =
                    "<AvaliableAnnotations><Annotation name=\"earnings\" friendly_name=\"Earnings\" path=\"Events\"/></AvaliableAnnotations>",
                ["FDSCHART_ANNOTATION_ATTRIBUTES2"] = "",
                ["FDSCHART_ANNOTATION_CHECKBOXES2"] = "",
            });

            var list = new AnnotationListParser(server);

            // The name attribute comes back upper-cased, and empty replies give empty collections
            // at the annotation's position rather than missing entries.
            Assert.Equal("EARNINGS", list.toName[0]);
            Assert.Empty(list.getAttributes[0]);
            Assert.Empty(list.getCheckboxes[0]);
            Assert.Empty(list.getDefaultCheckboxes[0]);
        }
    }
}
