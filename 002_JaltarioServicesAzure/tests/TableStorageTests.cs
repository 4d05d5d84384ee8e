/*
 * Tests run the table service and the repository against the in-memory table storage server, which
 * the shared fixture starts once for the whole Storage collection. Tests in that collection
 * therefore share one server, its tables and the static connection setting. Each test builds its
 * own named table through TableWithRows, which drops and recreates it and saves rows one at a time
 * in the order of the screen names. Assertions read rows back through the repository or an
 * entity's static GetAll. TableExists asks the server directly through the storage account's table
 * client.
 */
using System;
using System.Linq;
using Jaltario.Services.Azure.TableService;
using Jaltario.Services.Azure.Tables;
using TableStorage;
using Xunit;

namespace Jaltario.Services.Azure.Tests
{
    // Starts the table storage stand-in on 127.0.0.1:10002 and points the library at it.
    public class StorageFixture : IDisposable
    {
        /// <summary>
        /// The field initializer starts listening when xUnit builds the fixture, and Dispose closes
        /// the listener after the collection's last test.
        /// </summary>
        private readonly TableStorageServer _server = new TableStorageServer();

        public StorageFixture()
        {
            TableStorageService.ConnectionSettings = "UseDevelopmentStorage=true";
        }

        public void Dispose()
        {
            _server.Dispose();
        }
    }

    [CollectionDefinition("Storage")]
    public class StorageCollection : ICollectionFixture<StorageFixture> { }

    [Collection("Storage")]
    public class TableStorageTests
    {
        private static bool TableExists(string tableName)
        {
            return TableStorageService.StorageAccount.CreateCloudTableClient().GetTableReference(tableName).Exists();
        }

        // Creates the table afresh and saves one log row per screen, oldest first.
        private static TableRepository<RegistroLogInfoClienteTableEntity> TableWithRows(string tableName, params string[] screens)
        {
            // Dropping first clears rows left by an earlier test or run under the same name;
            // dropping a missing table is allowed, as the first test checks.
            TableStorageService.DropTable(tableName);
            TableStorageService.CreateTableIfNotExist(tableName);
            var repository = new TableRepository<RegistroLogInfoClienteTableEntity>(tableName);
            foreach (string screen in screens)
            {
                // Only "Vendas" gets partition "B" and every other screen gets "A", so
                // ("Clientes", "Produtos", "Vendas") gives A, A, B.
                repository.Add(new RegistroLogInfoClienteTableEntity(screen == "Vendas" ? "B" : "A") { Tela = screen, NumeroSerie = "S9-" + screen, Funcao = "Abrir", QtdeRegistros = "3", Detalhe = "d" });
                repository.SaveChanges();
            }
            return repository;
        }

        [Fact]
        public void CreateTableIfNotExist_and_DropTable_are_safe_to_repeat_and_keep_rows()
        {
            var repository = TableWithRows("Repetida", "Clientes");
            // A second create on an existing table must neither throw nor clear its row.
            TableStorageService.CreateTableIfNotExist("Repetida");
            Assert.Single(repository.GetAll());

            TableStorageService.DropTable("Repetida");
            TableStorageService.DropTable("Repetida");
            Assert.False(TableExists("Repetida"));
        }

        [Fact]
        public void Add_then_SaveChanges_stores_the_rows_with_their_properties()
        {
            TableWithRows("Gravacao", "Clientes", "Vendas");

            var rows = new TableRepository<RegistroLogInfoClienteTableEntity>("Gravacao").GetAll().ToList();

            Assert.Equal(new[] { "A", "B" }, rows.Select(r => r.PartitionKey));
            Assert.Equal(new[] { "S9-Clientes", "S9-Vendas" }, rows.Select(r => r.NumeroSerie));
            Assert.All(rows, r => Assert.Equal(new[] { "Abrir", "3", "d" }, new[] { r.Funcao, r.QtdeRegistros, r.Detalhe }));
        }

        [Fact]
        public void Reads_by_row_key_and_partition_key()
        {
            var repository = TableWithRows("Leitura", "Clientes", "Produtos", "Vendas");
            // The test sets no RowKey, so the key is read back from storage.
            string rowKey = repository.GetAll().Single(r => r.Tela == "Produtos").RowKey;

            Assert.Equal("Produtos", repository.GetByRowKey(rowKey).Tela);
            Assert.Null(repository.GetByRowKey("nenhuma"));
            // Sorted because the order inside a partition follows RowKeys the test does not
            // choose.
            Assert.Equal(new[] { "Clientes", "Produtos" }, repository.GetByPartitionKey("A").Select(r => r.Tela).OrderBy(t => t));
        }

        [Fact]
        public void TableName_throws_when_the_name_is_empty()
        {
            // The constructor itself does not throw; the error appears only when the static
            // TableName is read afterwards.
            new TableRepository<RegistroLogInfoClienteTableEntity>("");

            // Assert.Throws passes only for exactly Exception, not for a subclass of it.
            var error = Assert.Throws<Exception>(() => TableRepository<RegistroLogInfoClienteTableEntity>.TableName);
            Assert.Equal("Preencha o nome da table", error.Message);
        }

        [Fact]
        public void RemoveByRowKey_deletes_that_row_and_ignores_an_unknown_key()
        {
            var repository = TableWithRows("Remocao", "Clientes", "Produtos");

            repository.RemoveByRowKey(repository.GetAll().First(r => r.Tela == "Clientes").RowKey);
            // An unknown key must be ignored without an exception.
            repository.RemoveByRowKey("nenhuma");

            Assert.Equal(new[] { "Produtos" }, repository.GetAll().Select(r => r.Tela));
        }

        [Fact]
        public void History_gives_the_newest_first_and_removes_all_but_the_newest()
        {
            var repository = TableWithRows("Historico", "Clientes", "Vendas", "Produtos", "Caixa");

            // Of four rows saved in order, the three newest are Caixa, Produtos and Vendas, newest
            // first; Clientes is left out, and a count of 0 gives nothing.
            Assert.Equal(new[] { "Caixa", "Produtos", "Vendas" }, repository.GetLatestSampleDataHistory(3).Select(r => r.Tela));
            Assert.Empty(repository.GetLatestSampleDataHistory(0));

            // Keeping the two newest removes Clientes and Vendas.
            repository.RemoveObsoleteSampleDataFromHistory(2);
            Assert.Equal(new[] { "Caixa", "Produtos" }, repository.GetAll().Select(r => r.Tela).OrderBy(t => t));
        }

        [Fact]
        public void Entity_GetAll_creates_the_missing_table_and_returns_every_row()
        {
            TableStorageService.DropTable(InfoClienteTableEntity.TABLE_NAME);
            // Reading after the drop must give no rows rather than fail, and the check at the end
            // shows that the read recreated the table.
            Assert.Empty(InfoClienteTableEntity.GetAll());
            var repository = new TableRepository<InfoClienteTableEntity>(InfoClienteTableEntity.TABLE_NAME);
            repository.Add(new InfoClienteTableEntity { NumeroSerie = "S9-1", Cidade = "Niterói" });
            repository.SaveChanges();
            Assert.Equal("Niterói", InfoClienteTableEntity.GetAll().Single().Cidade);

            TableStorageService.DropTable(RegistroLogInfoClienteTableEntity.TABLE_NAME);
            Assert.Empty(RegistroLogInfoClienteTableEntity.GetAll());
            Assert.True(TableExists(RegistroLogInfoClienteTableEntity.TABLE_NAME));
        }
    }
}
