// A row of the ContanetAMR_UUIDsSob book, as CLS_UUIDsSinAsignar_DAL fills it.
using System;

namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.EntityLayer.Interfaces.LORVAVEX_PELRETIA
{
    /// <summary>
    /// A plain data holder with no logic. Strings start as null, unlike the "" defaults of the
    /// PELRETIA settings class. Years are held as double, and Fecha stays DateTime.MinValue until
    /// it is set.
    /// </summary>
    public class CLS_UUIDsSinAsignar_Info
    {
        public int Id { get; set; }
        public double AnioPeriodo { get; set; }
        public string MesPeriodo { get; set; }
        public double AnioPoliza { get; set; }
        public string MesPoliza { get; set; }
        public string NumUnIdenPol { get; set; }
        public string NumUnIdenParti { get; set; }
        public string UUID_CFDI { get; set; }
        public string CompNalRFC { get; set; }
        public double CompNalMontoTot { get; set; }
        public DateTime Fecha { get; set; }
        public string Serie { get; set; }
        public string Folio { get; set; }
        public string TipoDoc { get; set; }
        public string OrigenDoc { get; set; }
        public string OrigenInfo { get; set; }
    }
}
