/*
 * Integer codes for import process variants and for version values.
 */
namespace LORVAVEX.MINETRA.Satelites.ContaNET.Core.EntityLayer
{
	public enum ENUM_ImportProcess:int
	{
		Default = 0,
		Convex = 1,
		DorlaTix = 2,
		IEnova = 3
	}
	public enum ENUM_Version:int
	{
		Version_1_1 = 0,
		Version_1_3 = 1
	}
}
