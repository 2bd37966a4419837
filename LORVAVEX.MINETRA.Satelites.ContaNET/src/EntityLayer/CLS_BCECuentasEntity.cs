/*
 * Holds one account row with its opening balance, debit and credit totals, and closing balance;
 * nothing here derives SaldoFin from the other three values.
 */
using System.Xml.Serialization;
using LORVAVEX.MINETRA.EntityLayer;
using LORVAVEX.MINETRA.DataLayer;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.eFacturasCore;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer
{
    public class CLS_BCECuentasEntity
    {
        public string NumCta { get; set; }
        public double SaldoIni { get; set; }
        public double Debe { get; set; }
        public double Haber { get; set; }
        public double SaldoFin { get; set; }
    }
}
