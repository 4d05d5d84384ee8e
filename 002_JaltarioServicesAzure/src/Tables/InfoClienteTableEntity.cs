/*
 * Describes one row of a table whose columns are all strings, plus a static read of the whole
 * table. Each new instance goes into one fixed partition with a random GUID row key, so adding an
 * object always makes a new row rather than updating an earlier one. GetAll makes sure the table
 * exists through TableStorageService, then builds a TableRepository over the same name and loads
 * every row into a list. The table name and partition key are public static fields, read at the
 * moment they are used.
 */
using System;
using System.Collections.Generic;
using Jaltario.Services.Azure.TableService;
using Microsoft.WindowsAzure.Storage.Table.DataServices;

namespace Jaltario.Services.Azure.Tables
{
    /// <summary>
    /// PartitionKey, RowKey and Timestamp come from TableServiceEntity, and the data-services
    /// client writes each public property below as its own column, named after the property.
    /// </summary>
    public class InfoClienteTableEntity : TableServiceEntity
    {
        #region Private Fields
        /// <summary>
        /// These fields only back the properties, and only property names reach storage. Renaming a
        /// field leaves the table unchanged, but renaming a property changes the column it reads
        /// and writes.
        /// </summary>
        private string malVersaoSistema;
        private string malNumeroSerie;
        private string malQtdeFiliais;
        private string malQtdeProdutos;
        private string malQtdeServicos;
        private string malQtdeCliFor;
        private string malQtdeSaidas;
        private string malQtdeEntradas;
        private string malQtdeContasReceber;
        private string malQtdeContasPagar;
        private string malDataHora;
        private string malQtdeEntradas_NFe_Emitida;
        private string malQtdeEntradas_NF_Digitada;
        private string malQtdeEntradas_NFe_Emitida_Periodo;
        private string malQtdeEntradas_NF_Digitada_Periodo;
        private string malQtdeSaidas_NFe;
        private string malQtdeSaidas_Nota_Impressa;
        private string malQtdeSaidas_Cupom_Fiscal;
        private string malQtdeSaidas_NFe_Periodo;
        private string malQtdeSaidas_Nota_Impressa_Periodo;
        private string malQtdeSaidas_Cupom_Fiscal_Periodo;
        private string malVersao_fiscal;
        private string malCidade;
        private string malEstado;
        private string malQtdeFiliais_Log_Ativo;
        private string malQtdeProdutos_Normal;
        private string malQtdeProdutos_Grade;
        private string malQtdeProdutos_Lote;
        private string malQtdeProdutos_Serie;
        private string malQtdeProdutos_Edicao;
        private string malPeriodo;
        #endregion Private Fields

        #region Public Constructors
        /// <summary>
        /// This runs for every new object, including one that is built only to be filled and added.
        /// Two instances never share a row key, so adding the same data twice stores two rows.
        /// </summary>
        public InfoClienteTableEntity()
        {
            // The key is read from the static field at construction, so a later change to
            // PARTITION_KEY does not move objects already built.
            this.PartitionKey = PARTITION_KEY;
            // Format "D" gives 32 hex digits in hyphenated 8-4-4-4-12 groups, 36 characters in
            // all.
            this.RowKey = Guid.NewGuid().ToString("D");
        }
        #endregion Public Constructors

        #region Public Properties
        /// <summary>
        /// Each property is a plain string with no checks or conversion, so the string that is set
        /// is the string that gets saved.
        /// </summary>
        public string VersaoSistema
        {
            get
            {
                return this.malVersaoSistema;
            }
            set
            {
                this.malVersaoSistema = value;
            }
        }

        public string NumeroSerie
        {
            get
            {
                return this.malNumeroSerie;
            }
            set
            {
                this.malNumeroSerie = value;
            }
        }

        /// <summary>
        /// Counts are held as text too, and text compares character by character, so "10" sorts
        /// before "9". They must be parsed before any arithmetic or numeric sort.
        /// </summary>
        public string QtdeFiliais
        {
            get
            {
                return this.malQtdeFiliais;
            }
            set
            {
                this.malQtdeFiliais = value;
            }
        }

