/*
 * Builds FormulaInstanceViewModel objects from a formula definition, loading the definition first
 * when its Loaded flag is false. The synchronous path loads inline, then constructs the instance
 * with the cache and mode and applies search defaults. The asynchronous path does the same at once
 * for a loaded definition; otherwise it loads on a background worker and builds the instance in
 * the completion handler. The result reaches callers only through the work callback, followed by
 * the optional finalWork.
 */
using System;
using System.Linq;
using System.ComponentModel;
using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    /// <summary>
    /// A helper static class that contains methods that create formula instances from a FormulaDefinitionViewModel,
    /// in particular with regard to the processing involved in FQL information caching.
    /// </summary>
    public static class FormulaInstanceFactory
    {
        /// <summary>
        /// Loads an unloaded definition on the calling thread, so this call can block until Load
        /// finishes.
        /// </summary>
        public static FormulaInstanceViewModel CreateFormula(FormulaDefinitionViewModel formulaDefinitionViewModel, ModeBase mode, ArgumentValueCache argumentValueCache, string searchString)
        {
            return CreateFormulaImpl(formulaDefinitionViewModel, argumentValueCache, searchString, mode);
        }

        /// <summary>
        /// Nothing is returned. On the background route, finalWork runs even when loading fails and
        /// work is never called.
        /// </summary>
        public static void CreateFormulaAsync(FormulaDefinitionViewModel formulaDefinitionViewModel, ModeBase mode, ArgumentValueCache argumentValueCache, string searchString, Action<FormulaInstanceViewModel> work, Action finalWork)
        {
            CreateFormulaAsyncImpl(formulaDefinitionViewModel, argumentValueCache, searchString, mode, work, finalWork);
        }

        private static FormulaInstanceViewModel NewFormulaInstance(FormulaDefinitionViewModel loadedFormulaDefinitionViewModel, ArgumentValueCache argumentValueCache, ModeBase mode)
        {
            return new FormulaInstanceViewModel(loadedFormulaDefinitionViewModel, argumentValueCache, mode);
        }

        private static FormulaInstanceViewModel CreateFormulaImpl(FormulaDefinitionViewModel formulaDefinitionViewModel, ArgumentValueCache argumentValueCache, string searchString, ModeBase mode)
        {
            if (!formulaDefinitionViewModel.Loaded)
            {
                formulaDefinitionViewModel.Load();
            }

            FormulaInstanceViewModel newFormulaInstance = NewFormulaInstance(formulaDefinitionViewModel, argumentValueCache, mode);

            // With a null or empty search string, the instance keeps its constructor defaults.
            if (!string.IsNullOrEmpty(searchString))
            {
                newFormulaInstance.SetupSearchDefaults(searchString);
            }

            return newFormulaInstance;
        }

        private static void CreateFormulaAsyncImpl(FormulaDefinitionViewModel formulaDefinitionViewModel, ArgumentValueCache argumentValueCache, string searchString, ModeBase mode, Action<FormulaInstanceViewModel> work, Action finalWork)
        {
            // When the definition is already loaded, there is no thread hop. The instance is built
            // and both callbacks run before this method returns.
            if (formulaDefinitionViewModel.Loaded)
            {
                FormulaInstanceViewModel newFormulaInstance = CreateFormulaImpl(formulaDefinitionViewModel, argumentValueCache, searchString, mode);
                work(newFormulaInstance);
                if (finalWork != null)
                {
                    finalWork();
                }
                return;
            }

            // The formula isn't loaded, so we need to do it on a background thread
            CreateFormulaAsyncImpl(mode, argumentValueCache, searchString, () =>
            {
                // Loaded is checked again on the worker thread, so Load runs only if the
                // definition is still unloaded when the job starts.
                if (!formulaDefinitionViewModel.Loaded)
                {
                    formulaDefinitionViewModel.Load();
                }
                // If Load returns without setting Loaded, this exception surfaces as args.Error in
                // the completion handler, which logs it and skips work.
                if (!formulaDefinitionViewModel.Loaded)
                {
                    throw new ApplicationException("Unable to load formula details");
                }
                return formulaDefinitionViewModel;
            }, work, finalWork);
        }

        private static void CreateFormulaAsyncImpl(ModeBase mode, ArgumentValueCache argumentValueCache, string searchString, Func<FormulaDefinitionViewModel> createFormula, Action<FormulaInstanceViewModel> work, Action finalWork)
        {
            BackgroundWorker worker = new ContextCheckingBackgroundWorker();
            // Exceptions from createFormula are caught by BackgroundWorker and handed to
            // RunWorkerCompleted as args.Error.
            worker.DoWork += (s, args) => { args.Result = createFormula(); };
            worker.RunWorkerCompleted += (s, args) =>
            {
                try
                {
                    // An error, or a result that is not a FormulaDefinitionViewModel, produces no
                    // instance, and work is not called.
                    if (args.Error != null)
                    {
                        TPLogger.Error("Error processing formula selection", args.Error);
                    }
                    else if (args.Result is FormulaDefinitionViewModel)
                    {
                        FormulaInstanceViewModel newFormulaInstance = NewFormulaInstance((FormulaDefinitionViewModel)args.Result, argumentValueCache, mode);
                        if (!string.IsNullOrEmpty(searchString))
                        {
                            newFormulaInstance.SetupSearchDefaults(searchString);
                        }
                        work(newFormulaInstance);
                    }
                }
                catch (Exception e)
                {
                    // Exceptions from building the instance, from SetupSearchDefaults or from the
                    // work callback are logged and swallowed here.
                    TPLogger.Error(e);
                }
                finally
                {
                    // Because this runs in finally, finalWork runs once per background job on both
                    // failure and success.
                    if (finalWork != null)
                    {
                        finalWork();
                    }
                }
            };
            worker.RunWorkerAsync();
        }
    }
}
