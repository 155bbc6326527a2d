/*
 * Compiles a small C# order API at run time into lib/CTApplicationAPI.dll under a new temporary
 * base folder, then drives WelleliaLoader in the order it needs: load the assembly, start the API,
 * fetch the account mappings and load orders. A second test skips loading and starting, and
 * expects failures to come back through the out parameters.
 */
using System;
using System.CodeDom.Compiler;
using System.IO;
using Microsoft.CSharp;
using OMSAPIs.WelleliaInterop;
using Xunit;

namespace OMSAPIs.WelleliaInterop.Tests
{
    public class WelleliaLoaderTests
    {
        /// <summary>
        /// Stands for the third-party order API that the loader finds in its base folder: its
        /// account query answers two accounts and its order service echoes what it processed.
        /// </summary>
        private const string ApiSource = @"
using System.Collections.Generic;
namespace CT.API
{
    public class API
    {
        public bool DisplayAboutBox = true;
        public string IniFile;
        public DataAPI DataAPI = new DataAPI();
        public OrderAPI OrderAPI = new OrderAPI();
        public void initialise(string iniFile) { IniFile = iniFile; }
    }
    public class Request { public List<object> Commands = new List<object>(); public void add(object command) { Commands.Add(command); } }
    public class Query { public string Sql; }
    public class Response { public object[] Results; public object[] get_Results() { return Results; } }
    public class Row { public Dictionary<string, string> Values; public Dictionary<string, string> convert(string[] fields) { return Values; } }
    public class Rows { public Row[] Items; public int get_Count() { return Items.Length; } public Row get_Item(uint i) { return Items[i]; } }
    public class Result { public Rows Rows; public bool get_Success() { return true; } public Rows get_Rows() { return Rows; } public string[] get_Fields() { return new[] { ""A_ACCID"", ""A_FDSAUDS"" }; } }
    public class DataAPI
    {
        public Request createRequest() { return new Request(); }
        public Query createSQLQueryCommand(int kind, string sql) { return new Query { Sql = sql }; }
        public Response sendRequest(Request request)
        {
            var rows = new Rows { Items = new[] {
                new Row { Values = new Dictionary<string, string> { { ""A_FDSAUDS"", ""AUD1"" }, { ""A_ACCID"", ""ACC1"" } } },
                new Row { Values = new Dictionary<string, string> { { ""A_FDSAUDS"", ""AUD2"" }, { ""A_ACCID"", ""ACC2"" } } } } };
            return new Response { Results = new object[] { new Result { Rows = rows } } };
        }
    }
    public class OrderAPI { public string processOrders3(string xml, bool validate) { if (xml == ""<bad/>"") throw new System.ArgumentException(""not an order list""); return ""<processed validate='"" + validate + ""'>"" + xml + ""</processed>""; } }
}";

        [Fact]
        public void LoadedApi_GivesTheAccountMappingsAndProcessesOrders()
        {
            // The GUID in "N" format (32 hex digits, no hyphens) gives every run its own base
            // folder.
            var baseDir = Path.Combine(Path.GetTempPath(), "Wellelia" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Path.Combine(baseDir, "lib"));
            // The loader is given only the base folder, so the compiled API is placed where the
            // test expects it to look: lib\CTApplicationAPI.dll.
            var options = new CompilerParameters { OutputAssembly = Path.Combine(baseDir, "lib", "CTApplicationAPI.dll") };
            // A compile error fails the test here rather than surfacing later as a load failure.
            Assert.False(new CSharpCodeProvider().CompileAssemblyFromSource(options, ApiSource).Errors.HasErrors);

            var loader = new WelleliaLoader();
            loader.LoadWelleliaAssembly(baseDir);
            loader.StartAPI(baseDir, out var startError);
            loader.FetchMappingIDS(out var ids);
            loader.LoadOrders("<orders/>", out var retXml, out var ordersError);

            Assert.Equal("", startError);
            // The field names come first, in the key order of the dictionary that convert returns
            // (A_FDSAUDS before A_ACCID), not in the order of get_Fields. Each row's values follow
            // in the same order: 2 names plus 2 rows of 2 values gives 6 entries.
            Assert.Equal(new[] { "A_FDSAUDS", "A_ACCID", "AUD1", "ACC1", "AUD2", "ACC2" }, ids);
            // The compiled processOrders3 embeds its validate flag, so this shows the loader
            // passes true.
            Assert.Equal("<processed validate='True'><orders/></processed>", retXml);
            Assert.Equal("", ordersError);

            // The order service's own refusal reaches the caller, not the dynamic call's.
            loader.LoadOrders("<bad/>", out var refusedXml, out var refusal);
            // When the order service throws, the returned XML is expected to be empty.
            Assert.Equal("", refusedXml);
            Assert.Equal("not an order list", refusal);
        }

        [Fact]
        public void WithoutAStartedApi_OrdersReportTheFailureAndNoMappingsAreGiven()
        {
            var loader = new WelleliaLoader();

            loader.LoadOrders("<orders/>", out var retXml, out var errMsg);
            loader.FetchMappingIDS(out var ids);

            // Without a started API, LoadOrders is expected to return empty XML with a non-empty
            // error, and FetchMappingIDS is expected to leave the ids null.
            Assert.Equal("", retXml);
            Assert.NotEqual("", errMsg);
            Assert.Null(ids);
        }
    }
}
