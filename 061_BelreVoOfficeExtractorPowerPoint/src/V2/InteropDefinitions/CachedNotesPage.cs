/*
 * Wraps the Slide object that represents a notes page and exposes its shapes as a list built once
 * through NotesPageDefinition. The first read of Shapes walks the collection, skips null children
 * and caches the result. A failure leaves the list null and is not retried.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using OPPT = Microsoft.Office.Interop.PowerPoint;

#pragma warning disable CS0108
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions {
    /// <summary>
    /// Consolidates NotesPage functionality and data
    /// </summary>
    public sealed class CachedNotesPage : ICachedNotesPage {
        /// <summary>
        /// Typed as a Slide; every read goes through this element.
        /// </summary>
        private readonly global::Microsoft.Office.Interop.PowerPoint.Slide _element;

        private bool _materialized_Shapes = false;

        private IReadOnlyList<CachedShape> _cache_Shapes;

        /// <summary>
        /// Initializes a new instance of the CachedNotesPage class.
        /// </summary>
        public CachedNotesPage(global::Microsoft.Office.Interop.PowerPoint.Slide element) {
            this._element = element;
        }

        /// <summary>
        /// Underlying COM element
        /// </summary>
        public global::Microsoft.Office.Interop.PowerPoint.Slide Element {
            get {
                return this._element;
            }
        }

        /// <summary>
        /// Gets the Shapes, or null
        /// </summary>
        public IReadOnlyList<ICachedShape> Shapes {
            get {
                if ((!this._materialized_Shapes)) {
                    // Set before the walk, so a failure leaves Shapes null permanently.
                    this._materialized_Shapes = true;
                    try {
                        var tmpEnum = NotesPageDefinition.Shapes(this._element);
                        if ((tmpEnum != null)) {
                            var tmpList = new List<CachedShape>();
                            foreach (var tmpChild in tmpEnum) {
                                if ((tmpChild != null)) {
                                    // Unlike the master's shapes, these get null for every context
                                    // argument, so they hold no reference back to this notes page.
                                    tmpList.Add(new CachedShape(tmpChild, null, null, null, null));
                                }
                            }
                            // Stored only after the loop completes, so a mid-walk exception leaves
                            // no partial list.
                            this._cache_Shapes = tmpList;
                        }
                    }
                    catch (COMException) {
                    }
                    catch (Exception) {
                    }
                }
                // Null after a failed walk or a null enumeration; an empty list when there were no
                // non-null shapes.
                return this._cache_Shapes;
            }
        }
    }
}
