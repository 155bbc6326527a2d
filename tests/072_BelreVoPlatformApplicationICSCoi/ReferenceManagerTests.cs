/*
 * Checks the references pane's service against the program's reference manager and the director.
 * The constructor adds two named references to a new manager, and the second names the first as
 * its value; Dispose deletes both, so every test starts from the same pair. RecordingDirector
 * keeps only the action ID of each event posted to it, which lets a test see what opening the
 * editor sends. The assembly attribute turns off parallel runs, so the tests run one after
 * another.
 */
using System.Collections.Generic;
using System.Linq;
using BelreVo.Interop.apwReferenceManager;
using BelreVo.Interop.CoiDirector;
using BelreVo.Platform.Application.ICS.Coi.Referencing;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace BelreVo.Platform.Application.ICS.Coi.Tests
{
    /// <summary>
    /// The director as far as the references pane uses it: the events posted to it.
    /// </summary>
    internal class RecordingDirector : ICoiDirectorInternal
    {
        /// <summary>
        /// Action IDs in the order PostCoiEvent received them; the other director members return
        /// fixed empty values and record nothing.
        /// </summary>
        public readonly List<string> Posted = new List<string>();

        public CoiContext Context => null;

        public void PostCoiEvent(ICoiEvent coiEvent) => Posted.Add(coiEvent.ActionID);

        public bool PostEventIfComponentLoaded(ICoiEvent coiEvent) => false;

        public void SetSetting(string name, object value) { }

        public object GetSetting(string name) => null;

        public int GetActiveWindow() => 0;
    }

    /// <summary>
    /// The chart's references pane reads the document's named references from the program's
    /// reference manager, and opens the manager's editor through the director.
    /// </summary>
    public class ReferenceManagerTests : System.IDisposable
    {
        private readonly RefManagerClass _manager = new RefManagerClass();

        public ReferenceManagerTests()
        {
            // Peer's value is the name of the first reference, so reading Peer tests resolution:
            // its raw value is "Company" and its resolved value is Company's own value.
            _manager.AddReference("Company", "ACME-US", "The company charted");
            _manager.AddReference("Peer", "Company", "Compared with the company");
        }

        public void Dispose()
        {
            // Deletes both references by name, undoing what the constructor added so that the next
            // test's constructor adds them again.
            _manager.DeleteReference("Company");
            _manager.DeleteReference("Peer");
        }

        [Fact]
        public void TheDocumentsReferencesAreReadWithTheirValuesResolvedAndDescriptions()
        {
            var director = new RecordingDirector();
            using (var service = new ReferenceManagerService(director))
            {
                var peer = service.References["Peer"];
                // The names are sorted before the comparison, so the check holds whatever order
                // the collection lists them in.
                Assert.Equal(new[] { "Company", "Peer" }, service.References.ReferenceNames.OrderBy(n => n));
                Assert.Equal("Company", peer.RawValue);
                Assert.Equal("ACME-US", peer.ResolvedValue);
                Assert.Equal("Compared with the company", peer.Description);

                // The editor opens through the director: exactly one event is posted, carrying the
                // editor's action ID.
                service.LaunchEditor();
                Assert.Equal(new[] { "Widgets.ReferenceManager" }, director.Posted);
            }
        }

        [Fact]
        public void ReferenceListsAreEqualOnlyWithTheSameNamesAndValues()
        {
            var value = new DocumentReferenceValue("ACME-US", "ACME-US", "The company charted");
            var list = new DocumentReferenceCollection(new Dictionary<string, DocumentReferenceValue> { ["Company"] = value });

            // Equality goes by content: a separately built value with the same three strings
            // compares equal. Changing only the key or only the values makes the lists differ, and
            // so does comparing with the empty list.
            Assert.Equal(list, new DocumentReferenceCollection(new Dictionary<string, DocumentReferenceValue> { ["Company"] = new DocumentReferenceValue("ACME-US", "ACME-US", "The company charted") }));
            Assert.NotEqual(list, new DocumentReferenceCollection(new Dictionary<string, DocumentReferenceValue> { ["Peer"] = value }));
            Assert.NotEqual(list, new DocumentReferenceCollection(new Dictionary<string, DocumentReferenceValue> { ["Company"] = new DocumentReferenceValue("GLOBEX-US", "GLOBEX-US", "The company charted") }));
            Assert.NotEqual(list, DocumentReferenceCollection.Empty);
        }
    }
}