        public string QtdeProdutos
        {
            get
            {
                return this.malQtdeProdutos;
            }
            set
            {
                this.malQtdeProdutos = value;
            }
        }

        public string QtdeServicos
        {
            get
            {
                return this.malQtdeServicos;
            }
            set
            {
                this.malQtdeServicos = value;
            }
        }

        public string QtdeCliFor
        {
            get
            {
                return this.malQtdeCliFor;
            }
            set
            {
                this.malQtdeCliFor = value;
            }
        }

        public string QtdeSaidas
        {
            get
            {
                return this.malQtdeSaidas;
            }
            set
            {
                this.malQtdeSaidas = value;
            }
        }

        public string QtdeEntradas
        {
            get
            {
                return this.malQtdeEntradas;
            }
            set
            {
                this.malQtdeEntradas = value;
            }
        }

        public string QtdeContasReceber
        {
            get
            {
                return this.malQtdeContasReceber;
            }
            set
            {
                this.malQtdeContasReceber = value;
            }
        }

        public string QtdeContasPagar
        {
            get
            {
                return this.malQtdeContasPagar;
            }
            set
            {
                this.malQtdeContasPagar = value;
            }
        }

        /// <summary>
        /// This is text, not a date, so it is separate from the Timestamp the server sets and is
        /// stored in whatever format the caller writes.
        /// </summary>
        public string DataHora
        {
            get
            {
                return this.malDataHora;
            }
            set
            {
                this.malDataHora = value;
            }
        }

        /// <summary>
        /// Each suffixed variant is a column of its own with its own backing field, so setting it
        /// leaves its base property, such as QtdeEntradas, unchanged.
        /// </summary>
        public string QtdeEntradas_NFe_Emitida
        {
            get
            {
                return this.malQtdeEntradas_NFe_Emitida;
            }
            set
            {
                this.malQtdeEntradas_NFe_Emitida = value;
            }
        }

        public string QtdeEntradas_NF_Digitada
        {
            get
            {
                return this.malQtdeEntradas_NF_Digitada;
            }
            set
            {
                this.malQtdeEntradas_NF_Digitada = value;
            }
        }

        public string QtdeEntradas_NFe_Emitida_Periodo
        {
            get
            {
                return this.malQtdeEntradas_NFe_Emitida_Periodo;
            }
            set
            {
                this.malQtdeEntradas_NFe_Emitida_Periodo = value;
            }
        }

        public string QtdeEntradas_NF_Digitada_Periodo
        {
            get
            {
                return this.malQtdeEntradas_NF_Digitada_Periodo;
            }
            set
            {
                this.malQtdeEntradas_NF_Digitada_Periodo = value;
            }
        }

        /// <summary>
        /// The QtdeSaidas variants follow the same pattern as the QtdeEntradas ones: each is
        /// independent of QtdeSaidas and of the others.
        /// </summary>
        public string QtdeSaidas_NFe
        {
            get
            {
                return this.malQtdeSaidas_NFe;
            }
            set
            {
                this.malQtdeSaidas_NFe = value;
            }
        }

        public string QtdeSaidas_Nota_Impressa
        {
            get
            {
                return this.malQtdeSaidas_Nota_Impressa;
            }
            set
            {
                this.malQtdeSaidas_Nota_Impressa = value;
            }
        }

        public string QtdeSaidas_Cupom_Fiscal
        {
            get
            {
                return this.malQtdeSaidas_Cupom_Fiscal;
            }
            set
            {
                this.malQtdeSaidas_Cupom_Fiscal = value;
            }
        }

        public string QtdeSaidas_NFe_Periodo
        {
            get
            {
                return this.malQtdeSaidas_NFe_Periodo;
            }
            set
            {
                this.malQtdeSaidas_NFe_Periodo = value;
            }
        }

