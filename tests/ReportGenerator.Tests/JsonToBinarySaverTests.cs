/*
 * Checks that SaveAsIrpt throws DirectoryNotFoundException, rather than creating the folder, when
 * the target folder does not exist.
 */
using System.IO;
using ReportGenerator;
using Xunit;

namespace ReportGenerator.Tests
{
    public class JsonToBinarySaverTests
    {
        [Fact]
        public void SavingIntoAMissingFolderFails()
        {
            string path = Path.Combine(Path.GetTempPath(), "rg-missing-" + Path.GetRandomFileName(), "report.irpt");

            Assert.Throws<DirectoryNotFoundException>(() => new JsonToBinarySaver().SaveAsIrpt("{}", path));
        }
    }
}
