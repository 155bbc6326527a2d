/*
 * Keeps timing messages in a System.Data DataSet, with tables for threads, messages, sections, a
 * section-to-thread mapping and several single-row value tables. The name constructor builds every
 * table and seeds one version row and one UTC creation-timestamp row; the DataSet constructor
 * wraps an existing set as is; DeepCopy rebuilds a separate set from the XML schema and data.
 * AddMessage registers the calling thread and the section when they are new, then writes one
 * message row and one mapping row, and refuses sections that have been sealed. Most public members
 * take one shared lock, and the private helpers they call assume it is held. Query methods turn
 * the rows into TimerMessage and TimerSection lists.
 */
namespace BelreVo.Platform.Application.ICS.Core
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Diagnostics.Contracts;
    using System.IO;
    using System.Linq;
    using System.Threading;
    using BelreVo.Utilities.Atlas;

    public sealed class TokenTimerDatabase : IDisposable
    {
        /// <summary>
        /// Holds every table. Dispose disposes it, including a DataSet handed in by a caller.
        /// </summary>
        private readonly DataSet _database;
        /// <summary>
        /// Guards every read and write of the tables. Monitor locks are re-entrant, so SetGuid
        /// calling TrySetGuid, or SealSection calling GetSectionDataRow, takes the lock again on
        /// the same thread without deadlocking.
        /// </summary>
        private readonly object _lockObject = new object();
        /// <summary>
        /// Lets a second call to Dispose return early instead of disposing the DataSet again.
        /// </summary>
        private bool _isDisposed;
        /// <summary>
        /// Adds no tables. The members below look tables up by name, and a missing name makes the
        /// DataTableCollection indexer return null, so the set passed in must already have the
        /// expected tables and columns.
        /// </summary>
        public TokenTimerDatabase(DataSet database)
        {
            Contract.Requires(database != null);

            this._database = database;
        }

        /// <summary>
        /// The schema is read before the data. Without it, ReadXml would infer every column as a
        /// string, and the Field&lt;int&gt;, Field&lt;long&gt; and Field&lt;bool&gt; reads below
        /// would fail on the copy.
        /// </summary>
        private TokenTimerDatabase(TokenTimerDatabase tokenTimerDatabase)
        {
            // Each serialize call takes the source's lock on its own, so the source stays usable
            // while it is copied.
            string databaseXml = tokenTimerDatabase.SerializeToXml();
            string databaseSchemaXml = tokenTimerDatabase.SerializeSchema();

            using (var dataXml = new StringReader(databaseXml))
            using (var schemaXml = new StringReader(databaseSchemaXml))
            {
                this._database = new DataSet();
                this._database.ReadXmlSchema(schemaXml);
                this._database.ReadXml(dataXml);
            }
        }

        /// <summary>
        /// The copy has its own DataSet and its own lock, so later writes to either instance do not
        /// reach the other.
        /// </summary>
        public TokenTimerDatabase DeepCopy()
        {
            return new TokenTimerDatabase(this);
        }

        /// <summary>
        /// The DataSetName becomes Name. Only the version and timestamp tables get a row here. The
        /// session GUID table stays empty until TrySetGuid runs, and the value tables stay empty
        /// until their setters run, so their getters return false or null.
        /// </summary>
        public TokenTimerDatabase(string name)
        {
            this._database = new DataSet(name);

            this.AddVersionTable();
            this.AddTimeStampTable();
            this.AddSessionGuidTable();

            this.AddThreadTable();
            this.AddMessageTable();
            this.AddSectionTable();
            this.AddSectionToThreadJoinTable();
            this.AddChartPathTable();
            this.AddStylesetPathTable();
            this.AddIdentifierTable();
            this.AddIsFendemexRunningTable();
            this.AddIsThirdpipeFailingTable();
            this.AddMultipleInstancesTable();
            this.AddStartupReasonTable();
            this.AddHostProcessTable();
        }

        /// <summary>
        /// This table and the other value tables are meant to hold at most one row, which
        /// AddOrOverrideSingleRow maintains.
        /// </summary>
        private void AddMultipleInstancesTable()
        {
            this._database.Tables.Add(MultipleInstancesTableName);
            this._database.Tables[MultipleInstancesTableName].Columns.Add(MultipleInstancesName, typeof(bool));
        }

        private void AddIsThirdpipeFailingTable()
        {
            this._database.Tables.Add(IsThirdpipeFailingTableName);
            this._database.Tables[IsThirdpipeFailingTableName].Columns.Add(IsThirdpipeFailingName, typeof(bool));
        }

        private void AddIsFendemexRunningTable()
        {
            this._database.Tables.Add(IsFendemexRunningTableName);
            this._database.Tables[IsFendemexRunningTableName].Columns.Add(IsFendemexRunningName, typeof(bool));
        }

        private void AddIdentifierTable()
        {
            this._database.Tables.Add(IdentifierTableName);
            this._database.Tables[IdentifierTableName].Columns.Add(IdentifierName, typeof(string));
        }

        private void AddStylesetPathTable()
        {
            this._database.Tables.Add(StylesetPathTableName);
            this._database.Tables[StylesetPathTableName].Columns.Add(StylesetPathName, typeof(string));
        }

        private void AddChartPathTable()
        {
            this._database.Tables.Add(ChartPathTableName);
            this._database.Tables[ChartPathTableName].Columns.Add(ChartPathName, typeof(string));
        }

        private void AddStartupReasonTable()
        {
            this._database.Tables.Add(StartupReasonTableName);
            this._database.Tables[StartupReasonTableName].Columns.Add(StartupReasonName, typeof(string));
        }

        private void AddHostProcessTable()
        {
            this._database.Tables.Add(HostProcessTableName);
            this._database.Tables[HostProcessTableName].Columns.Add(HostProcessName, typeof(string));
        }

        /// <summary>
        /// AddMessage adds a row for every message, so the same section and thread pair can appear
        /// many times.
        /// </summary>
        private void AddSectionToThreadJoinTable()
        {
            this._database.Tables.Add(SectionToThreadTableName);
            this._database.Tables[SectionToThreadTableName].Columns.Add(SectionTokenName, typeof(string));
            this._database.Tables[SectionToThreadTableName].Columns.Add(ThreadIDName, typeof(int));
        }

        /// <summary>
        /// One row per token. AddSection checks for an existing row, and SealSection flips the flag
        /// to true.
        /// </summary>
        private void AddSectionTable()
        {
            this._database.Tables.Add(SectionTableName);
            this._database.Tables[SectionTableName].Columns.Add(SectionTokenName, typeof(string));
            this._database.Tables[SectionTableName].Columns.Add(SectionIsSealedName, typeof(bool));
        }

        /// <summary>
        /// ThreadID is the managed thread ID of the thread that called AddMessage. SliceID is -1
        /// for messages added through the four-argument overload.
        /// </summary>
        private void AddMessageTable()
        {
            this._database.Tables.Add(MessageTableName);
            this._database.Tables[MessageTableName].Columns.Add(MessageIdName, typeof(int));
            this._database.Tables[MessageTableName].Columns.Add(MessageContentName, typeof(string));
            this._database.Tables[MessageTableName].Columns.Add(MessageTimeStampName, typeof(long));
            this._database.Tables[MessageTableName].Columns.Add(ThreadIDName, typeof(int));
            this._database.Tables[MessageTableName].Columns.Add(SectionTokenName, typeof(string));
            this._database.Tables[MessageTableName].Columns.Add(MessageSliceIdName, typeof(int));
        }

        /// <summary>
        /// The tag is stored as the enum member's name, and GetAllThreadsByThreadTag compares it as
        /// a string.
        /// </summary>
        private void AddThreadTable()
        {
            this._database.Tables.Add(ThreadTableName);
            this._database.Tables[ThreadTableName].Columns.Add(ThreadIDName, typeof(int));
            this._database.Tables[ThreadTableName].Columns.Add(ThreadTagName, typeof(string));
        }

        private void AddSessionGuidTable()
        {
            this._database.Tables.Add(SessionGuidTableName);
            this._database.Tables[SessionGuidTableName].Columns.Add(SessionGuidIDName, typeof(string));
        }

        /// <summary>
        /// The value is UtcNow in the "s" sortable pattern, which carries no offset. CreationDate
        /// parses it back with the same pattern.
        /// </summary>
        private void AddTimeStampTable()
        {
            this._database.Tables.Add(TimeStampTableName);
            this._database.Tables[TimeStampTableName].Columns.Add(TimeStampName, typeof(string));
            DataRow row = this._database.Tables[TimeStampTableName].NewRow();
            row[TimeStampName] = DateTime.UtcNow.ToString("s");
            this._database.Tables[TimeStampTableName].Rows.Add(row);
        }

        /// <summary>
        /// Stamps a new database with CurrentDatabaseVersion.
        /// </summary>
        private void AddVersionTable()
        {
            this._database.Tables.Add(DatabaseVersionTableName);
            this._database.Tables[DatabaseVersionTableName].Columns.Add(DatabaseVersionIDName, typeof(string));
            DataRow row = this._database.Tables[DatabaseVersionTableName].NewRow();
            row[DatabaseVersionIDName] = CurrentDatabaseVersion;
            this._database.Tables[DatabaseVersionTableName].Rows.Add(row);
        }

        /// <summary>
        /// Everything runs under the lock, so the seal check, the thread and section registration
        /// and both inserts happen as one step. The thread recorded is always the caller's own
        /// thread.
        /// </summary>
        public void AddMessage(string message, string token, long milliseconds, int messageId, int sliceId)
        {
            lock (this._lockObject)
            {
                // Checked before any insert, so a sealed section gets no thread, section, message
                // or mapping rows from this call.
                if (this.IsSealed(token))
                {
                    throw new InvalidOperationException("Section has been sealed");
                }

                // Tag queries join messages to the thread table by ThreadID, so a message whose
                // thread has no row there would never come back from a tag query.
                this.AddThread(Thread.CurrentThread);

                this.AddSection(token);
                DataRow messageDataRow = this._database.Tables[MessageTableName].NewRow();
                messageDataRow[MessageIdName] = messageId;
                messageDataRow[MessageContentName] = message;
                messageDataRow[MessageTimeStampName] = milliseconds;
                messageDataRow[ThreadIDName] = Thread.CurrentThread.ManagedThreadId;
                messageDataRow[SectionTokenName] = token;
                messageDataRow[MessageSliceIdName] = sliceId;
                this._database.Tables[MessageTableName].Rows.Add(messageDataRow);

                // Links the section to the writing thread each time a message is added, even when
                // the same pair already exists.
                DataRow mappingDataRow = this._database.Tables[SectionToThreadTableName].NewRow();
                mappingDataRow[ThreadIDName] = Thread.CurrentThread.ManagedThreadId;
                mappingDataRow[SectionTokenName] = token;
                this._database.Tables[SectionToThreadTableName].Rows.Add(mappingDataRow);
            }
        }

        /// <summary>
        /// A slice ID of -1 marks a message that has no slice.
        /// </summary>
        public void AddMessage(string message, string token, long milliseconds, int messageId)
        {
            this.AddMessage(message, token, milliseconds, messageId, -1);
        }

        /// <summary>
        /// Returns false for a token that has no section row. Single would throw if two rows shared
        /// a token, and AddSection prevents that for rows added through this class.
        /// </summary>
        public bool IsSealed(string token)
        {
            lock (this._lockObject)
            {
                EnumerableRowCollection<bool> isSealed = this._database.Tables[SectionTableName].AsEnumerable()
                    .Where(n => n.Field<string>(SectionTokenName).Equals(token))
                    .Select(n => n.Field<bool>(SectionIsSealedName));

                // Any runs first, so an unknown token yields false instead of Single throwing on
                // an empty sequence.
                return isSealed.Any() && isSealed.Single();
            }
        }

        /// <summary>
        /// ToList runs inside the lock, so the caller gets a snapshot in table order rather than a
        /// lazy query that would read the tables unguarded.
        /// </summary>
        public IList<TimerMessage> GetAllMessages()
        {
            lock (this._lockObject)
            {
                return this.GetAllMessageDataRows().ToList();
            }
        }

        /// <summary>
        /// An unknown token yields a TimerSection with an empty list, not null. The sealed flag is
        /// not consulted.
        /// </summary>
        public TimerSection GetSection(string token)
        {
            // The messages are copied out under the lock, so TimerSection holds a snapshot.
            Contract.Requires(!String.IsNullOrWhiteSpace(token));

            lock (this._lockObject)
            {
                var messages = this.ProjectFromMessages(row => row.Field<string>(SectionTokenName).Equals(token, StringComparison.Ordinal),
                                                        ConvertDataRowToTimerMessage).ToList();

                var timerSection = new TimerSection(token, messages);

                return timerSection;
            }
        }

        /// <summary>
        /// An unknown token is ignored. Sealing keeps the existing messages and only makes later
        /// AddMessage calls for the token throw. Sealing twice has no further effect.
        /// </summary>
        public void SealSection(string token)
        {
            lock (this._lockObject)
            {
                DataRow section = this.GetSectionDataRow(token);

                if (section == null)
                {
                    return;
                }

                section.SetField(SectionIsSealedName, true);
            }
        }

        /// <summary>
        /// Tags live on the thread row, not on message rows, so retagging a thread moves all of its
        /// earlier messages to the new tag in later tag queries.
        /// </summary>
        public void TagThread(Thread thread, ThreadTag tag)
        {
            lock (this._lockObject)
            {
                // Makes sure the row exists, so a thread that has not logged yet can still be
                // tagged.
                this.AddThread(thread);

                DataRow thisThread = this._database.Tables[ThreadTableName].AsEnumerable()
                    .Where(r => r.Field<int>(ThreadIDName) == thread.ManagedThreadId)
                    .SingleOrDefault();

                if (thisThread == null)
                {
                    return;
                }

                thisThread.SetField(ThreadTagName, tag.ToString());
            }
        }

        /// <summary>
        /// Tag a thread.  If the thread had not made a log yet, add it.
        /// </summary>
        /// <param name="thread">thread</param>
        /// <param name="tag">thread tag</param>
        public void AddAndTagThread(Thread thread, ThreadTag tag)
        {
            // TagThread adds the thread when it is missing and tags it, under the lock.
            this.TagThread(thread, tag);
        }

        /// <summary>
        /// First call wins. Returns false once any row exists, whatever GUID it holds. The GUID is
        /// stored as its default string form.
        /// </summary>
        public bool TrySetGuid(Guid guid)
        {
            lock (this._lockObject)
            {
                if (this._database.Tables[SessionGuidTableName].AsEnumerable().Any())
                {
                    return false;
                }

                DataRow sessionRow = this._database.Tables[SessionGuidTableName].NewRow();
                sessionRow[SessionGuidIDName] = guid.ToString();
                this._database.Tables[SessionGuidTableName].Rows.Add(sessionRow);
                return true;
            }
        }

        /// <summary>
        /// The whole check and insert happens under one lock acquisition, so two racing callers
        /// cannot both succeed; the loser gets the exception.
        /// </summary>
        public void SetGuid(Guid guid)
        {
            lock (this._lockObject)
            {
                bool trysetGuid = this.TrySetGuid(guid);

                if (!trysetGuid)
                {
                    throw new InvalidOperationException("Can't set session GUID twice");
                }
            }
        }

        /// <summary>
        /// Returns null until a GUID has been set.
        /// </summary>
        public string GetGuid()
        {
            lock (this._lockObject)
            {
                return this._database.Tables[SessionGuidTableName].AsEnumerable()
                        .Select(n => n.Field<string>(SessionGuidIDName))
                        .SingleOrDefault();
            }
        }

        /// <summary>
        /// Writes data only. Column types are lost unless the XML is read together with the
        /// SerializeSchema output, as the copy constructor does.
        /// </summary>
        public string SerializeToXml()
        {
            lock (this._lockObject)
            {
                using (var xmlDoc = new StringWriter())
                {
                    this._database.WriteXml(xmlDoc);
                    return xmlDoc.ToString();
                }
            }
        }

        /// <summary>
        /// Pairs with SerializeToXml and must be read first when rebuilding a set.
        /// </summary>
        public string SerializeSchema()
        {
            lock (this._lockObject)
            {
                using (var xmlDoc = new StringWriter())
                {
                    this._database.WriteXmlSchema(xmlDoc);
                    return xmlDoc.ToString();
                }
            }
        }

        /// <summary>
        /// Runs without the lock and disposes the DataSet whoever created it.
        /// </summary>
        public void Dispose()
        {
            if (this._isDisposed)
            {
                return;
            }

            this._isDisposed = true;
            this._database.Dispose();
        }

        /// <summary>
        /// The caller must hold the lock. Matches on ManagedThreadId, so repeated calls from one
        /// thread add a single row. New threads start tagged AgnosticThread.
        /// </summary>
        private void AddThread(Thread currentThread)
        {
            if (this._database.Tables[ThreadTableName].AsEnumerable()
                         .Where(thread => thread.Field<int>(ThreadIDName) == currentThread.ManagedThreadId).Any())
            {
                return;
            }

            DataRow row = this._database.Tables[ThreadTableName].NewRow();
            row[ThreadIDName] = currentThread.ManagedThreadId;
            row[ThreadTagName] = ThreadTag.AgnosticThread.ToString();
            this._database.Tables[ThreadTableName].Rows.Add(row);
        }

        /// <summary>
        /// The caller must hold the lock. Repeated tokens add nothing, and a new section always
        /// starts unsealed.
        /// </summary>
        private void AddSection(string token)
        {
            if (this._database.Tables[SectionTableName].AsEnumerable()
                    .Where(section => section.Field<string>(SectionTokenName).Equals(token)).Any())
            {
                return;
            }

            DataRow row = this._database.Tables[SectionTableName].NewRow();
            row[SectionTokenName] = token;
            row[SectionIsSealedName] = false;

            this._database.Tables[SectionTableName].Rows.Add(row);
        }

        /// <summary>
        /// Ordinal match on the enum member's name, mirroring how TagThread and AddThread store it.
        /// </summary>
        private IEnumerable<DataRow> GetAllThreadsByThreadTag(ThreadTag tag)
        {
            return this._database.Tables[ThreadTableName].AsEnumerable()
                    .Where(t => t.Field<string>(ThreadTagName).Equals(tag.ToString(), StringComparison.Ordinal));
        }

        /// <summary>
        /// Pairs each message with each thread carrying the tag and keeps the pairs whose ThreadIDs
        /// match. Since AddThread keeps one row per ID, each message of a tagged thread comes back
        /// once, in table order. The thread list is built once up front so the tag filter is not
        /// rerun per message. The result is lazy, so it must be enumerated under the lock.
        /// </summary>
        private IEnumerable<DataRow> SelectMessagesByThread(ThreadTag tag)
        {
            var threads = this.GetAllThreadsByThreadTag(tag).ToList();

            return ((IEnumerable<DataRow>)this._database.Tables[MessageTableName].AsEnumerable())
                       .SelectMany(m => threads, (m, t) => new { m, t })
                       .Where(a => a.m.Field<int>(ThreadIDName) == a.t.Field<int>(ThreadIDName))
                       .Select(a => a.m);
        }

        /// <summary>
        /// Lazy, so callers enumerate it while holding the lock, as GetSection and GetAllMessages
        /// do with ToList.
        /// </summary>
        private IEnumerable<T> ProjectFromMessages<T>(Predicate<DataRow> predicate, Func<DataRow, T> projection)
        {
            return this._database.Tables[MessageTableName].AsEnumerable().Where(t => predicate(t)).Select(t => projection(t));
        }

        /// <summary>
        /// Sorted by message Id ascending. The subtraction is checked, so Ids whose difference
        /// leaves the int range raise OverflowException instead of producing a wrong order.
        /// List.Sort is not stable, so messages with equal Ids may come back in any order.
        /// </summary>
        public IList<TimerMessage> GetMessagesFromThreadTag(ThreadTag tag)
        {
            lock (this._lockObject)
            {
                var timerMessages = ConvertDataRowsToTimerMessages(this.SelectMessagesByThread(tag)).ToList();

                timerMessages.Sort((a, b) => checked(a.Id - b.Id));

                return timerMessages;
            }
        }

        /// <summary>
        /// The always-true predicate keeps every row.
        /// </summary>
        private IEnumerable<TimerMessage> GetAllMessageDataRows()
        {
            return this.ProjectFromMessages(t => true, ConvertDataRowToTimerMessage);
        }

        /// <summary>
        /// Reads the four message columns by name. Field&lt;int&gt; and Field&lt;long&gt; throw on
        /// DBNull, and AddMessage always fills all of them.
        /// </summary>
        private static TimerMessage ConvertDataRowToTimerMessage(DataRow dataRow)
        {
            return new TimerMessage(dataRow.Field<int>(MessageIdName), dataRow.Field<long>(MessageTimeStampName),
                                    dataRow.Field<string>(MessageContentName), dataRow.Field<int>(MessageSliceIdName));
        }

        private static IEnumerable<TimerMessage> ConvertDataRowsToTimerMessages(IEnumerable<DataRow> rows)
        {
            return rows.Select(r => ConvertDataRowToTimerMessage(r));
        }

        /// <summary>
        /// Groups the tag's messages by section token. GroupBy keeps the order in which each token
        /// first appears, and messages inside a group stay in table order, unsorted by Id, unlike
        /// GetMessagesFromThreadTag.
        /// </summary>
        public IList<TimerSection> GetMessagesByThreadThenBySections(ThreadTag tag)
        {
            // contains messages of all sections.

            lock (this._lockObject)
            {
                var sectionsMessages = this.SelectMessagesByThread(tag)
                                           .GroupBy(m => m.Field<string>(SectionTokenName))
                                           .Select(g => g);

                var timerSections = new List<TimerSection>();
                foreach (IGrouping<string, DataRow> group in sectionsMessages)
                {
                    // Same projection as ConvertDataRowToTimerMessage, built inline.
                    List<TimerMessage> messages = group.AsEnumerable().Select(row =>
                                                                        new TimerMessage(row.Field<int>(MessageIdName),
                                                                                         row.Field<long>(MessageTimeStampName),
                                                                                         row.Field<string>(MessageContentName),
                                                                                         row.Field<int>(MessageSliceIdName))).ToList();

                    // The group key is the section token, so each TimerSection is named after its
                    // section.
                    var timerSection = new TimerSection(group.Key, messages);
                    timerSections.Add(timerSection);
                }

                return timerSections;
            }
        }

        /// <summary>
        /// Returns null when the token has no row. It takes the lock itself, which is harmless for
        /// callers already holding it.
        /// </summary>
        private DataRow GetSectionDataRow(string token)
        {
            lock (this._lockObject)
            {
                return this._database.Tables[SectionTableName].AsEnumerable()
                                                              .Where(s => s.Field<string>(SectionTokenName).Equals(token))
                                                              .SingleOrDefault();
            }
        }

        /// <summary>
        /// Treats the table as a single-value cell. With no row, it inserts newValue. With one row,
        /// it replaces the value with updateResponseValue applied to the old value. Single throws
        /// when the table has more than one row. The caller must hold the lock.
        /// </summary>
        private void AddOrUpdateSingleRow<T>(string tableName, string columnName, T newValue, Func<T, T> updateResponseValue)
        {
            var query = this._database.Tables[tableName].AsEnumerable().Select(rows => rows);

            if (query.Any())
            {
                DataRow row = query.Single();

                // The edit is ended right after the write, so the value becomes current.
                row.BeginEdit();
                row[columnName] = updateResponseValue(row.Field<T>(columnName));
                row.EndEdit();
            }
            else
            {
                // updateResponseValue is not called on this path. Through AddOrOverrideSingleRow
                // both paths end with the same value.
                DataRow newRow = this._database.Tables[tableName].NewRow();
                newRow[columnName] = newValue;

                this._database.Tables[tableName].Rows.Add(newRow);
            }
        }

        /// <summary>
        /// The update function ignores the old value, so the cell ends up equal to overrideValue
        /// whether or not a row existed.
        /// </summary>
        private void AddOrOverrideSingleRow<T>(string tableName, string columnName, T overrideValue)
        {
            this.AddOrUpdateSingleRow(tableName, columnName, overrideValue, t => overrideValue);
        }

        /// <summary>
        /// Returns default(T) for an empty table, which is null for string and false for bool, and
        /// throws when there is more than one row.
        /// </summary>
        private T SelectSingleOrDefaultEntry<T>(string tableName, string columnName)
        {
            return this._database.Tables[tableName].AsEnumerable().Select(rows => rows.Field<T>(columnName)).SingleOrDefault();
        }

        /// <summary>
        /// Throws on an empty table. CreationDate relies on the timestamp row that the name
        /// constructor always adds.
        /// </summary>
        private T SelectSingleEntry<T>(string tableName, string columnName)
        {
            return this._database.Tables[tableName].AsEnumerable().Select(rows => rows.Field<T>(columnName)).Single();
        }

        /// <summary>
        /// Read without the lock, since it only returns the DataSet's name.
        /// </summary>
        public string Name
        {
            get { return this._database.DataSetName; }
        }

        private static readonly string ThreadTableName = "ThreadTable";
        private static readonly string ThreadIDName = "ThreadID";
        private static readonly string ThreadTagName = "ThreadTag";

        private static readonly string MessageTableName = "MessageTable";
        private static readonly string MessageIdName = "MessageID";
        private static readonly string MessageContentName = "MessageContent";
        private static readonly string MessageTimeStampName = "MessageTimestamp";
        private static readonly string MessageSliceIdName = "MessageSliceID";

        private static readonly string SectionTableName = "SectionTable";
        private static readonly string SectionTokenName = "SectionToken";
        private static readonly string SectionIsSealedName = "IsSectionSealed";

        /// <summary>
        /// The mapping table shares the SectionToken and ThreadID column names with the section and
        /// thread tables.
        /// </summary>
        private static readonly string SectionToThreadTableName = "ThreadToSectionThreadTable";

        private static readonly string DatabaseVersionTableName = "DatabaseVersionTable";
        private static readonly string DatabaseVersionIDName = "DatabaseVersion";
        /// <summary>
        /// Written into the version table by the name constructor.
        /// </summary>
        private static readonly string CurrentDatabaseVersion = "1.1";

        private static readonly string SessionGuidTableName = "SessionGUIDTable";
        private static readonly string SessionGuidIDName = "SessionGUID";
        private static readonly string ChartPathTableName = "ChartPathTable";
        private static readonly string ChartPathName = "ChartPath";

        private static readonly string StylesetPathTableName = "StylesetPathTable";
        private static readonly string StylesetPathName = "StylesetPath";

        /// <summary>
        /// Null until set. Setting it replaces any earlier value instead of adding a row.
        /// </summary>
        public string ChartPath
        {
            get
            {
                lock (this._lockObject)
                {
                    return this.SelectSingleOrDefaultEntry<string>(ChartPathTableName, ChartPathName);
                }
            }

            set
            {
                lock (this._lockObject)
                {
                    this.AddOrOverrideSingleRow(ChartPathTableName, ChartPathName, value);
                }
            }
        }

        /// <summary>
        /// Backed by the styleset path table, with the same single-row rules as ChartPath.
        /// </summary>
        public string StylsetPath
        {
            get
            {
                lock (this._lockObject)
                {
                    return this.SelectSingleOrDefaultEntry<string>(StylesetPathTableName, StylesetPathName);
                }
            }

            set
            {
                lock (this._lockObject)
                {
                    this.AddOrOverrideSingleRow(StylesetPathTableName, StylesetPathName, value);
                }
            }
        }

        private static readonly string IdentifierTableName = "IdentifierTable";
        private static readonly string IdentifierName = "Identifier";

        /// <summary>
        /// Null until set, and overwritten in place on every set.
        /// </summary>
        public string Identifier
        {
            get
            {
                lock (this._lockObject)
                {
                    return this.SelectSingleOrDefaultEntry<string>(IdentifierTableName, IdentifierName);
                }
            }

            set
            {
                lock (this._lockObject)
                {
                    this.AddOrOverrideSingleRow(IdentifierTableName, IdentifierName, value);
                }
            }
        }

        private static readonly string IsFendemexRunningTableName = "IsFENDEMEXRunningTable";
        private static readonly string IsFendemexRunningName = "IsFENDEMEXRunning";

        /// <summary>
        /// False until first set, because the table starts empty and the getter returns
        /// default(bool).
        /// </summary>
        public bool IsFendemexRunning
        {
            get
            {
                lock (this._lockObject)
                {
                    return this.SelectSingleOrDefaultEntry<bool>(IsFendemexRunningTableName, IsFendemexRunningName);
                }
            }

            set
            {
                lock (this._lockObject)
                {
                    this.AddOrOverrideSingleRow(IsFendemexRunningTableName, IsFendemexRunningName, value);
                }
            }
        }

        private static readonly string IsThirdpipeFailingTableName = "IsThirdpipeFailingTable";
        private static readonly string IsThirdpipeFailingName = "IsThirdpipeFailing";

        /// <summary>
        /// Same single-row rules as IsFendemexRunning, backed by its own table.
        /// </summary>
        public bool IsThirdpipeFailing
        {
            get
            {
                lock (this._lockObject)
                {
                    return this.SelectSingleOrDefaultEntry<bool>(IsThirdpipeFailingTableName, IsThirdpipeFailingName);
                }
            }

            set
            {
                lock (this._lockObject)
                {
                    this.AddOrOverrideSingleRow(IsThirdpipeFailingTableName, IsThirdpipeFailingName, value);
                }
            }
        }

        private static readonly string MultipleInstancesTableName = "MultipleInstancesTable";
        private static readonly string MultipleInstancesName = "MultipleInstances";

        /// <summary>
        /// False until set. Each set overwrites the one stored value.
        /// </summary>
        public bool MultipleInstancesDetected
        {
            get
            {
                lock (this._lockObject)
                {
                    return this.SelectSingleOrDefaultEntry<bool>(MultipleInstancesTableName, MultipleInstancesName);
                }
            }

            set
            {
                lock (this._lockObject)
                {
                    this.AddOrOverrideSingleRow(MultipleInstancesTableName, MultipleInstancesName, value);
                }
            }
        }

        private static readonly string TimeStampTableName = "TimeStampTable";
        private static readonly string TimeStampName = "TimeStamp";

        /// <summary>
        /// Only the string read is locked, and the parse happens after the lock is released.
        /// ParseExact gives a DateTime of Unspecified kind, even though the text was written from
        /// UtcNow.
        /// </summary>
        public DateTime CreationDate
        {
            get
            {
                string date;

                lock (this._lockObject)
                {
                    date = this.SelectSingleEntry<string>(TimeStampTableName, TimeStampName);
                }

                return DateTime.ParseExact(date, "s", null);
            }
        }

        private static readonly string StartupReasonTableName = "StartupReasonTable"; 
        private static readonly string StartupReasonName = "StartupReason"; 

        /// <summary>
        /// Null until set, and overwritten in place on every set.
        /// </summary>
        public string StartupReason
        {
            get
            {
                lock (this._lockObject)
                {
                    return this.SelectSingleOrDefaultEntry<string>(StartupReasonTableName, StartupReasonName);
                }
            }

            set
            {
                lock (this._lockObject)
                {
                    this.AddOrOverrideSingleRow(StartupReasonTableName, StartupReasonName, value);
                }
            }
        }

        private static readonly string HostProcessTableName = "HostProcessTable";
        private static readonly string HostProcessName = "HostProcess";

        /// <summary>
        /// Same single-row string rules as StartupReason, backed by the host process table.
        /// </summary>
        public string HostProcess
        {
            get
            {
                lock (this._lockObject)
                {
                    return this.SelectSingleOrDefaultEntry<string>(HostProcessTableName, HostProcessName);
                }
            }

            set
            {
                lock (this._lockObject)
                {
                    this.AddOrOverrideSingleRow(HostProcessTableName, HostProcessName, value);
                }
            }
        }
    }
}
