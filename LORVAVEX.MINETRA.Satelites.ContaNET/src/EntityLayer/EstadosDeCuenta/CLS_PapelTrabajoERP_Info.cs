/*
 * Holds one work-paper row as plain values with no logic: movement and invoice keys, the invoice
 * UUID, RFC and business name, concept, the billed and bank-paid amounts with currency and
 * exchange rate, references, Marca, Tipo and the origin account. The nested FieldName constants
 * supply the column name for each value, and a few of them differ from the property names.
 */
using System;
using System.Runtime.CompilerServices;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.EstadosDeCuenta
{
    public class CLS_PapelTrabajoERP_Info
    {        
        public int Id { get; set; }
        public string Version { get; set; }
        public string ClaveMovimiento { get; set; }
        public string ClaveFactura { get; set; }
        public string UUIDFactura { get; set; }
        /// <summary>
        /// FechaFacturacion, FechaPago and FechaPagoBanco are all DateTime, so any left unset hold
        /// DateTime.MinValue.
        /// </summary>
        public DateTime FechaFacturacion { get; set; }
        public DateTime FechaPago { get; set; }
        public string ClaveInterna { get; set; }
        public string RFC { get; set; }
        public string RazonSocial { get; set; }
        public string Concepto { get; set; }
        public double Importe { get; set; }
        public double MontoPagoBanco { get; set; }
        public string MonedaPago { get; set; }
        public double TipoCambioPago { get; set; }
        public DateTime FechaPagoBanco { get; set; }
        public string Referencia { get; set; }        
        public string ReferenciaERP { get; set; }                
        public string Marca { get; set; }
        public string Tipo { get; set; }
        /// <summary>
        /// Kept as text here, while the movement record stores its origin account number as int.
        /// </summary>
        public string CuentaOrigen { get; set; }     
        /// <summary>
        /// Names differ from the properties in three places. Id maps to 'Num_Doc'. The constant for
        /// UUIDFactura is UUDFactura, with the value 'UUDFactura'. The constant for ClaveInterna is
        /// Clave, with the value 'Clave'.
        /// </summary>
        public class FieldName
        {
            public const string Id = "Num_Doc";
            public const string Version = "Version";
            public const string ClaveMovimiento = "ClaveMovimiento";
            public const string ClaveFactura = "ClaveFactura";
            public const string UUDFactura = "UUDFactura";
            public const string FechaFacturacion = "FechaFacturacion";
            public const string FechaPago = "FechaPago";
            public const string Clave = "Clave";
            public const string RFC = "RFC";
            public const string RazonSocial = "RazonSocial";
            public const string Concepto = "Concepto";
            public const string Importe = "Importe";
            public const string MontoPagoBanco = "MontoPagoBanco";
            public const string MonedaPago = "MonedaPago";
            public const string TipoCambioPago = "TipoCambioPago";            
            public const string FechaPagoBanco = "FechaPagoBanco";
            public const string Referencia = "Referencia";            
            public const string ReferenciaERP = "ReferenciaERP";            
            public const string Marca = "Marca";
            public const string Tipo = "Tipo";
            public const string CuentaOrigen = "CuentaOrigen";
        }

    }
}
