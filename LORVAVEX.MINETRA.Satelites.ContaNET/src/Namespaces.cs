// The C# ContaNET/ConteNET library: the copies come from parts that used two names for one
// library (…ContaNET.Core.* and …ConteNET.ContaNetCore.*); every file sees both. Empty namespaces stand
// for names that some files import but that hold nothing these files use.
global using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer;
global using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.PDFUtility;
global using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.DataLayer;
global using LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer;
global using LORVAVEX.MINETRA.Satelites.ContaNET.Core.EntityLayer.Interfaces.LORVAVEX_PELRETIA;
global using LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer;
global using RowStyle = LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.EntityLayer.PDFUtility.RowStyle;
global using CLS_ExternalAccountStatements_BAL = LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.EstadosDeCuenta.CLS_ExternalAccountStatements_BAL;
global using CLS_EstadoCuenta_BAL = LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.EstadosDeCuenta.CLS_EstadoCuenta_BAL;
global using CLS_MovimientosEstadosCuentaERP_BAL = LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.EstadosDeCuenta.CLS_MovimientosEstadosCuentaERP_BAL;
global using CLS_PapelTrabajoERP_BAL = LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.EstadosDeCuenta.CLS_PapelTrabajoERP_BAL;

namespace LORVAVEX.MINETRA.EntityLayer { }
namespace eFacturas.Cryptography.BusinessLayer { }
namespace LORVAVEX.MINETRA.DataLayer { }
namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.eFacturasCore { }
// 016's files name the resources …ContaNET.Core.Properties.Resources: the same class under that name.
namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.Properties { public class Resources : ConteNET.ContaNetCore.Properties.Resources { } }
namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.EntityLayer.PDFUtility.BancoAmericaCentral { }
namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.EntityLayer.Bulk { }
namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.DataLayer.Bulk { }
namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.BusinessLayer.EstadosDeCuenta { }
namespace LORVAVEX.MINETRA.Satelites.ContaNET.ContaNetCore.EntityLayer.Interfaces.LORVAVEX_PELRETIA { }
