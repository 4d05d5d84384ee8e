using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Data.Services.Client;
using Microsoft.WindowsAzure.Storage.Table;
using Microsoft.WindowsAzure.Storage.Table.DataServices;

namespace Jaltario.Services.Azure.TableService
{
    /// <summary>
    /// Generic access to one table through the data services context; changes queued by Add stay
    /// local until SaveChanges runs.
    /// </summary>
    public class TableRepository<T> where T : TableServiceEntity
    {
        #region Private Fields
        private readonly TableServiceContext _serviceContext;
        private readonly CloudTableClient _tableClient;
        /// <summary>
        /// Static per closed generic type, so every TableRepository&lt;T&gt; of the same T shares
        /// one name and the last constructor called wins.
        /// </summary>
        protected static string _tableName;
        #endregion Private Fields

        #region Public Constructors
        public TableRepository(string tableName)
        {
            _tableName = tableName;
            // Parses the connection string again on each construction, so ConnectionSettings must
            // be set before any repository is built.
            _tableClient = TableStorageService.StorageAccount.CreateCloudTableClient();
            _serviceContext = _tableClient.GetTableServiceContext();
        }
        #endregion Public Constructors

        #region Public Properties
        public static string TableName
        {
            get
            {
                // Throws when the name was never set or set empty, before any request reaches
                // storage.
                if (string.IsNullOrEmpty(_tableName)) throw new Exception("Preencha o nome da table");
                return _tableName;
            }
        }

        public System.Data.Services.Client.DataServiceResponse SaveChanges()
        {
            // Sends every pending Add in one go with the client's retry policy.
            return _serviceContext.SaveChangesWithRetries();
        }
        #endregion Public Properties

        #region Public Methods
        public void Add(T item)
        {
            _serviceContext.AddObject(TableName, item);
        }

        public IEnumerable<T> GetAll()
        {
            return GetQuery().ToList();
        }

        private TableServiceQuery<T> GetQuery()
        {
            // Wrapping as a table service query lets enumeration follow continuation tokens
            // instead of stopping after the first page.
            return _serviceContext.CreateQuery<T>(TableName).AsTableServiceQuery(_serviceContext);
        }

        public T GetByRowKey(string key)
        {
            // RowKey alone is not unique across partitions; the first match returned is taken.
            var items = GetQuery().Where(e => e.RowKey == key).ToList();

            // Returns null for reference types when no row matches.
            if (items == null || items.Count() == 0) return default(T);

            return items[0];
        }

        public IEnumerable<T> GetByPartitionKey(string key)
        {
            // Deferred: the query runs only when enumerated, once per enumeration.
            return GetQuery().Where(e => e.PartitionKey == key);
        }

        public void RemoveByRowKey(string rowKey)
        {
            T item = GetByRowKey(rowKey);

            if (item != null)
            {
                _serviceContext.DeleteObject(item);
                // Each removal is saved at once, so a failure partway through a batch leaves
                // earlier deletes in place.
                _serviceContext.SaveChangesWithRetries();
            }
        }
        #endregion Public Methods

        #region Public Methods
        public IEnumerable<T> GetLatestSampleDataHistory(int count)
        {
            // Newest first by the server Timestamp, sorted once the rows are read, since table
            // storage orders only by PartitionKey and RowKey; count of 0 returns nothing.
            return GetQuery().AsEnumerable().OrderByDescending(e => e.Timestamp).Take(count);
        }

        public void RemoveObsoleteSampleDataFromHistory(int skipCount)
        {
            // Keeps the skipCount newest rows and deletes the rest one by one, each with a fresh
            // lookup and its own round trip; with 10 rows and skipCount 3, 7 deletes. Sorting and
            // skipping run on the rows once read, as table storage supports neither.
            foreach (var item in GetQuery().AsEnumerable().OrderByDescending(e => e.Timestamp).Skip(skipCount))
            {
                RemoveByRowKey(item.RowKey);
            }
        }
        #endregion Public Methods
    }
}
