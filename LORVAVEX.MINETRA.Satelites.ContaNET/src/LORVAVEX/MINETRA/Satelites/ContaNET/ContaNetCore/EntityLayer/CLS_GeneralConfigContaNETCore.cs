// Sinf (002) names the general settings by …ContaNET.Core.* full names; these are the same
// settings as …ConteNET.ContaNetCore.*, under that name.
namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.EntityLayer
{
    /// <summary>
    /// A subclass of the ConteNET entity, so an instance passes wherever that type is expected.
    /// </summary>
    public class CLS_GeneralConfigEntity : ConteNET.ContaNetCore.EntityLayer.CLS_GeneralConfigEntity
    {
        public CLS_GeneralConfigEntity() { }
        /// <summary>
        /// Copies only the seven listed properties of e; anything else e holds stays at its default
        /// in the copy.
        /// </summary>
        public CLS_GeneralConfigEntity(ConteNET.ContaNetCore.EntityLayer.CLS_GeneralConfigEntity e)
        {
            Id = e.Id; RFCcliente = e.RFCcliente; PathArchivosXML = e.PathArchivosXML; ImportProcess = e.ImportProcess;
            IdProyectoEspirit = e.IdProyectoEspirit; Version = e.Version; PathImport = e.PathImport;
        }
    }
}

namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.BusinessLayer
{
    public class CLS_GeneralConfigBAL : ConteNET.ContaNetCore.BusinessLayer.CLS_GeneralConfigBAL
    {
        /// <summary>
        /// Hides rather than overrides: a call through a base-typed reference returns the base
        /// entity, and null stays null.
        /// </summary>
        public new EntityLayer.CLS_GeneralConfigEntity GetEntityObject()
        {
            var e = base.GetEntityObject();
            return e == null ? null : new EntityLayer.CLS_GeneralConfigEntity(e);
        }
    }
}