        public string QtdeSaidas_Nota_Impressa_Periodo
        {
            get
            {
                return this.malQtdeSaidas_Nota_Impressa_Periodo;
            }
            set
            {
                this.malQtdeSaidas_Nota_Impressa_Periodo = value;
            }
        }

        public string QtdeSaidas_Cupom_Fiscal_Periodo
        {
            get
            {
                return this.malQtdeSaidas_Cupom_Fiscal_Periodo;
            }
            set
            {
                this.malQtdeSaidas_Cupom_Fiscal_Periodo = value;
            }
        }

        public string Versao_fiscal
        {
            get
            {
                return this.malVersao_fiscal;
            }
            set
            {
                this.malVersao_fiscal = value;
            }
        }

        /// <summary>
        /// This is free text like the other columns, with no validation or fixed set of values.
        /// </summary>
        public string Cidade
        {
            get
            {
                return this.malCidade;
            }
            set
            {
                this.malCidade = value;
            }
        }

        public string Estado
        {
            get
            {
                return this.malEstado;
            }
            set
            {
                this.malEstado = value;
            }
        }

        public string QtdeFiliais_Log_Ativo
        {
            get
            {
                return this.malQtdeFiliais_Log_Ativo;
            }
            set
            {
                this.malQtdeFiliais_Log_Ativo = value;
            }
        }

        /// <summary>
        /// The QtdeProdutos_ variants are separate columns, and nothing here keeps their total
        /// equal to QtdeProdutos.
        /// </summary>
        public string QtdeProdutos_Normal
        {
            get
            {
                return this.malQtdeProdutos_Normal;
            }
            set
            {
                this.malQtdeProdutos_Normal = value;
            }
        }

        public string QtdeProdutos_Grade
        {
            get
            {
                return this.malQtdeProdutos_Grade;
            }
            set
            {
                this.malQtdeProdutos_Grade = value;
            }
        }

        public string QtdeProdutos_Lote
        {
            get
            {
                return this.malQtdeProdutos_Lote;
            }
            set
            {
                this.malQtdeProdutos_Lote = value;
            }
        }

        public string QtdeProdutos_Serie
        {
            get
            {
                return this.malQtdeProdutos_Serie;
            }
            set
            {
                this.malQtdeProdutos_Serie = value;
            }
        }

        public string QtdeProdutos_Edicao
        {
            get
            {
                return this.malQtdeProdutos_Edicao;
            }
            set
            {
                this.malQtdeProdutos_Edicao = value;
            }
        }

        /// <summary>
        /// This is a separate text column, and nothing in this class ties it to the _Periodo
        /// counts.
        /// </summary>
        public string Periodo
        {
            get
            {
                return this.malPeriodo;
            }
            set
            {
                this.malPeriodo = value;
            }
        }
        #endregion Public Properties

        #region Public Methods
        /// <summary>
        /// Being static, this needs no instance. Every call first sends a request that creates the
        /// table if it is absent, then reads through a fresh repository, so nothing is cached
        /// between calls.
        /// </summary>
        public static IEnumerable<InfoClienteTableEntity> GetAll()
        {
            //Garanto que a table existe
            TableStorageService.CreateTableIfNotExist(TABLE_NAME);

            // The repository constructor stores TABLE_NAME in a static name shared by every
            // TableRepository<InfoClienteTableEntity>, then parses the connection string to build
            // a client and a context.
            var tableInfoCliente = new TableRepository<InfoClienteTableEntity>(TABLE_NAME);
            // The query runs here and every row of the table, from any partition, is buffered into
            // a list before returning. An empty table gives an empty list.
            return tableInfoCliente.GetAll();
        }
        #endregion Public Methods

        #region Public Fields
        /// <summary>
        /// This field is public, static and writable, so a new value takes effect at the next
        /// GetAll.
        /// </summary>
        public static string TABLE_NAME = "InfoCliente";
        /// <summary>
        /// Only the constructor reads this, so every entity built through it lands in this single
        /// partition, and reads and writes of those rows all go to one partition.
        /// </summary>
        public static string PARTITION_KEY = "InfoCliente";
        #endregion Public Fields
    }
}
