/*
 * Runs the full ContaNET installation once through Database.Install and checks that the
 * journal-entry and configuration books then exist.
 */
using LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer;
using Xunit;

namespace ContaNET.Tests
{
    public class InstallTests
    {
        [Fact]
        public void ChkContaNetCreatesItsBooks()
        {
            Database.Install();
            var books = new CLS_Book();
            foreach (var name in new[] { "ContaNET_NewPolizasSAT", "ContaNET_ConfigGral" })
                Assert.NotNull(books.GetBook(name));
        }
    }
}
