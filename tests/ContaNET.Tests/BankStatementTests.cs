using System;
using System.Data;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.EstadosDeCuenta;
using Xunit;

namespace ContaNET.Tests
{
    public class BankStatementTests
    {
        // An imported statement is found by its account (dashes in the asked account are ignored) within its dates only.
        [Fact]
        public void ImportedStatementIsFoundForItsAccountAndDates()
        {
            Database.Books();
            var dt = new DataTable();
            foreach (var c in new[] { "IdMovimientoEC", "CuentaOrigen", "Importe", "Moneda", "Signo", "NumeroCheque", "ReferenciaBancaria", "CCI",
                                      "DescripcionCCI", "FechaMovimientoBanco", "Texto", "ReferenciaDalnolio" })
                dt.Columns.Add(c, typeof(object));
            dt.Rows.Add(1, "12345", 500m, "MXN", "+", DBNull.Value, "REF1", "", "", new DateTime(2024, 1, 10), "Depósito", "T1");
            dt.Rows.Add(2, "12345", 200m, "MXN", "-", "1001", "REF2", "", "", new DateTime(2024, 1, 20), "Cheque", "T2");
            dt.Rows.Add(3, "123456789012345678", 900m, "MXN", "+", DBNull.Value, "REF3", "", "", new DateTime(2024, 3, 5), "Depósito", "T3");
            var bal = new CLS_EstadoCuenta_BAL();
            bal.ImportData(dt, "BANCO");
            Assert.Equal(2, bal.GetAccount("123-45", new DateTime(2024, 1, 1), new DateTime(2024, 1, 31)));
            Assert.False(bal.ExistData("12345", new DateTime(2024, 2, 1), new DateTime(2024, 2, 29)));
            // An 18-digit account (a CLABE) with movements in the range is found too, so the reconciliation does not import them again.
            Assert.True(bal.ExistData("123456789012345678", new DateTime(2024, 3, 1), new DateTime(2024, 3, 31)));
        }
    }
}
