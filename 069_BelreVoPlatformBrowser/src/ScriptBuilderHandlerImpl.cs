/*
 * Runs script-builder actions by calling JavaScript event handlers. Each of the four public
 * methods looks up its own event name in the PromisesControllerScriptBuilderEvents namespace of
 * the shared registry. It then passes that function to one helper, which calls it with the ticker
 * and output file and reports the outcome through the info's ScriptCallback.
 */
using BelreVo.Interop.Browser;
using BelreVo.Platform.ApplicationInterface.Scripting;
using BelreVo.Platform.Browser.JavascriptRegistration;

namespace BelreVo.Platform.Browser
{
    public class ScriptBuilderHandlerImpl : ScriptBuilderHandler
    {
        private readonly JSEventCallbackRegistry jsEventRegistry;

        public ScriptBuilderHandlerImpl(JSEventCallbackRegistry jsEventRegistry)
        {
            this.jsEventRegistry = jsEventRegistry;
        }

        public void ExecuteScriptPDFAction(ScriptBuilderInfo scriptInfo)
        {
            var scriptBuilderFunction = this.jsEventRegistry.Get(
                JSEventNames.OnScriptPDF,
                JSNamespace.PromisesControllerScriptBuilderEvents
            );

            ExecuteScriptActionHelper(scriptBuilderFunction, scriptInfo);
        }

        public void ExecuteScriptPrintAction(ScriptBuilderInfo scriptInfo)
        {
            var scriptBuilderFunction = this.jsEventRegistry.Get(
                JSEventNames.OnScriptPrint,
                JSNamespace.PromisesControllerScriptBuilderEvents
            );

            ExecuteScriptActionHelper(scriptBuilderFunction, scriptInfo);
        }

        public void ExecuteScriptSpreadSheetAction(ScriptBuilderInfo scriptInfo)
        {
            var scriptBuilderFunction = this.jsEventRegistry.Get(
                JSEventNames.OnScriptSpreadSheet,
                JSNamespace.PromisesControllerScriptBuilderEvents
            );

            ExecuteScriptActionHelper(scriptBuilderFunction, scriptInfo);
        }

        public void ExecuteScriptDocumentAction(ScriptBuilderInfo scriptInfo)
        {
            var scriptBuilderFunction = this.jsEventRegistry.Get(
                JSEventNames.OnScriptDocument,
                JSNamespace.PromisesControllerScriptBuilderEvents
            );

            ExecuteScriptActionHelper(scriptBuilderFunction, scriptInfo);
        }

        private void ExecuteScriptActionHelper(IJavaScriptFunction scriptBuilderFunction, ScriptBuilderInfo scriptInfo)
        {
            // A handler that was never registered comes back null, so the caller gets an error
            // result at once and nothing is executed.
            if (scriptBuilderFunction == null)
            {
                scriptInfo.ScriptCallback(ScriptResult.Error("ScriptBuilder javascript function is not found"));
            }
            else
            {
                // A new callback is made for each call, so its handlers close over this scriptInfo
                // only. Success reports Ok whatever value JavaScript returned.
                ReturnValueCallback returnValueCallback = new ReturnValueCallback();
                returnValueCallback.OnSuccessEvent += delegate (object argument)
                {
                    scriptInfo.ScriptCallback(ScriptResult.Ok);
                };
                // The error text from JavaScript is dropped and replaced by a fixed message.
                returnValueCallback.OnErrorEvent += delegate(string argument)
                {
                    scriptInfo.ScriptCallback(ScriptResult.Error("There was an issue executing JavaScript"));
                };

                // The JavaScript handler receives the ticker first and the output file second.
                scriptBuilderFunction.AsyncExecuteWithReturnValue(
                    new object[] { scriptInfo.Ticker, scriptInfo.OutputFile },
                    returnValueCallback
                );
            }
        }
    }
}
