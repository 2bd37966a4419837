using System;
using System.Collections.Generic;
using System.Data;
using LIBPROCNASA = LORVAVEX.PROCNASA.GLOBAL;
using LORVAVEX;
using System.Data.SqlClient;
using LORVAVEX.PROCNASA;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.DataLayer.Bulk;
using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.Bulk;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer;
using LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects;
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer;


namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.Bulk
{
    /// <summary>
    /// Holds one in-memory table per loaded eBook, fills them with rows carrying control data, and
    /// bulk-inserts them all on Commit.
    /// </summary>
    public class BulkBAL
    {
        BulkDAL BulkDAL;
        CLS_MAESTRA MaestraBLL;
        CLS_Book BookBLL;
        public List<BulkInfo> Books;        
        BulkInfo Book;

        public BulkBAL()
        {
            BulkDAL = new BulkDAL();
            BookBLL = new CLS_Book() { ConnectionString = LIBPROCNASA.CONFIG.SystemConnectionString };
            Books = new List<BulkInfo>();
            MaestraBLL = new CLS_MAESTRA() { ConnectionString = LIBPROCNASA.CONFIG.SystemConnectionString };
        }

        /// <summary>
        /// Iniciar inserción eBook
        /// </summary>
        /// <param name="BookName">Nom_Let que representa a la definición eBook</param>
        /// <param name="type"> 1 = maestro 0 = detalle</param>
        public void Insert(string BookName, int type)
        {
            // Registering the same BookName twice adds a second entry, but AddRow always writes to
            // the first match.
            Books.Add(Init(BookName, type));
        }

        /// <summary>
        /// Inicializa el datatable y sus campos de control de necesarios
        /// </summary>
        /// <param name="BookName">Nom_Let que representa a la definición eBook</param>
        /// <param name="type"> 1 = maestro 0 = detalle</param>
        private BulkInfo Init(string BookName, int type)
        {
            try
            {
                //Libro en memoria

                CLS_BookInfo BookDef = BookBLL.GetBook(BookName);

                // Book is a shared field; the new object is returned and also left in that field.
                Book = new BulkInfo();
                //nombre del libro eBook
                Book.BookName = BookName;

                //estructura de la tabla en memoria
                Book.Data = BulkDAL.BulkStructure(BookName, type);

                //tipo de tabla
                Book.Type = type;

                //id del eBook en memoria para ser utilizado para controlar los correlativos de la inserción masiva
                //en el caso de que el folio fuera tomado de otra columna, en este caso en un folio autonumérico (correlativo)
                Book.Id = BookDef.ActualFolio;

                //Codigo del eBook
                Book.Cve_bloq = BookDef.Id;

                return Book;
            }
            catch (Exception ex)
            {
                throw new Exception($"Init: {ex.Message}");
            }
        }

        /// <summary>
        /// Obtener la estructura del datatable
        /// </summary>
        /// <param name="BookName"></param>
        /// <param name="tipo"></param>
        /// <returns></returns>
        public DataTable GetStructure(string BookName, int tipo)
        {
            try
            {

                return BulkDAL.BulkStructure(BookName, tipo);

            }
            catch (Exception ex)
            {
                throw new Exception($"GetStructure: {ex.Message}");
            }
        }

        /// <summary>
        /// Insertar fila en la tabla en memoria
        /// con datos de control
        /// </summary>
        /// <param name="row">fila</param>
        /// <param name="BookName">Nombre del eBook</param>
        public void AddRow(DataRow Row, string BookName)
        {
            try
            {
                //obtener cve_bloq
                var cve_bloq = Books.Find(x => x.BookName == BookName).Cve_bloq;

                //el eBook se maneja como si se llenara capa por capa de maestra a detalle,
                Row["Cve_bloq"] = cve_bloq;
                // Each row takes the current folio as NUM_DOC, then the folio is raised by one, so
                // rows are numbered in the order they are added.
                Row["NUM_DOC"] = Books.Find(x => x.BookName == BookName).Id;
                Row["FHA_ALTA"] = DateTime.Now;
                Row["USUARIO"] = LIBPROCNASA.gUsuario.Login;


                // Adds the row object itself, so it must belong to this book's table or be
                // detached; a row still attached to another table throws.
                Books.Find(x => x.BookName == BookName).Data.Rows.Add(Row);
                Books.Find(x => x.BookName == BookName).Id = Books.Find(x => x.BookName == BookName).Id + 1;

            }
            catch (Exception ex)
            {
                throw new Exception($"AddRow: {ex.Message}");
            }
        }

        /// <summary>
        /// Insertar fila en la tabla en memoria
        /// con datos de control
        /// </summary>
        /// <param name="row">fila</param>
        /// <param name="BookName">Nombre del eBook</param>
        public void _AddRow(DataRow Row, string BookName)
        {
            try
            {
                //obtener cve_bloq
                var cve_bloq = Books.Find(x => x.BookName == BookName).Cve_bloq;

                //el eBook se maneja como si se llenara capa por capa de maestra a detalle,
                Row["Cve_bloq"] = cve_bloq;
                Row["NUM_DOC"] = Books.Find(x => x.BookName == BookName).Id;
                Row["FHA_ALTA"] = DateTime.Now;
                Row["USUARIO"] = LIBPROCNASA.gUsuario.Login;


                // Copies values through ItemArray, so the source row may belong to any table whose
                // columns are in the same order.
                Books.Find(x => x.BookName == BookName).Data.Rows.Add(Row.ItemArray);
                Books.Find(x => x.BookName == BookName).Id = Books.Find(x => x.BookName == BookName).Id + 1;

            }
            catch (Exception ex)
            {
                throw new Exception($"AddRow: {ex.Message}");
            }
        }

        /// <summary>
        /// Completar inserción eBook
        /// </summary>
        public void Commit()
        {
            try
            {
                if (Books != null)
                {
                    string tableName = string.Empty;

                    foreach (BulkInfo bulk in Books)
                    {
                        // Type 1 uses the header table and type 0 the detail table; with any other
                        // type the name from the previous book is reused.
                        if (bulk.Type == 1) //maestra
                        {
                            tableName = MaestraBLL.GetHeaderTableName(bulk.BookName);
                        }

                        if (bulk.Type == 0) // detalle
                        {
                            tableName = MaestraBLL.GetDetailTableName(bulk.BookName);
                        }

                        BulkDAL.BulkInsert(bulk.Data, tableName, LIBPROCNASA.CONFIG.SystemConnectionString);
                        // Advances the stored folio by the number of rows just inserted, matching
                        // the NUM_DOC values handed out.
                        BulkDAL.UpdateFolAct(bulk.Cve_bloq, bulk.Data.Rows.Count);

                        // The entry in Books takes the fresh table and current folio, so inserted
                        // rows are not inserted again.
                        BulkInfo fresh = Init(bulk.BookName, bulk.Type);
                        bulk.Data = fresh.Data;
                        bulk.Id = fresh.Id;
                        bulk.Cve_bloq = fresh.Cve_bloq;

                    }
                }
            }
            catch (Exception ex)
            {
                throw new Exception($"Commit: {ex.Message}");
            }
        }
    }
}
