/*
 * Carries one account-statement movement as plain values: origin and destination bank data,
 * amount, currency, exchange rate, movement date, text, cheque and reference data, and invoice
 * data, with no logic of its own. The nested FieldName constants give the column name used for
 * each property, and most of them repeat the property name.
 */
using System;
using System.Runtime.CompilerServices;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.EstadosDeCuenta
{
    public class CLS_MovimientosEstadosCuentaERP_Info
    {        
        public int Id { get; set; }
        public string BancoOrigen { get; set; }
        /// <summary>
        /// Held as int, so an account number above 2,147,483,647 or one with leading zeros cannot
        /// be stored as written; NumeroCuentaDestino is the same.
        /// </summary>
        public int NumeroCuentaOrigen { get; set; }        
        public string BancoDestino { get; set; }
        public int NumeroCuentaDestino { get; set; }
        public string CLABEDestino { get; set; }
        public double Importe { get; set; }
        public string Moneda { get; set; }
        public double TipoCambio { get; set; }
        /// <summary>
        /// Stored as DateTime, whereas FechaFactura below is kept as text.
        /// </summary>
        public DateTime FechaMovimiento { get; set; }
        public string Texto { get; set; }
        public string TipoMovimiento { get; set; }
        public string Agrupados { get; set; }
        public int NumeroCheque { get; set; }
        public string ReferenciaBancaria { get; set; }
        /// <summary>
        /// CCI and Referencia are numeric, while DescripcionCCI and ReferenciaBancaria are text.
        /// </summary>
        public int CCI { get; set; }
        public string DescripcionCCI { get; set; }
        public int Referencia { get; set; }
        public string FechaFactura { get; set; }
        public string UUID { get; set; }
        public double MontoFactura { get; set; }                          
        /// <summary>
        /// Lookups by column must use these values. Id maps to 'Num_Doc' and FechaMovimiento maps
        /// to 'FechaMovimientoBanco'; every other constant equals its property name.
        /// </summary>
        public class FieldName
        {
            public const string Id = "Num_Doc";
            public const string BancoOrigen = "BancoOrigen";
            public const string NumeroCuentaOrigen = "NumeroCuentaOrigen";
            public const string BancoDestino = "BancoDestino";            
            public const string NumeroCuentaDestino = "NumeroCuentaDestino";
            public const string CLABEDestino = "CLABEDestino";
            public const string Importe = "Importe";
            public const string Moneda = "Moneda";
            public const string TipoCambio = "TipoCambio";
            public const string FechaMovimiento = "FechaMovimientoBanco";
            public const string Texto= "Texto";
            public const string TipoMovimiento = "TipoMovimiento";
            public const string Agrupados = "Agrupados";
            public const string NumeroCheque = "NumeroCheque";
            public const string ReferenciaBancaria = "ReferenciaBancaria";
            public const string CCI = "CCI";
            public const string DescripcionCCI = "DescripcionCCI";
            public const string Referencia = "Referencia";
            public const string FechaFactura = "FechaFactura";
            public const string UUID = "UUID";
            public const string MontoFactura = "MontoFactura";
        }
    }


}
