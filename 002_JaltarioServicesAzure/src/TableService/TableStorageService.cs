/*
 * Keeps the storage connection string in one static field and builds account and table clients
 * from it on demand, so that whole tables can be created or deleted by name. ConnectionSettings
 * must be assigned before StorageAccount, CreateTableIfNotExist or DropTable runs, because each of
 * them parses it again and keeps nothing between calls.
 */
using System.Linq;
using Microsoft.WindowsAzure.Storage;

namespace Jaltario.Services.Azure.TableService
{
    public class TableStorageService
    {
        #region Public Properties
        /// <summary>
        /// This value is shared by the whole process and can be written by any code, so changing it
        /// sends every later parse to another account.
        /// </summary>
        public static string ConnectionSettings;
        public static CloudStorageAccount StorageAccount
        {
            get
            {
                // Each get returns a new account object, so a repository uses whatever string was
                // set when it was built.
                return CloudStorageAccount.Parse(ConnectionSettings);
            }
        }
        #endregion Public Properties

        #region Public Methods
        public static void CreateTableIfNotExist(string tableName)
        {
            // Retrieve storage account from connection string.
            CloudStorageAccount storageAccount = CloudStorageAccount.Parse(ConnectionSettings);

            // Create the table client.
            Microsoft.WindowsAzure.Storage.Table.CloudTableClient tableClient = storageAccount.CreateCloudTableClient();


            Microsoft.WindowsAzure.Storage.Table.CloudTable cloudTable = tableClient.GetTableReference(tableName);
            // The result saying whether the table was made is ignored, and a table that already
            // exists keeps its rows.
            cloudTable.CreateIfNotExists();
        }

        public static void DropTable(string tableName)
        {
            // Retrieve storage account from connection string.
            CloudStorageAccount storageAccount = CloudStorageAccount.Parse(ConnectionSettings);

            // Create the table client.
            Microsoft.WindowsAzure.Storage.Table.CloudTableClient tableClient = storageAccount.CreateCloudTableClient();


            Microsoft.WindowsAzure.Storage.Table.CloudTable cloudTable = tableClient.GetTableReference(tableName);
            // Nothing is thrown when the table is missing.
            cloudTable.DeleteIfExists();
        }
        #endregion Public Methods

    }


}
