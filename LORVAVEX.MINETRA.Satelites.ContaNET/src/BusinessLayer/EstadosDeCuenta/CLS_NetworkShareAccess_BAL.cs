// Stand-in for the network-share logon that CLS_ExternalAccountStatements_BAL opens around its
// repository copy: there is no Windows networking here, so it only checks that the share is reachable.
using System;
using System.IO;

namespace LORVAVEX.MINETRA.Satelites.ConteNET.ContaNetCore.BusinessLayer.EstadosDeCuenta
{
    public class CLS_NetworkShareAccess_BAL : IDisposable
    {
        public CLS_NetworkShareAccess_BAL(string Share, string User, string Password)
        {
            if (!Directory.Exists(Share)) throw new IOException("No se pudo acceder al recurso compartido " + Share);
        }

        public void Dispose() { }
    }
}
