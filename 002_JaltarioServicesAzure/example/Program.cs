// Runs the jobs of JaltarioServicesAzure against table storage.
// Use: Exemplo.exe [--connection=<connection string>] <serial number>...
// Without --connection it uses UseDevelopmentStorage=true (the stand-in in stubs/TableStorage).
using System;
using System.Collections.Generic;
using System.Linq;
using Jaltario.Services.Azure.TableService;
using Jaltario.Services.Azure.Tables;

namespace Jaltario.Services.Azure.Exemplo
{
    public static class Program
    {
        public static void Main(string[] args)
        {
            const string option = "--connection=";
            // The first argument that starts with --connection= gives the connection string after
            // that prefix, so "--connection=abc" sets "abc"; with no such argument FirstOrDefault
            // gives null and the development-storage string is used.
            TableStorageService.ConnectionSettings = args.Where(a => a.StartsWith(option)).Select(a => a.Substring(option.Length)).FirstOrDefault() ?? "UseDevelopmentStorage=true";
            // Every argument not starting with the option is taken as a serial number, so a second
            // --connection= argument is neither used nor stored.
            string[] serialNumbers = args.Where(a => !a.StartsWith(option)).ToArray();

            TableStorageService.CreateTableIfNotExist(InfoClienteTableEntity.TABLE_NAME);
            var repository = new TableRepository<InfoClienteTableEntity>(InfoClienteTableEntity.TABLE_NAME);
            foreach (string serialNumber in serialNumbers)
            {
                // Each serial number gets one row with the same fixed details; DataHora is the
                // local time in the sortable "s" pattern yyyy-MM-ddTHH:mm:ss.
                repository.Add(new InfoClienteTableEntity { NumeroSerie = serialNumber, VersaoSistema = "9.4.2", Cidade = "Rio de Janeiro", Estado = "RJ", DataHora = DateTime.Now.ToString("s") });
            }
            repository.SaveChanges();

            Print("GetAll", InfoClienteTableEntity.GetAll());
            // First() throws InvalidOperationException when the table holds no rows, as when no
            // serial numbers are given to a table that started empty.
            Print("GetByRowKey", new[] { repository.GetByRowKey(repository.GetAll().First().RowKey) });
            Print("The two newest", repository.GetLatestSampleDataHistory(2));
            repository.RemoveObsoleteSampleDataFromHistory(2);
            Print("Left after removing all but the two newest", repository.GetAll());

            TableStorageService.DropTable(InfoClienteTableEntity.TABLE_NAME);
        }

        private static void Print(string title, IEnumerable<InfoClienteTableEntity> rows)
        {
            Console.WriteLine(title + ":");
            foreach (var row in rows)
            {
                // Lists each public property of the row by reflection, skips null values and
                // writes DateTime values in the round-trip "o" pattern.
                Console.WriteLine("  " + string.Join(", ", typeof(InfoClienteTableEntity).GetProperties()
                    .Select(p => new { p.Name, Value = p.GetValue(row) })
                    .Where(p => p.Value != null)
                    .Select(p => p.Name + "=" + (p.Value is DateTime time ? time.ToString("o") : p.Value))));
            }
        }
    }
}
