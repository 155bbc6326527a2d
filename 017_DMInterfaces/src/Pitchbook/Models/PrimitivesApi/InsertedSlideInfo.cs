using System;

namespace DMInterfaces.Pitchbook.Models.PrimitivesApi
{
    public class InsertedSlideInfo
    {
        /// <summary>
        /// Gets the ID of the inserted PowerPoint slide.
        /// Will be an empty string if no slide is inserted.
        /// </summary>
        public string InsertedSlideId { get; }

        /// <summary>
        /// Gets the inserted slides index in the PowerPoint presentation.
        /// </summary>
        public int InsertedSlideIndex { get; }

        /// <summary>
        /// Rejects a null, empty or whitespace ID, so a constructed instance always holds a usable
        /// slide ID.
        /// </summary>
        public InsertedSlideInfo(string insertedSlideId, int insertedSlideIndex)
        {
            if (string.IsNullOrWhiteSpace(insertedSlideId))
            {
                throw new ArgumentException("InsertedSlideId cannot be null or whitespace.", nameof(insertedSlideId));
            }

            InsertedSlideId = insertedSlideId;
            // The index is not validated; zero or negative values pass through unchanged.
            InsertedSlideIndex = insertedSlideIndex;
        }
    }
}
