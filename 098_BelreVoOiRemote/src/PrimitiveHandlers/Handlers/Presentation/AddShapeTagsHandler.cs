using System;
using System.Collections.Generic;
using DMInterfaces.Pitchbook.Models.PrimitivesApi;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation
{
    /// <summary>
    /// Primitive handler to add shape tags.
    /// </summary>
    public class AddShapeTagsHandler : IPrimitiveHandler
    {
        private readonly IShapeTagger _addShapeTags;

        /// <summary>
        /// Gets the name of the primitive.
        /// </summary>
        public string Name => "presentation.addShapeTags";

        /// <summary>
        /// Initializes a new instance of the <see cref="AddShapeTagsHandler"/> class.
        /// </summary>
        /// <param name="addShapeTags">The shape tagger service.</param>
        public AddShapeTagsHandler(IShapeTagger addShapeTags)
        {
            _addShapeTags = addShapeTags ?? throw new ArgumentNullException(nameof(addShapeTags));
        }

        /// <summary>
        /// Invokes the primitive.
        /// </summary>
        /// <param name="shapeRef">The shape reference.</param>
        /// <param name="tags">The tags to add.</param>
        public void Invoke(ShapeRef shapeRef, Dictionary<string, string> tags = null)
        {
            // The exception message is only the parameter name.
            if(shapeRef == null)
            {
                throw new InvalidArgumentPrimitiveException(nameof(shapeRef));
            }
            // Null tags become an empty dictionary, so the tagger never receives null.
            _addShapeTags.AddShapeTags(shapeRef, tags ?? new Dictionary<string, string>());
        }
    }
}
