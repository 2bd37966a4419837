/*
 * Buffers rows per book in memory and bulk-writes them, keeping each book's folio counter in step.
 * Insert registers a book through Init, which reads the book's current folio and lock key and an
 * empty table shaped by BulkDAL.BulkStructure. AddRow or _AddRow then stamps each row with that
 * key, the next folio, time and user, and appends it. Commit writes each table to the header or
 * detail table chosen by Type, advances the stored folio by the row count, and reloads the entry.
 */
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.MINETRA.Satelites.ContaNET.Core.DataLayer.Bulk;
using LORVAVEX.MINETRA.Satelites.ContaNET.Core.EntityLayer.Bulk;
using static LORVAVEX.PROCNASA.GLOBAL;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;

namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.BusinessLayer.Bulk
{
    public class BulkBAL
    {
        BulkDAL BulkDAL;
        CLS_MAESTRA MaestraBLL;
        CLS_Book BookBLL;
        /// <summary>
        /// Entries are looked up by BookName with Find, which returns the first match, so
        /// registering a name twice leaves the second entry unused by the row methods.
        /// </summary>
        public List<BulkInfo> Books;
        BulkInfo Book;
        public BulkBAL()
        {
            BulkDAL = new BulkDAL();
            BookBLL = new CLS_Book() { ConnectionString=CONFIG.SystemConnectionString};
            Books = new List<BulkInfo>();
            MaestraBLL = new CLS_MAESTRA() { ConnectionString=CONFIG.SystemConnectionString};
        }
        public void Insert(string BookName, int type)
        {
            var x = Init(BookName, type);
            Books.Add(x);
        }
        /// <summary>
        /// Stores the result in the Book field as well as returning it. Id starts at the book's
        /// ActualFolio and Cve_bloq takes the book's Id. Any failure is rethrown with an "Init: "
        /// prefix and only the original message.
        /// </summary>
        BulkInfo Init(string BookName, int type)
        {
            try
            {
                var b = BookBLL.GetBook(BookName);
                Book = new BulkInfo();
                Book.BookName = BookName;
                Book.Data = BulkDAL.BulkStructure(BookName, type);
                Book.Type = type;
                Book.Id = b.ActualFolio;
                Book.Cve_bloq = b.Id;
                return Book;
            }
            catch (Exception ex) { throw new Exception("Init: " + ex.Message); }
        }
        public DataTable GetStructure(string BookName, int tipo)
        {
            try
            {
                return BulkDAL.BulkStructure(BookName, tipo);
            }
            catch (Exception ex)
            {
                throw new Exception("GetStructure: " + ex.Message);
            }
        }
        /// <summary>
        /// Rows.Add(DataRow) needs a row created from this book's Data table, which can come from
        /// GetStructure's shape but must be the same table instance. An unregistered BookName makes
        /// Find return null, which surfaces as "AddRow: ..." from the null dereference.
        /// </summary>
        public void AddRow(DataRow Row, string BookName)
        {
            try
            {
                var bookInfo = Books.Find(x => x.BookName == BookName);

                Row["Cve_bloq"] = bookInfo.Cve_bloq;
                // NUM_DOC takes the current folio and Id then moves on, so with ActualFolio 100
                // three calls give 100, 101 and 102 and leave Id at 103.
                Row["NUM_DOC"] = Books.Find(x => x.BookName == BookName).Id;
                Row["FHA_ALTA"] = DateTime.Now;
                Row["USUARIO"] = gUsuario.Login;
                Books.Find(x => x.BookName == BookName).Data.Rows.Add(Row);
                Books.Find(x => x.BookName == BookName).Id += 1;
            }
            catch (Exception ex) { throw new Exception("AddRow: " + ex.Message); }
        }
        /// <summary>
        /// Same stamping as AddRow, but only the row's values are copied in through ItemArray, so
        /// the row may belong to any table with matching column order. The caller's row is still
        /// modified in place.
        /// </summary>
        public void _AddRow(DataRow Row, string BookName)
        {
            try
            {
                var bookInfo = Books.Find(x => x.BookName == BookName);

                Row["Cve_bloq"] = bookInfo.Cve_bloq;
                Row["NUM_DOC"] = Books.Find(x => x.BookName == BookName).Id;
                Row["FHA_ALTA"] = DateTime.Now;
                Row["USUARIO"] = gUsuario.Login;
                Books.Find(x => x.BookName == BookName).Data.Rows.Add(Row.ItemArray);
                Books.Find(x => x.BookName == BookName).Id += 1;
            }
            catch (Exception ex) { throw new Exception("AddRow: " + ex.Message); }
        }
        public void Commit()
        {
            try
            {
                if (Books != null)
                {
                    string TableName = string.Empty;
                    foreach (BulkInfo Book in Books)
                    {
                        // Type 1 picks the header table and 0 the detail table. Any other value
                        // keeps TableName from the previous book, or empty for the first.
                        if (Book.Type == 1)
                        {
                            TableName = MaestraBLL.GetHeaderTableName(Book.BookName);
                        }
                        else if (Book.Type == 0)
                        {
                            TableName = MaestraBLL.GetDetailTableName(Book.BookName);
                        }
                        // A failure here stops the loop. Earlier books are already written and
                        // reloaded, and later ones keep their rows.
                        BulkDAL.BulkInsert(Book.Data, TableName, CONFIG.SystemConnectionString);
                        BulkDAL.UpdateFolAct(Book.Cve_bloq, Book.Data.Rows.Count);
                        // The list entry is refreshed from Init, so it starts with no rows and the
                        // advanced folio.
                        var fresh = Init(Book.BookName, Book.Type);
                        Book.Data = fresh.Data;
                        Book.Id = fresh.Id;
                        Book.Cve_bloq = fresh.Cve_bloq;
                    }
                }
            }
            catch (Exception ex) { throw new Exception("Commit: " + ex.Message); }
        }
    }
}
