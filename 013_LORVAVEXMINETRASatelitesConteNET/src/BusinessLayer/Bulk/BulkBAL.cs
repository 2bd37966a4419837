/*
 * Stages rows in memory per book and writes them to the database in bulk. Insert registers a book
 * by name and type with its empty table structure and starting folio. AddRow or _AddRow stamp each
 * row with that book's key, its next document number, the current time and the current user.
 * Commit then bulk-inserts each staged table and passes the inserted count on. A book must be
 * inserted before rows are added under its name.
 */
using System;
using System.Data;
using System.Collections.Generic;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.DataLayer.Bulk;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.Bulk;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.Bulk
{
    public class BulkBAL
    {
        private BulkDAL BulkDAL;
        private CLS_MAESTRA MaestraBLL;
        private CLS_Book BookBLL;
        /// <summary>
        /// Holds one entry per Insert call; every lookup by name uses List.Find, which returns the
        /// first matching entry.
        /// </summary>
        public List<BulkInfo> Books;
        /// <summary>
        /// Scratch field that Init overwrites on every call; what Insert keeps is the instance Init
        /// returns.
        /// </summary>
        private BulkInfo Book;

        public BulkBAL()
        {
            BulkDAL = new BulkDAL();
            BookBLL = new CLS_Book { ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString };
            Books = new List<BulkInfo>();
            MaestraBLL = new CLS_MAESTRA { ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString };
        }

        public void Insert(string BookName, int type)
        {
            Books.Add(Init(BookName, type));
        }

        /// <summary>
        /// Data starts as the empty structure for this book and type. Id starts at the book's
        /// ActualFolio, and Cve_bloq takes the book's Id. Any failure is rethrown with an "Init: "
        /// prefix and only the original message.
        /// </summary>
        private BulkInfo Init(string BookName, int type)
        {
            try
            {
                CLS_BookInfo book = BookBLL.GetBook(BookName);
                Book = new BulkInfo();
                Book.BookName = BookName;
                Book.Data = BulkDAL.BulkStructure(BookName, type);
                Book.Type = type;
                Book.Id = book.ActualFolio;
                Book.Cve_bloq = book.Id;
                return Book;
            }
            catch (Exception ex)
            {
                throw new Exception("Init: " + ex.Message);
            }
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
        /// Row must belong to, or be created from, the staged table, because DataRowCollection.Add
        /// rejects a row owned by another table. Each row takes the current Id as NUM_DOC, and Id
        /// then advances by one: with Id 100, three calls give 100, 101 and 102 and leave 103. An
        /// unknown BookName makes the lookup null, and the call fails with an "AddRow: " message.
        /// </summary>
        public void AddRow(DataRow Row, string BookName)
        {

            try
            {
                var item = Books.Find(x => x.BookName == BookName);
                Row["Cve_bloq"] = item.Cve_bloq;
                Row["NUM_DOC"] = Books.Find(x => x.BookName == BookName).Id;
                Row["FHA_ALTA"] = DateTime.Now;
                Row["USUARIO"] = PROCNASA.GLOBAL.gUsuario.Login;
                Books.Find(x => x.BookName == BookName).Data.Rows.Add(Row);
                Books.Find(x => x.BookName == BookName).Id = Books.Find(x => x.BookName == BookName).Id + 1;
            }
            catch (Exception ex)
            {
                throw new Exception("AddRow: " + ex.Message);
            }
        }

        /// <summary>
        /// Stamps the row the same way as AddRow, but adds a copy built from Row.ItemArray. Row may
        /// therefore come from any table with the same column order, and it is still modified.
        /// </summary>
        public void _AddRow(DataRow Row, string BookName)
        {
            try
            {
                var item = Books.Find(x => x.BookName == BookName);
                Row["Cve_bloq"] = item.Cve_bloq;
                Row["NUM_DOC"] = Books.Find(x => x.BookName == BookName).Id;
                Row["FHA_ALTA"] = DateTime.Now;
                Row["USUARIO"] = PROCNASA.GLOBAL.gUsuario.Login;
                Books.Find(x => x.BookName == BookName).Data.Rows.Add(Row.ItemArray);
                Books.Find(x => x.BookName == BookName).Id = Books.Find(x => x.BookName == BookName).Id + 1;
            }
            catch (Exception ex)
            {
                throw new Exception("AddRow: " + ex.Message);
            }
        }

        /// <summary>
        /// Type 1 writes to the header table and Type 0 to the detail table. For any other Type,
        /// tableName keeps the previous entry's value, or stays empty for the first entry. A
        /// failure stops the loop, so entries already written stay written.
        /// </summary>
        public void Commit()
        {
            try
            {
                if (Books != null)
                {
                    string tableName = String.Empty;
                    foreach (BulkInfo bi in Books)
                    {
                        if (bi.Type == 1)
                            tableName = MaestraBLL.GetHeaderTableName(bi.BookName);
                        if (bi.Type == 0)
                            tableName = MaestraBLL.GetDetailTableName(bi.BookName);

                        BulkDAL.BulkInsert(bi.Data, tableName, PROCNASA.GLOBAL.CONFIG.SystemConnectionString);
                        BulkDAL.UpdateFolAct(bi.Cve_bloq, bi.Data.Rows.Count);
                        // Init's result is not stored back into Books, so this entry keeps its
                        // advanced Id. Its committed rows are cleared so they are not inserted again.
                        bi.Data.Rows.Clear();
                        Init(bi.BookName, bi.Type);
                    }
                }
            }
            catch (Exception ex)
            {
                throw new Exception("Commit: " + ex.Message);
            }
        }
    }
}
