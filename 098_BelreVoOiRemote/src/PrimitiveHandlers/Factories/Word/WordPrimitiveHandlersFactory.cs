/*
 * Verifies that the director's context hosts a Word Application and contributes no Word-specific
 * handlers to the combined list.
 */
using BelreVo.Interop.CoiDirector;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using Microsoft.Office.Interop.Word;
using System;
using System.Collections.Generic;

namespace BelreVo.OiRemote.PrimitiveHandlers.Factories.Word
{
    internal class WordPrimitiveHandlersFactory : IOfficePrimitivesHandlersFactory
    {
        /// <summary>
        /// Creates WordPrimitiveHandlersFactory.
        /// </summary>
        /// <param name="coiDirector">CoiDirector instance</param>
        /// <returns>WordPrimitiveHandlersFactory</returns>
        public static IOfficePrimitivesHandlersFactory Create(
            ICoiDirectorInternal coiDirector)
        {
            // The is-check is false for any other application type and for null, so a non-Word
            // context fails here with InvalidOperationException.
            if (!(coiDirector.Context.Application is Application))
            {
                throw new InvalidOperationException(
                    "Failed to create WordPrimitiveHandlersFactory: not in an Word context.");
            }
            return new WordPrimitiveHandlersFactory();
        }

        public IEnumerable<IPrimitiveHandler> CreatePrimitiveHandlers()
        {
            // This array is empty, so the Office part of each joined sequence in
            // PrimitiveHandlersFactory is empty for Word documents.
            return new IPrimitiveHandler[]
            {
            };
        }
    }
}
