/*
 * Exercises the Vault client's request types against the data service of the user signed in
 * through StandInSignIn. The tests add, read, list, check, modify and retag files, and cover the
 * failures for conflicts, missing files, no sign-in and deletes. Every test except the signed-out
 * one signs in under a fresh random user name, so files and tags from other tests never show up.
 * Dispose signs out after each test. The collection attribute makes xUnit run these tests one
 * after another with any other test in the "signed-in user" collection.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using BelreVo.Interop.BelreVoUserInfo;
using Xunit;

namespace Vault.Tests
{
    /// <summary>
    /// The Vault client's requests to the stand-in data service, which keeps each signed-in user's
    /// Vault for the process: every test signs in as a user of its own.
    /// </summary>
    [Collection("signed-in user")]
    public class ClientTests : IDisposable
    {
        private readonly Client _client = new Client();

        public void Dispose()
        {
            StandInSignIn.SignOut();
        }

        private static void SignInAsNewUser()
        {
            // Eight hex characters of a new GUID make the user name unique for each test.
            StandInSignIn.SignIn("vault" + Guid.NewGuid().ToString("N").Substring(0, 8), "123456");
        }

        private static Utils.GetMetadataResult Metadata(string title, string tag)
        {
            // Every metadata object built here has the same content type and timestamp; only the
            // title and the single tag vary, and an empty tag string is still put in the list.
            return new Utils.GetMetadataResult { Title = title, ContentType = "application/pdf", Timestamp = 1700000000, Tags = new List<string> { tag } };
        }

        [Fact]
        public void AFileAddedWithATagIsReadBackWithItsMetadata()
        {
            SignInAsNewUser();
            // With true, SetTag creates the tag and returns a non-empty id; asking again for the
            // same name with false finds it and returns that same id.
            var tag = _client.SetTag("Script Builder 2", true, "#000000");
            Assert.NotEqual(string.Empty, tag);
            Assert.Equal(tag, _client.SetTag("Script Builder 2", false));

            var added = _client.SendRequest(new AddRequest(Metadata("Report", tag), Encoding.UTF8.GetBytes("PDF bytes")));
            Assert.True(added.Success);
            // A file's resource path is "files/" followed by its title.
            Assert.Equal("files/Report", added.AddModifyResult);

            var read = _client.SendRequest(new GetRequest("Report", false));
            Assert.Equal("PDF bytes", Encoding.UTF8.GetString((byte[])read.GetResult.Data));
            Assert.Equal("application/pdf", read.GetResult.ContentType);
            // Size counts bytes: "PDF bytes" is nine UTF-8 bytes.
            Assert.Equal(9, read.GetResult.Size);

            var metadata = _client.SendRequest(new GetMetadataRequest("files/Report")).GetMetadataResult.Single();
            Assert.Equal("Report", metadata.Title);
            Assert.Equal(new[] { tag }, metadata.Tags);
            Assert.Equal(1700000000, metadata.Timestamp);

            Assert.True(_client.SendRequest(new ExistsRequest("files/Report")).Exists);
            Assert.False(_client.SendRequest(new ExistsRequest("files/Other")).Exists);
            Assert.Equal(new[] { "files/Report" }, _client.SendRequest(new ListRequest()).GetMetadataResult.Select(m => m.Resource));
        }

        [Fact]
        public void AnUnknownTagIsNotAddedUnlessAsked()
        {
            SignInAsNewUser();
            // With false, an unknown tag gives an empty string and is not created, so the tag list
            // stays empty.
            Assert.Equal(string.Empty, _client.SetTag("Missing", false));
            Assert.Empty(_client.SendRequest(new GetTagsRequest()).GetTagsResult);
        }

        [Fact]
        public void AnExistingFileIsReplacedOnlyWhenOverwriting()
        {
            SignInAsNewUser();
            _client.SendRequest(new AddRequest(Metadata("Notes", ""), Encoding.UTF8.GetBytes("one")));

            var again = _client.SendRequest(new AddRequest(Metadata("Notes", ""), Encoding.UTF8.GetBytes("two")));
            Assert.False(again.Success);
            // A second add with the same title fails with 409 unless OverwriteIfExists is set.
            Assert.Equal(409, again.ErrorCode);

            var overwrite = new AddRequest(Metadata("Notes", ""), Encoding.UTF8.GetBytes("two")) { OverwriteIfExists = true };
            Assert.True(_client.SendRequest(overwrite).Success);
            Assert.Equal("two", Encoding.UTF8.GetString((byte[])_client.SendRequest(new GetRequest("Notes", false)).GetResult.Data));
        }

        [Fact]
        public void AMissingFileIsModifiedOnlyWhenCreating()
        {
            SignInAsNewUser();
            var metadata = Metadata("Draft", "");
            // The modify request names the file through Resource, set here to the bare title. It
            // fails with 404 until CreateIfNotExists is set, and the created file is then found
            // under files/Draft.
            metadata.Resource = "Draft";
            Assert.Equal(404, _client.SendRequest(new ModifyRequest(metadata, Encoding.UTF8.GetBytes("text"))).ErrorCode);

            var create = new ModifyRequest(metadata, Encoding.UTF8.GetBytes("text")) { CreateIfNotExists = true };
            Assert.True(_client.SendRequest(create).Success);
            Assert.True(_client.SendRequest(new ExistsRequest("files/Draft")).Exists);
        }

        [Fact]
        public void SetMetadataChangesTheStoredTitleAndTags()
        {
            SignInAsNewUser();
            _client.SendRequest(new AddRequest(Metadata("Memo", ""), Encoding.UTF8.GetBytes("m")));

            var changed = _client.SendRequest(new SetMetadata(new Utils.SetMetadataArgs { Resource = "files/Memo", Title = "Memo v2", Tags = new List<string> { "t1" } }));
            Assert.True(changed.Success);

            var metadata = _client.SendRequest(new GetMetadataRequest("files/Memo")).GetMetadataResult.Single();
            Assert.Equal("Memo v2", metadata.Title);
            Assert.Equal(new[] { "t1" }, metadata.Tags);
        }

        [Fact]
        public void SignedOutRequestsFailAndTagLookupThrows()
        {
            // When no user is signed in, requests get a 401 response, while SetTag throws a
            // Vault.Exception.
            StandInSignIn.SignOut();
            var response = _client.SendRequest(new GetRequest("Report", false));
            Assert.False(response.Success);
            Assert.Equal(401, response.ErrorCode);

            var error = Assert.Throws<Vault.Exception>(() => _client.SetTag("Script Builder 2", true));
            Assert.Equal(Status.UNKNOWN, error.m_eStatus);
        }

        [Fact]
        public void DeleteRequestsAreRefusedBeforeSending()
        {
            SignInAsNewUser();
            // A delete throws before any response comes back: a WebException wrapping a
            // Vault.Exception with FATAL status.
            var error = Assert.Throws<System.Net.WebException>(() => _client.SendRequest(new DeleteRequest("Report", false)));
            Assert.Equal(Status.FATAL, ((Vault.Exception)error.InnerException).m_eStatus);
        }
    }
}
