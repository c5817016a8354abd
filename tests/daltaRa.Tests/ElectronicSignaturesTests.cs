using System;
using System.IO;
using daltaRa.Common;
using daltaRa.Database;
using daltaRa.ElectronicSignatures;
using Xunit;

namespace daltaRa.Tests
{
    /// <summary>
    /// Signatures given in a session are stored in the main database and read back.
    /// </summary>
    [Collection("ProgramDataFolder")]
    public class ElectronicSignaturesTests : IDisposable
    {
        public ElectronicSignaturesTests()
        {
            daltaRaSpecialFolders.RootFolderOverride = Path.Combine(Path.GetTempPath(), "daltaRa.Tests." + Guid.NewGuid().ToString("N"));
            daltaRaSpecialFolders.CheckFolderExists(daltaRaSpecialFolders.DatabaseFolder);
        }

        public void Dispose()
        {
            Directory.Delete(daltaRaSpecialFolders.RootFolderOverride, true);
        }

        [Fact]
        public void SavedSignaturesAreNumberedAndTheLatestIsFound()
        {
            var db = new daltaRaDatabase();
            using (var builder = new DbBuilder(db.GetConnection()))
                builder.CreateTheDatabase();
            using (var uofw = new DbUnitOfWork(db))
            {
                uofw.UserRepository.Add(new DbUser { Username = "anna", FullName = "Anna Berg" });
                uofw.UserRepository.SaveChanges();
            }

            var now = DateTime.Now;
            SigningManager.AddSignEvent(now.ToString(), ElectronicRecordType.Report, "WFR0007", "anna", "first", "pc", "1", "PC1", "SN1");
            SigningManager.AddSignEvent(now.AddMinutes(1).ToString(), ElectronicRecordType.Report, "WFR0007", "anna", "second", "pc", "1", "PC1", "SN1");
            SigningManager.SaveSignEventsToDB();

            SignEvent last = SigningManager.GetLastEventFromFilteredEvents("WFR0007");
            Assert.Equal(2, last.id);
            Assert.Equal("second", last.signatureComment);
            Assert.Equal("Anna Berg", last.usersFullName);
            Assert.True(SigningManager.UserAlreadySignedElectronicRecordID("anna", "WFR0007"));
        }
    }
}
