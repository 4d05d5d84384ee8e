/*
 * Describes one row of a second string-only table whose partition key comes from the caller
 * instead of being fixed, plus a static read of the whole table that first creates the table when
 * needed.
 */
using System;
using System.Collections.Generic;
using Jaltario.Services.Azure.TableService;
using Microsoft.WindowsAzure.Storage.Table.DataServices;

namespace Jaltario.Services.Azure.Tables
{
    public class RegistroLogInfoClienteTableEntity : TableServiceEntity
    {
        #region Private Fields
        private string maNumeroSerie;
        private string maTela;
        private string maFuncao;
        private string maQtdeRegistros;
        private string maDetalhe;
        #endregion Private Fields

        #region Public Constructors
        /// <summary>
        /// This constructor leaves both PartitionKey and RowKey unset, so an entity built this way
        /// needs both assigned before it is added.
        /// </summary>
        public RegistroLogInfoClienteTableEntity() { }

        /// <summary>
        /// Each call draws a new GUID in the 36-character hyphenated form, so rows in the same
        /// partition still get distinct row keys.
        /// </summary>
        public RegistroLogInfoClienteTableEntity(string partitionKey)
        {
            this.RowKey = Guid.NewGuid().ToString("D");
            this.PartitionKey = partitionKey;
        }

        #endregion Public Constructors
        #region Public Properties
        public string NumeroSerie
        {
            get
            {
                return this.maNumeroSerie;
            }
            set
            {
                this.maNumeroSerie = value;
            }
        }

        public string Tela
        {
            get
            {
                return this.maTela;
            }
            set
            {
                this.maTela = value;
            }
        }

        public string Funcao
        {
            get
            {
                return this.maFuncao;
            }
            set
            {
                this.maFuncao = value;
            }
        }

        /// <summary>
        /// The count is text, like every other property here, so it is stored and compared as a
        /// string.
        /// </summary>
        public string QtdeRegistros
        {
            get
            {
                return this.maQtdeRegistros;
            }
            set
            {
                this.maQtdeRegistros = value;
            }
        }

        public string Detalhe
        {
            get
            {
                return this.maDetalhe;
            }
            set
            {
                this.maDetalhe = value;
            }
        }
        #endregion Public Properties

        #region Public Methods
        /// <summary>
        /// Every call costs a create-if-absent request, then reads all rows across all partitions
        /// into a list. An empty table yields an empty list.
        /// </summary>
        public static IEnumerable<RegistroLogInfoClienteTableEntity> GetAll()
        {
            //Garanto que a table existe
            TableStorageService.CreateTableIfNotExist(TABLE_NAME);

            var tableRegistroLogInfoCliente = new TableRepository<RegistroLogInfoClienteTableEntity>(TABLE_NAME);
            return tableRegistroLogInfoCliente.GetAll();
        }
        #endregion Public Methods

        #region Public Fields
        /// <summary>
        /// The name is static and writable, so changing it makes later GetAll calls create and read
        /// another table.
        /// </summary>
        public static string TABLE_NAME = "RegistroLogInfoCliente";
        #endregion Public Fields
    }
}
