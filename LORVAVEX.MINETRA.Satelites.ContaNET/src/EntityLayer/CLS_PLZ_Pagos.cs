// Payment and foreign-receipt nodes of a transaction (SAT PLZ schema), as CLS_PLZ_Transaccion,
// the XML writers in CLS_ContabilidadHandler*BAL and Sinf's frmContabilidadElectronicaXML use them.
using System;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer
{
    /// <summary>
    /// Plain property holders with no logic: each class only stores the values that the transaction
    /// and XML code set and read back.
    /// </summary>
    public class CLS_PLZ_CompExt
    {
        public string NumFactExt { get; set; }
        public string TaxID { get; set; }
        public decimal MontoTotal { get; set; }
        public string Moneda { get; set; }
        public decimal TipCamb { get; set; }
    }

    /// <summary>
    /// Dates and amounts are value types, so an unset Fecha reads as DateTime.MinValue and an unset
    /// Monto or TipCamb reads as zero, never null. A caller cannot tell a missing amount from a
    /// real zero.
    /// </summary>
    public class CLS_PLZ_Cheque
    {
        public string Num { get; set; }
        public string BanEmisNal { get; set; }
        public string BanEmisExt { get; set; }
        public string CtaOri { get; set; }
        public DateTime Fecha { get; set; }
        public string Benef { get; set; }
        public string RFC { get; set; }
        public decimal Monto { get; set; }
        public string Moneda { get; set; }
        public decimal TipCamb { get; set; }
    }

    /// <summary>
    /// The rate property here is named TipoCamb, not TipCamb as in the other three classes, so code
    /// that maps these by property name must treat this class separately.
    /// </summary>
    public class CLS_PLZ_Transferencia
    {
        public string CtaOri { get; set; }
        public string BancoOriNal { get; set; }
        public string BancoOriExt { get; set; }
        public string CtaDest { get; set; }
        public string BancoDestNal { get; set; }
        public string BancoDestExt { get; set; }
        public DateTime Fecha { get; set; }
        public string Benef { get; set; }
        public string RFC { get; set; }
        public decimal Monto { get; set; }
        public string Moneda { get; set; }
        public decimal TipoCamb { get; set; }
    }

    /// <summary>
    /// It carries the same Fecha, Benef, RFC, Monto, Moneda and TipCamb as the cheque, but has no
    /// account or bank properties.
    /// </summary>
    public class CLS_PLZ_OtrMetodoPago
    {
        public string MetoPagoPol { get; set; }
        public DateTime Fecha { get; set; }
        public string Benef { get; set; }
        public string RFC { get; set; }
        public decimal Monto { get; set; }
        public string Moneda { get; set; }
        public decimal TipCamb { get; set; }
    }
}
