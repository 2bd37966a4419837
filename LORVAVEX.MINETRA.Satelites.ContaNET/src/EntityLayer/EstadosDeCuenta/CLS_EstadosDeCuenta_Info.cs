// Entities of the account-statement jobs, with the members CLS_EstadoCuenta_DAL and the
// CLS_ExternalAccountStatements_* classes read.
using System;
using System.Collections.Generic;
using System.IO;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.PDFUtility;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.EstadosDeCuenta
{
    /// <summary>
    /// Plain data holder with only auto-properties and no logic. Until a property is set, numbers
    /// are 0, strings are null and FechaMovimientoBanco is DateTime.MinValue.
    /// </summary>
    public class CLS_EstadoCuenta_Info
    {
        public int Id { get; set; }
        public int IdMovimientoERP { get; set; }
        public int CuentaOrigen { get; set; }
        /// <summary>
        /// Importe is a double, so amounts carry binary floating-point rounding. Signo is a
        /// separate string and does not change the sign of Importe.
        /// </summary>
        public double Importe { get; set; }
        public string Moneda { get; set; }
        public string Signo { get; set; }
        public int NumeroCheque { get; set; }
        public string ReferenciaBancaria { get; set; }
        public string CCI { get; set; }
        public string DescripcionCCI { get; set; }
        public DateTime FechaMovimientoBanco { get; set; }
        public string Texto { get; set; }
        public string ReferenciaERP { get; set; }
        public int IdCuentaERP { get; set; }
    }

    /// <summary>Connection to the external statements database, its projects and the file repository,
    /// read from ContaNetConfig\Templates\ConnectionConfiguration.xml (null when the file is missing).</summary>
    public class CLS_Connection_Info
    {
        /// <summary>
        /// Built once, when the class is first touched, from CLS_PDFUtility.DirectoryName. Because
        /// it is a public static field, reassigning it changes the file that every later LoadConfig
        /// call checks and reads.
        /// </summary>
        public static string FileNameConfig = CLS_PDFUtility.DirectoryName + "\\ConnectionConfiguration.xml";
        public ConnectionInfo Connections { get; set; }
        public List<ProjectInfo> Projects { get; set; }
        public RepositoryInfo Repository { get; set; }

        /// <summary>
        /// Only the existence check happens here. Reading the file and mapping it is left to the
        /// generic CLS_PDFUtility.LoadConfig, with this class as the target type.
        /// </summary>
        public static CLS_Connection_Info LoadConfig() =>
            File.Exists(FileNameConfig) ? CLS_PDFUtility.LoadConfig<CLS_Connection_Info>(FileNameConfig) : null;

        /// <summary>
        /// Connections holds a single ConnectionInfo, while Projects is a list. These nested types
        /// are plain property bags.
        /// </summary>
        public class ConnectionInfo
        {
            public int Id { get; set; }
            public string Server { get; set; }
            public string DataBase { get; set; }
            public string User { get; set; }
            public string Password { get; set; }
        }

        public class ProjectInfo
        {
            public int Id { get; set; }
            public string Clave { get; set; }
        }

        public class RepositoryInfo
        {
            public string Path { get; set; }
            public string Server { get; set; }
            public string Domain { get; set; }
            public string User { get; set; }
            public string Password { get; set; }
        }
    }
}
