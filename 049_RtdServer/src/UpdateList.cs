/*
 * Thread-safe queue of pending topic changes keyed by id; it keeps only the latest value per topic
 * until GetUpdates drains it into the array shape Excel's RefreshData expects.
 */
namespace RtdServer
{
    using System;
    using System.Collections.Generic;

    public class UpdateList
    {
        public enum AddTopicResult
        {
            FirstUpdate,
            LaterUpdate
        }

        private readonly Dictionary<long, ITopicValue> _updateList = new Dictionary<long, ITopicValue>();
        private readonly object _updateListLock = new object();

        /// <summary>
        /// Reports FirstUpdate only when the list was empty before this call. For example, adding
        /// ids 5, 7 and then 5 again returns FirstUpdate, LaterUpdate, LaterUpdate, and leaves two
        /// entries, with id 5 holding its newest value.
        /// </summary>
        public AddTopicResult AddTopic(long topicId, ITopicValue value)
        {
            lock (_updateListLock)
            {
                var listSize = _updateList.Count;
                _updateList[topicId] = value;

                return listSize == 0 ? AddTopicResult.FirstUpdate : AddTopicResult.LaterUpdate;
            }
        }

        public void RemoveTopic(long topicId)
        {
            lock (_updateListLock)
            {
                _updateList.Remove(topicId);
            }
        }

        public void Clear()
        {
            lock (_updateListLock)
            {
                _updateList.Clear();
            }
        }

        public int Count()
        {
            lock (_updateListLock)
            {
                return _updateList.Count;
            }
        }

        /// <summary>
        /// Fills a 2 x n array with ids in row 0 and transformed values in row 1, then empties the
        /// list; with nothing pending it returns a 2 x 0 array.
        /// </summary>
        public Array GetUpdates(Func<ITopicValue, object> valueTransformer)
        {
            lock (_updateListLock)
            {
                var newNumberOfTopics = _updateList.Count;
                var data = new object[2, newNumberOfTopics];

                if (newNumberOfTopics == 0)
                {
                    return data;
                }

                var index = 0;
                foreach (var topic in _updateList)
                {
                    data[0, index] = topic.Key;
                    data[1, index] = valueTransformer(topic.Value);
                    index++;
                }

                _updateList.Clear();
                return data;
            }
        }
    }
}
