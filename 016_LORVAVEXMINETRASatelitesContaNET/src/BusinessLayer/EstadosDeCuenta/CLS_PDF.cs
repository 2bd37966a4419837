/*
 * Locates bank movement amounts inside a PDF statement and stamps marks where they appear,
 * reporting progress through a background callback. SearchMovements walks the movement table one
 * date at a time and finds each row's Importe as text through FindText. It then writes the page
 * and rectangle into the row's Pagina and Posicion columns. MarkPDF later reads those columns,
 * draws each row's marca text at that spot and saves a dated copy. Search runs the same date walk,
 * comparing date and amount matches on a shared page. Errors in these three are sent as ERROR
 * events, not thrown.
 */
using DevExpress.Pdf;
using LORVAVEX.PROCNASA.BackgroundTask;
using static LORVAVEX.PROCNASA.GLOBAL;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;

namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.BusinessLayer.EstadosDeCuenta
{
	public class CLS_PDF
	{
		/// <summary>
		/// The position columns use the names SearchMovements writes and MarkPDF reads, with
		/// single-precision coordinates.
		/// </summary>
		DataTable _dtSearches;

		/// <summary>
		/// Reset by each MarkPDF call, then given the saved path only if the file exists after
		/// saving.
		/// </summary>
		public List<string> ListFiles { get; set; }

		public DataTable dtSearches
		{
			get
			{
				return this._dtSearches;
			}
			 set
			{
				this._dtSearches = value;
			}
		}

		public CLS_PDF()
		{
			try
			{
				this._dtSearches = new DataTable();
				_dtSearches.Columns.Add("Id", typeof(System.Int32));
				_dtSearches.Columns.Add("Pagina", typeof(System.Int32));
				_dtSearches.Columns.Add("PosicionTop", typeof(System.Single));
				_dtSearches.Columns.Add("PosicionLeft", typeof(System.Single));
				_dtSearches.Columns.Add("PosicionAlto", typeof(System.Single));
				_dtSearches.Columns.Add("PosicionAncho", typeof(System.Single));
			}
			catch (Exception ex)
			{
				throw new Exception("CLS_PDF: " + ex.Message);
			}
		}

		/// <summary>
		/// dt must hold FechaMovimientoBanco, Importe, Pagina and the four Posicion columns, and
		/// its rows are updated in place. Page numbers written here are treated as 1-based by
		/// MarkPDF.
		/// </summary>
		public void SearchMovements(CLS_BackgroundCallBack CallBack, DataTable dt, string filePath)
		{
			try
			{
				var InicioProceso = DateTime.Now;
				CallBack.FireEvent(new CLS_BackgroundResponseInfo()
				{
					StepCustom = "SHOWSPLASH",
					MssgGral = "Por favor, espere un momento",
					MssgDet = "Obteniendo información"
				});

				using (PdfDocumentProcessor documentProcessor = new PdfDocumentProcessor())
				{
					PdfTextSearchParameters searchParameters = new PdfTextSearchParameters();
					searchParameters.CaseSensitive = true;
					searchParameters.WholeWords = false;

					documentProcessor.LoadDocument(filePath);
					// Keeps one representative row per distinct FechaMovimientoBanco value.
					// CopyToDataTable throws on an empty dt, which the catch turns into an ERROR
					// event.
					var lookupTable = dt.AsEnumerable().GroupBy(r => new { FechaMovimientoBanco = r["FechaMovimientoBanco"] }).Select(g => g.OrderBy(r => r["FechaMovimientoBanco"]).First()).CopyToDataTable();

					Dictionary<string, List<PdfTextSearchResults>> searchedFields = new Dictionary<string, List<PdfTextSearchResults>>();
					int indx = 0;

					foreach (DataRow item in lookupTable.Rows)
					{
						DateTime dFechaMov;
						string scFechaMov;
						dFechaMov = DateTime.Parse(Convert.ToString(item["FechaMovimientoBanco"]));
						// Builds the statement's date text. The fifth day of the ninth month gives
						// "05-SEP-" followed by the two-digit year, taking the first three letters
						// of GetMonthName's Spanish name.
						scFechaMov = dFechaMov.ToString("dd") + "-" + GetMonthName(dFechaMov.Month).Substring(0, 3) + "-" + dFechaMov.ToString("yy");

						List<PdfTextSearchResults> listFechaMov = this.FindText(documentProcessor, scFechaMov);

						// Fetches every row sharing the date through a filter expression built
						// from the value's string form.
						var rows = dt.Select("FechaMovimientoBanco = '" + Convert.ToString(item["FechaMovimientoBanco"]) + "' ");

						if (rows != null)
						{
							if (rows.Length > 0)
							{
								foreach (DataRow item2 in rows)
								{
									// indx counts rows across all dates, so progress runs from 1
									// up to dt.Rows.Count.
									CallBack.FireEvent(new CLS_BackgroundResponseInfo()
									{
										StepCustom = "SHOWSPLASH",
										MssgGral = "Por favor, espere un momento",
										MssgDet = string.Format("Procesando {0} de {1}", (indx + 1), dt.Rows.Count)
									});
									System.Console.WriteLine(string.Format("{0} de {1}", (indx + 1), dt.Rows.Count));

									//Busqueda de importe o cargo abono
									var text2 = string.Format("{0:n}", Convert.ToDecimal(item2["Importe"]));
									var list = this.FindText(documentProcessor, text2);
									// Each match overwrites the row's position, so the last match
									// wins. With no match the columns keep their prior values.
									foreach (PdfTextSearchResults r in list)
									{
										item2["Pagina"] = r.PageNumber;
										item2["PosicionTop"] = r.Rectangles[0].Top;
										item2["PosicionLeft"] = r.Rectangles[0].Left;
										item2["PosicionAlto"] = r.Rectangles[0].Height;
										item2["PosicionAncho"] = r.Rectangles[0].Width;
									}
									indx += 1;
								}
							}
						}
					}
					var Tiempo = (DateTime.Now - InicioProceso).Minutes;
					System.Console.WriteLine(string.Format("Terminado en: {0} minutos", Tiempo));
				}
				CallBack.FireEvent(new CLS_BackgroundResponseInfo()
				{
					StepCustom = "FINISHED",
					MssgGral = "Proceso Finalizado Correctamente"
				});
			}
			catch (Exception ex)
			{
				CallBack.FireEvent(new CLS_BackgroundResponseInfo()
				{
					StepCustom = "ERROR",
					MssgError = "MarkPDF: " + ex.Message
				});

			}
		}

		/// <summary>
		/// Follows the same date walk as SearchMovements over lookupTable without writing to it.
		/// For every date match and amount match on the same page, it reads both top coordinates.
		/// </summary>
		public void Search(CLS_BackgroundCallBack CallBack, DataTable lookupTable, List<string> fieldList, string filePath)
		{
			try
			{
				CallBack.FireEvent(new CLS_BackgroundResponseInfo()
				{
					StepCustom = "SHOWSPLASH",
					MssgGral = "Por favor, espere un momento",
					MssgDet = "Obteniendo información"
				});

				using (PdfDocumentProcessor documentProcessor = new PdfDocumentProcessor())
				{
					PdfTextSearchParameters searchParameters = new PdfTextSearchParameters();
					searchParameters.CaseSensitive = true;
					searchParameters.WholeWords = true;

					documentProcessor.LoadDocument(filePath);
					// Like the grouping in SearchMovements, this throws on an empty table and
					// reports it as an ERROR event.
					var lookupTable2 = lookupTable.AsEnumerable().GroupBy(r => new { FechaMovimientoBanco = r["FechaMovimientoBanco"] }).Select(g => g.OrderBy(r => r["FechaMovimientoBanco"]).First()).CopyToDataTable();

					Dictionary<string, List<PdfTextSearchResults>> searchedFields = new Dictionary<string, List<PdfTextSearchResults>>();
					int indx = 0;

					foreach (DataRow item in lookupTable.Rows)
					{
						DateTime dFechaMov;
						string scFechaMov;
						dFechaMov = DateTime.Parse(Convert.ToString(item["FechaMovimientoBanco"]));
						scFechaMov = dFechaMov.ToString("dd") + "-" + GetMonthName(dFechaMov.Month).Substring(0, 3) + "-" + dFechaMov.ToString("yy");

						List<PdfTextSearchResults> listFechaMov = this.FindText(documentProcessor, scFechaMov);

						var rows = lookupTable.Select("FechaMovimientoBanco = '" + Convert.ToString(item["FechaMovimientoBanco"]) + "' ");

						if (rows != null)
						{
							if (rows.Length > 0)
							{
								foreach (DataRow item2 in rows)
								{
									CallBack.FireEvent(new CLS_BackgroundResponseInfo()
									{
										StepCustom = "SHOWSPLASH",
										MssgGral = "Por favor, espere un momento",
										MssgDet = string.Format("Procesando {0} de {1}", (indx + 1), lookupTable.Rows.Count)
									});
									System.Console.WriteLine(string.Format("{0} de {1}", (indx + 1), lookupTable.Rows.Count));
									#region PDF Search
									//Busqueda de importe o cargo abono
									var text2 = string.Format("{0:n}", Convert.ToDecimal(item2["Importe"]));
									List<PdfTextSearchResults> listCargoAbono = this.FindText(documentProcessor, text2);

									foreach (PdfTextSearchResults fecha in listFechaMov)
									{
										foreach (PdfTextSearchResults cargoAbono in listCargoAbono)
										{
											if (fecha.PageNumber == cargoAbono.PageNumber)
											{
												var TopFM = fecha.Rectangles[0].Top;
												var TopCA = cargoAbono.Rectangles[0].Top;
											}
										}
									}
									#endregion
									indx += 1;
								}
							}
						}
					}
				}
				CallBack.FireEvent(new CLS_BackgroundResponseInfo()
				{
					StepCustom = "FINISHED",
					MssgGral = "Proceso Finalizado Correctamente"
				});
			}
			catch (Exception ex)
			{
				CallBack.FireEvent(new CLS_BackgroundResponseInfo()
				{
					StepCustom = "ERROR",
					MssgError = "MarkPDF: " + ex.Message
				});

			}
		}
		/// <summary>
		/// Each row needs Pagina, the Posicion columns and marca. Coordinates are parsed from their
		/// current-culture string form.
		/// </summary>
		public void MarkPDF(CLS_BackgroundCallBack CallBack, DataTable dt, string filePath)
		{
			try
			{
				try
				{
					ListFiles = new List<string>();
					int indx = 0;
					//Marcar los registros encontrados...
					CallBack.FireEvent(new CLS_BackgroundResponseInfo()
					{
						StepCustom = "SHOWSPLASH",
						MssgGral = "Por favor, espere un momento",
						MssgDet = "Obteniendo información"
					});

					using (PdfDocumentProcessor documentProcessor = new PdfDocumentProcessor())
					{
						PdfTextSearchParameters searchParameters = new PdfTextSearchParameters();
						searchParameters.CaseSensitive = true;
						searchParameters.WholeWords = true;

						documentProcessor.LoadDocument(filePath);

						foreach (DataRow item in dt.Rows)
						{
							// A Pagina of zero or less means no match was recorded, so that row
							// draws nothing.
							if (Convert.ToInt32(item["Pagina"]) > 0)
							{
								float y = float.Parse(item["PosicionTop"].ToString());
								float x = float.Parse(item["PosicionLeft"].ToString());
								float w = float.Parse(item["PosicionAncho"].ToString());
								float h = float.Parse(item["PosicionAlto"].ToString());

								System.Drawing.RectangleF rectangleF = new System.Drawing.RectangleF(x, y, w, h);
								System.Drawing.SolidBrush brush = new System.Drawing.SolidBrush(System.Drawing.Color.Red);
								using (PdfGraphics graphics = documentProcessor.CreateGraphics())
								{
									graphics.DrawString(Convert.ToString(item["marca"]), new System.Drawing.Font("Arial", 8), brush, rectangleF);
									// Pages is zero-based while Pagina is 1-based, hence the minus
									// one. The 72 DPI values make the rectangle read as PDF
									// points.
									graphics.AddToPageForeground(documentProcessor.Document.Pages[Convert.ToInt32(item["Pagina"]) - 1], 72, 72);
								}
							}
						}

						indx += 1;
						// The date is inserted before the extension, whatever its case, so the
						// source file is not overwritten.
						string newFile = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(filePath), System.IO.Path.GetFileNameWithoutExtension(filePath) + DateTime.Now.ToString("yyyyMMdd") + System.IO.Path.GetExtension(filePath));
						documentProcessor.SaveDocument(newFile);
						if (System.IO.File.Exists(newFile))
						{
							ListFiles.Add(newFile);
						}
					}
					CallBack.FireEvent(new CLS_BackgroundResponseInfo()
					{
						StepCustom = "FINISHED",
						MssgGral = "Proceso Finalizado Correctamente"
					});
				}
				catch (Exception ex)
				{
					CallBack.FireEvent(new CLS_BackgroundResponseInfo()
					{
						StepCustom = "ERROR",
						MssgError = "MarkPDF: " + ex.Message
					});
				}
			}
			catch (Exception ex)
			{
				CallBack.FireEvent(new CLS_BackgroundResponseInfo()
				{
					StepCustom = "ERROR",
					MssgError = "MarkPDF: " + ex.Message
				});
			}
		}
		/// <summary>
		/// Calls the processor repeatedly and keeps each Found result until another status is
		/// returned. It gives an empty list when the text never appears.
		/// </summary>
		public List<PdfTextSearchResults> FindText(PdfDocumentProcessor documentProcessor, string text)
		{
			try
			{
				var lstFounded = new List<PdfTextSearchResults>();
				PdfTextSearchResults rsr;
				rsr = null;

				do
				{
					rsr = documentProcessor.FindText(text);
					if (rsr.Status == PdfTextSearchStatus.Found)
						lstFounded.Add(rsr);

				} while (rsr.Status == PdfTextSearchStatus.Found);
				return lstFounded;
			}
			catch (Exception ex)
			{
				throw new Exception("FindText: " + ex.Message);
			}
		}
		/// <summary>
		/// Draws Mark in 8-point Arial inside rectangleF. MarkPDF makes the same DrawString call
		/// inline.
		/// </summary>
		private void HighlightResult(PdfGraphics graphics, int Page, System.Drawing.RectangleF rectangleF, System.Drawing.SolidBrush brush, string Mark)
		{
			graphics.DrawString(Mark, new System.Drawing.Font("Arial", 8), brush, rectangleF);
		}
		/// <summary>
		/// Month 1 maps to ENERO and 12 to DICIEMBRE. Values outside 1..12 throw, and the exception
		/// is rethrown with a "GetMonthName: " prefix.
		/// </summary>
		private string GetMonthName(int NumMonth)
		{
			try
			{
				return (new string[] {
			"ENERO",
			"FEBRERO",
			"MARZO",
			"ABRIL",
			"MAYO",
			"JUNIO",
			"JULIO",
			"AGOSTO",
			"SEPTIEMBRE",
			"OCTUBRE",
			"NOVIEMBRE",
			"DICIEMBRE"
		})[NumMonth - 1];
			}
			catch (Exception ex)
			{
				throw new Exception("GetMonthName: " + ex.Message);
			}
		}
	}
}
