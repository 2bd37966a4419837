using System;
using LORVAVEX.PROCNASA.BusinessLayer;
using LORVAVEX.PROCNASA.Classes;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace ContaNET.Tests
{
    /// <summary>Signs the tests in as the program does at its start (settings from lorvavex.sys, user ADMIN).</summary>
    public static class Database
    {
        public static void SignIn()
        {
            if (LORVAVEX.PROCNASA.GLOBAL.gUsuario != null) return;
            LORVAVEX.PROCNASA.GLOBAL.CONFIG = new CLS_Config99("Lorvavex", AppDomain.CurrentDomain.BaseDirectory);
            LORVAVEX.PROCNASA.GLOBAL.CONFIG.Read();
            LORVAVEX.PROCNASA.GLOBAL.gUsuario = CLS_USUARIO.GetUsuaurioByLogin_("ADMIN");
        }

        /// <summary>ContaNET's books, as the first step of CHK_CONTANET makes them (the rest of it fails on the stand-in),
        /// and its general configuration for the RFC the imports check.</summary>
        public static void Books()
        {
            SignIn();
            if (booksReady) return;
            var book = new LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.CLS_Book();
            foreach (var s in new LORVAVEX.MINETRA.Satelites.ContaNET.Core.BusinessLayer.CLS_ContaNET().GetDefaultBookStruct())
                if (s != null) book.VerifyBookStruct(s, false);
            var config = new LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookDataset("ContaNET_ConfigGral");
            var row = config.HeaderTable.NewRow();
            row["RFCcliente"] = Rfc;
            config.HeaderTable.Rows.Add(row);
            config.Update();
            booksReady = true;
        }
        public static void Install()
        {
            SignIn();
            if (!installed)
            {
                installed = true;
                try
                {
                    new LORVAVEX.MINETRA.Satelites.ContaNET.Core.BusinessLayer.CLS_ContaNET { ApplicationPath = AppDomain.CurrentDomain.BaseDirectory }
                        .ExecuteAssemblyBookStructure();
                }
                catch (Exception ex) { installError = ex; }
            }
            if (installError != null) throw new Exception("CHK_CONTANET failed", installError);
        }
        public const string Rfc = "AAA010101AAA";
        static bool booksReady, installed;
        static Exception installError;
    }
}
